' Deletes one shop article with an HTTP GET to the credential URL from Tools.GetCredentials, using
' mode 6 and the path articles/id. It can first remove the article's media through
' DeleteMedia.iDeleteMediaIdByArticle. A "No Success" reply or any exception is reported in a
' message box.
Imports Sagede.OfficeLine.Data
Module DeleteArticles
    Public Sub IDeleteArticleById(ByVal id As Integer, ByVal WithMedia As Boolean, ByVal WebshopID As Integer)
        Dim RestQuery As String
        Dim ConnectionString, ConnectionParameter As String
        Dim webClient As New Net.WebClient

        ConnectionString = Tools.GetCredentials
        If ConnectionString = "" Then Exit Sub

        Try
            ' An exception in the media step skips the article request below, but a False result
            ' from it does not.
            If WithMedia = True Then
                DeleteMedia.iDeleteMediaIdByArticle(id, WebshopID)
            End If

            ConnectionParameter = ConnectionString & "&mode=6&id=articles/" & id

            RestQuery = webClient.DownloadString(ConnectionParameter)

            ' Mid is 1-based, so this compares characters 5 to 14 of the reply. Any other reply
            ' counts as success and needs no further action.
            Select Case Mid(RestQuery, 5, 10)
                Case "No Success"
                    Dim result As Boolean = False
                    MsgBox("Der Artikel wurde nicht gelöscht!", MsgBoxStyle.Exclamation, "Fehler")
                    Exit Sub
            End Select

        Catch ex As Exception

            Select Case ex.Message
                Case "Invalid JSON primitive: ."
                    MsgBox("Artikel konnte im Shop nicht gelöscht werden!", MsgBoxStyle.Critical, "Fehler")
                Case Else
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler")
            End Select

        End Try

    End Sub
End Module
