''' <summary>
''' Deletes a customer group in the shop with a mode 84 request that carries its id, and does
''' nothing when no credentials are available. The reply is parsed as a JSON dictionary but never
''' inspected, so only a failed download or a failed parse reaches the user as a message box.
''' </summary>
Module DeleteKunde
    Public Sub IDeleteKundengruppe(CustomerGroupID As Integer)
        Dim RestQuery As String = ""
        Dim ConnectionString, ConnectionParameter As String

        Dim webClient As New Net.WebClient

        ConnectionString = Tools.GetCredentials()
        If ConnectionString = "" Then
            Exit Sub
        End If

        ConnectionParameter = ConnectionString & "&mode=84&id=" & CustomerGroupID & ""

        Try
            RestQuery = webClient.DownloadString(ConnectionParameter)

            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            ' If the reply downloaded but is not a JSON object, RestQuery is no longer empty and
            ' the Catch shows the raw reply text instead of the exception message.
            Dim data As Generic.Dictionary(Of String, Object) = serializer.Deserialize(Of Generic.Dictionary(Of String, Object))(RestQuery)
        Catch ex As Exception
            ' RestQuery starts as "", so a download that throws shows the exception message instead.
            MsgBox(If(RestQuery = "", ex.Message, RestQuery), MsgBoxStyle.Critical, "Fehler")
            Exit Sub
        End Try
    End Sub
End Module
