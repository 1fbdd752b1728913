' Removes a supplier in two steps: it calls the shop endpoint from GetCredentials with mode 41 and
' the supplier id, then deletes the matching row for the current Mandant from
' jaldetoWebshopHersteller. Any failure shows the server response and the error in a message box.
Imports System.Net
Imports Sagede.OfficeLine.Data
Imports System.Web.Script.Serialization

Module DeleteSupplier
    Public Sub IDeleteSupplier(SupplierID As Integer)
        Dim response As String = ""
        Dim client As WebClient = New WebClient
        Dim uri, ident As String
        ident = GetCredentials()
        ' Without credentials, nothing is requested or deleted.
        If ident = "" Then Exit Sub
        uri = ident & "&mode=41&id=" & SupplierID
        Dim sQuery As String
        Try
            response = client.DownloadString(uri)
            Dim serial As New JavaScriptSerializer
            ' A response that isn't valid JSON throws here, so the local row is kept.
            Dim deserialized As Dictionary(Of String, Object) = serial.Deserialize(Of Dictionary(Of String, Object))(response)
            sQuery = "DELETE FROM jaldetoWebshopHersteller WHERE Mandant=" & CInt(_mandant.Id) & " AND HerstellerID=" & SupplierID
            CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sQuery)
        Catch ex As Exception
            ' Server response (empty if the download itself failed) followed by the exception text.
            MsgBox(response & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Fehler")
        Finally
            client.Dispose()
        End Try

    End Sub
End Module
