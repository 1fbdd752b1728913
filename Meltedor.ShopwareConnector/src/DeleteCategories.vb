' Deletes a shop category with a mode 3 request to the credential URL. When the reply is not "No
' Success", it also removes the category's article assignments from
' jaldetoWebshopArtikelKategorien for the current Mandant. If the request fails or throws, the
' local rows stay in place.
Imports Sagede.OfficeLine.Data
Module DeleteCategories

    Public Sub IDeleteCategory(ByVal catId As Integer)
        Dim RestQuery As String
        Dim ConnectionString, ConnectionParameter As String
        Dim webClient As New Net.WebClient

        ConnectionString = Tools.GetCredentials
        If ConnectionString = "" Then Exit Sub

        Try
            ConnectionParameter = ConnectionString & "&mode=3&id=categories/" & catId

            RestQuery = webClient.DownloadString(ConnectionParameter)

            ' Local cleanup runs only for a reply other than "No Success", so the local data keeps
            ' the assignments of a category the shop refused to delete.
            Select Case Mid(RestQuery, 5, 10)
                Case "No Success"
                    Dim result As Boolean = False
                    MsgBox("Die Kategorie wurde nicht gelöscht!", MsgBoxStyle.Exclamation, "Fehler")
                    Exit Sub
                Case Else
                    DeleteCategoryZuordnung(catId)
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler")
        End Try
    End Sub

    ''' <summary>
    ''' Removes every assignment row of catId within the current Mandant through the Mandant's main
    ''' device connection. It is also callable on its own, without a shop request.
    ''' </summary>
    Public Sub DeleteCategoryZuordnung(ByVal catId As Integer)
        Dim deleteCmd As String = "DELETE FROM jaldetoWebshopArtikelKategorien WHERE KatID=" & catId & " AND Mandant=" & ShopwareConnector._mandant.Id & ""
        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(deleteCmd)
    End Sub
End Module
