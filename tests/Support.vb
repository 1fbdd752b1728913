' Test helpers: a fresh database per test class, the gateway stand-in's admin path, and closing the
' dialogs the code opens while recording their text.
Imports System.Net
Imports System.Windows.Forms
Imports Sagede.OfficeLine.Engine

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Support
    Public ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
    Public ReadOnly GatewayPort As String = If(Environment.GetEnvironmentVariable("SHOPGATEWAY_PORT"), "8089")
    Public ReadOnly FtpPort As String = If(Environment.GetEnvironmentVariable("FTP_PORT"), "2121")
    Public ReadOnly Gateway As String = "http://127.0.0.1:" & GatewayPort

    ' All tests share one process, and some of the code leaves its responses open: without a higher
    ' limit the third call to the same server waits for a free connection.
    Sub New()
        ServicePointManager.DefaultConnectionLimit = 1000
    End Sub

    ''' <summary>Creates the database afresh through the README's setup step and opens Mandant 1.</summary>
    Public Function FreshMandant(database As String) As Mandant
        Dim setup = Process.Start(New ProcessStartInfo("bash", $"stubs/setup-db.sh {database} {GatewayPort} {FtpPort}") With {.WorkingDirectory = Root, .UseShellExecute = False, .RedirectStandardOutput = True})
        setup.StandardOutput.ReadToEnd()
        setup.WaitForExit()
        If setup.ExitCode <> 0 Then Throw New InvalidOperationException("setup-db.sh failed for " & database)
        Return ApplicationEngine.CreateSession(database, ApplicationToken.Abf, Nothing, Nothing).CreateMandant(1S)
    End Function

    Public Sub Sql(mandant As Mandant, text As String, ParamArray values() As Object)
        Dim cmd = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(text)
        For i = 0 To values.Length - 1
            cmd.AppendInParameter("p" & i, GetType(Object), values(i))
        Next
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>Writes Mandant settings: pairs of property number and value.</summary>
    Public Sub Settings(mandant As Mandant, ParamArray pairs() As Object)
        For i = 0 To pairs.Length - 1 Step 2
            Sql(mandant, "INSERT INTO KHKMandanten(Mandant,Jahr,Eigenschaft,Wert) VALUES (1,0,@p0,@p1)", pairs(i), pairs(i + 1))
        Next
    End Sub

    Public Function Admin(path As String, Optional json As String = Nothing) As String
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            Return If(json Is Nothing, client.DownloadString(Gateway & path), client.UploadString(Gateway & path, json))
        End Using
    End Function
End Module

''' <summary>Closes every message box that opens while it lives, answering from Answers (OK when
''' empty), and keeps each box's text in Seen.</summary>
Public Class Dialogs
    Implements IDisposable
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Answers As New Queue(Of DialogResult)
    Private ReadOnly _timer As Threading.Timer

    ' The newest live instance closes the boxes, so one a test left undisposed takes none from later tests.
    Private Shared _current As Dialogs

    Public Sub New()
        _current = Me
        _timer = New Threading.Timer(AddressOf Look, Nothing, 100, 100)
    End Sub

    Private Sub Look(state As Object)
        If _current IsNot Nothing AndAlso _current IsNot Me Then Return
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            If form.GetType().Name <> "MessageBoxForm" OrElse Not form.Visible OrElse form.Tag IsNot Nothing Then Continue For
            form.Tag = "seen"
            Dim text = CStr(form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form))
            SyncLock Seen
                Seen.Add(text)
            End SyncLock
            Dim answer = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            form.BeginInvoke(Sub() form.DialogResult = answer)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _current Is Me Then _current = Nothing
        _timer.Dispose()
    End Sub
End Class
