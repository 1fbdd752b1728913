''' <summary>
''' COM-visible class that keeps an Office Line Mandant, taken from the object passed to
''' InitMandant, in a shared field, and opens a modal support form set up with a mode and version
''' string.
''' </summary>
<ComClass()>
Public Class MeltedorSupport

    ''' <summary>
    ''' Shared, so every instance sees the Mandant stored by the last InitMandant call; it is
    ''' Nothing until then.
    ''' </summary>
    Public Shared _mandant As Sagede.OfficeLine.Engine.Mandant
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function jaldetoTest() As String
        Return "Test"
    End Function

    Public Sub InitMandant(Mandant As OLSysIInterop71.Mandant, piConnID As Integer, Optional pdtAppDate As Date = #12:00:00 AM#, Optional piAppDateKW As Integer = 0)
        _mandant = CType(CObj(Mandant), Sagede.OfficeLine.Interop71.Mandant).GetRealObject
    End Sub
    Public Sub Support(Mode As Integer, Optional SchnittstellenVersion As String = "")
        Dim frm As New frmSupportForm
        frm.Mode = Mode
        frm.momentaneSchnittstellenVersion = SchnittstellenVersion
        frm.ShowDialog()
        ' A form shown with ShowDialog is not disposed on close, so it is disposed explicitly
        ' here.
        frm.Dispose()
    End Sub
End Class
