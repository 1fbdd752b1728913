' Opens an Office Line session with the given credentials, creates the client object for the given
' number and builds the log file paths from the client's property 71067, storing them in shared
' fields of MeltedorShopwareService. InsertLog writes each event as a row in a log table through
' the client's database connection. When SQL logging is off or no client exists, it appends a line
' to the log file instead.
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Shared
Imports Sagede.Core.Tools
Imports Sagede.Core
Imports Sagede.OfficeLine.Data
Imports System.IO

Public Class cMandant

    Private _Mandant As Mandant

    Private _Session As Session

    Public Sub New(ByVal psDatenbank As String, ByVal psBenutzer As String, ByVal psPW As String, ByVal piMandant As Integer)

        Try
            _Session = ApplicationEngine.CreateSession(psDatenbank, ApplicationToken.Abf, Nothing, New NamePasswordCredential(psBenutzer, psPW))
            ' CShort throws for numbers outside the Int16 range, which lands in the handler and
            ' leaves _Mandant Nothing.
            _Mandant = _Session.CreateMandant(CShort(piMandant))

            MeltedorShopwareService._LogPfad = ConversionHelper.ToString(_Mandant.PropertyManager.GetValue(71067)) + "Log.log"
            MeltedorShopwareService._LogPfadDetail = ConversionHelper.ToString(_Mandant.PropertyManager.GetValue(71067)) + "LogDetail.log"
            Call InsertLog("Mandant", "INIT Mandant")

        Catch ex As Exception

            ' With _Mandant Nothing, InsertLog falls back to the file log, using whatever _LogPfad
            ' held before.
            _Mandant = Nothing
            Call InsertLog("Mandant", ex.Message)

        End Try

    End Sub

    Public Sub Dispose()

        Finalize()

    End Sub

    Public Function Mandant() As Mandant

        Mandant = _Mandant

    End Function


    Public Sub InsertLog(ByVal sEvent As String, ByVal sMessage As String)

        Dim strSQL As String
        Dim sw As StreamWriter
        If MeltedorShopwareService.bSQLLog = True AndAlso _Mandant IsNot Nothing Then

            ' Single quotes are doubled so the text stays inside its SQL literals; Now is inserted
            ' as text in the current culture's format.
            strSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('" & Replace(sEvent, "'", "''") & "','" & Now & "','" & Replace(sMessage, "'", "''") & "')"
            ' This branch has no handler, so a failing insert reaches the caller.
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
        Else
            Try
                ' True opens the file in append mode; any file error is swallowed and the entry is
                ' lost.
                sw = New StreamWriter(MeltedorShopwareService._LogPfad, True)
                sw.WriteLine(sEvent & " | " & Now & " | " & sMessage)
                sw.Close()
            Catch ex As Exception

            End Try
        End If

    End Sub


End Class
