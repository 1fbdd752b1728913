' Removes shop media through the credential URL: a single medium by id (mode 31), or an article's
' images (mode 99) or downloads (mode 98). iDeleteMediaIdByArticle first fetches the article (mode
' 20), then chooses a source for the media ids based on Mandant property 71088. One source is the
' MediaIDs stored locally in jaldetoWebshopImages or jaldetoWebshopDownloads for the article
' number; the other is the image list in the article's JSON. Replies to the delete requests are
' never examined.
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Shared
Imports Sagede.Core.Tools
Module DeleteMedia
    ''' <summary>
    ''' Returns False only without credentials and True once the request completes, whatever the
    ''' shop answers. A failing download throws to the caller.
    ''' </summary>
    Public Function iDeleteMediaIdByMediaId(ByVal mediaId As Integer) As Boolean
        Dim RestQuery As String
        Dim ConnectionString, ConnectionParameter As String
        Dim webClient As New Net.WebClient

        ConnectionString = Tools.GetCredentials
        If ConnectionString = "" Then
            Return False
        End If

        ConnectionParameter = ConnectionString & "&mode=31&id=" & "media/" & mediaId

        RestQuery = webClient.DownloadString(ConnectionParameter)

        Return True
    End Function

    ''' <summary>
    ''' WebshopID 0 skips the "No Success" check and is also used as-is in the local lookups. Medien
    ''' and Download choose which local table is read when the local path is taken.
    ''' </summary>
    Public Function iDeleteMediaIdByArticle(ByVal articleID As Integer, Optional ByVal WebshopID As Integer = 0, Optional ByVal Download As Boolean = False, Optional ByVal Medien As Boolean = False) As Boolean
        Dim RestQuery As String
        Dim mediaId As Integer
        Dim imageEntry As String

        ' Looks up the article number in jaldetoWebshopArtikel by Mandant, WebshopID and ShopwareID.
        Dim oDataLookup As New GenericDataLookup(CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection)

        Dim webClient As New Net.WebClient
        Dim ConnectionString As String
        ConnectionString = Tools.GetCredentials
        If ConnectionString = "" Then
            Return False
        End If

        ' The same reply serves the error check below and, on the JSON path, as the source of the
        ' image list.
        Dim articleDataParameter As String = "&mode=20&section=" & "articles/" & articleID
        RestQuery = webClient.DownloadString(ConnectionString & articleDataParameter)

        ' Only with a WebshopID is a "No Success" reply logged to
        ' Fehler_ShopAktualisierung_Bilder.txt, together with the article number looked up for
        ' that shop id; the function then returns False. With WebshopID 0 such a reply goes on to
        ' be processed.
        If WebshopID <> 0 Then
            If RestQuery.Contains("No Success") Then
                Tools.FehlerinTextFile(oDataLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND ShopwareID=" & articleID & ""), articleDataParameter, RestQuery, "Fehler_ShopAktualisierung_Bilder.txt")
                Return False
            End If
        End If

        'Nur wenn das Bild nicht aus der Datenbank gebraucht wird, kann es auch gelöscht werden. Man kann aber kein Kriterium finden, wenn es nicht gebraucht wird. Deshalb auch nicht löschen.
        If ShopwareConnector._mandant.PropertyManager.GetValue(71088) < -1 Then

            Dim ArtikelNr As String = ConversionHelper.ToString(oDataLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND ShopwareID=" & articleID & ""))

            ' With Medien set, both images and downloads are deleted; otherwise Download picks
            ' downloads or images. Each table is used only when its property equals -1 (71307 for
            ' images, 71309 for downloads).
            If Not Medien Then
                If Not Download Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71307)) = -1 Then
                        ' Quotes in the article number are doubled so the value stays inside the
                        ' SQL string literal.
                        Dim sqli As String = "SELECT MediaID FROM jaldetoWebshopImages WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ArtikelNr, "'", "''") & "'"
                        Dim rsi As IGenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
                        rsi.Open(sqli, False)
                        Do While Not rsi.EOF
                            ' A MediaID that converts to 0 has no shop medium, so the row is
                            ' skipped. The cursor advances in both branches so the loop always
                            ' reaches EOF.
                            If ConversionHelper.ToInt32(rsi("mediaID")) = 0 Then
                                rsi.MoveNext()
                            Else
                                DeleteMedia.iDeleteMediaIdByMediaId(CInt(rsi("mediaID")))
                                rsi.MoveNext()
                            End If
                        Loop
                        rsi.Close()
                    End If
                Else
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71309)) = -1 Then
                        Dim sqli As String = "SELECT MediaID FROM jaldetoWebshopDownloads WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ArtikelNr, "'", "''") & "'"
                        Dim rsd As IGenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
                        rsd.Open(sqli, False)
                        Do While Not rsd.EOF
                            If ConversionHelper.ToInt32(rsd("mediaID")) = 0 Then
                                rsd.MoveNext()
                            Else
                                DeleteMedia.iDeleteMediaIdByMediaId(CInt(rsd("mediaID")))
                                rsd.MoveNext()
                            End If
                        Loop
                        rsd.Close()
                    End If
                End If
            Else
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71307)) = -1 Then
                    Dim sqli As String = "SELECT MediaID FROM jaldetoWebshopImages WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ArtikelNr, "'", "''") & "'"
                    Dim rsi As IGenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
                    rsi.Open(sqli, False)
                    Do While Not rsi.EOF
                        If ConversionHelper.ToInt32(rsi("mediaID")) = 0 Then
                            rsi.MoveNext()
                        Else
                            DeleteMedia.iDeleteMediaIdByMediaId(CInt(rsi("mediaID")))
                            rsi.MoveNext()
                        End If
                    Loop
                    rsi.Close()
                End If
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71309)) = -1 Then
                    Dim sqli As String = "SELECT MediaID FROM jaldetoWebshopDownloads WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ArtikelNr, "'", "''") & "'"
                    Dim rsd As IGenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
                    rsd.Open(sqli, False)
                    Do While Not rsd.EOF
                        If ConversionHelper.ToInt32(rsd("mediaID")) = 0 Then
                            rsd.MoveNext()
                        Else
                            DeleteMedia.iDeleteMediaIdByMediaId(CInt(rsd("mediaID")))
                            rsd.MoveNext()
                        End If
                    Loop
                    rsd.Close()
                End If
            End If
        Else
            ' The reply is expected as an object whose "data" entry holds an "images" list, and
            ' each image carries a "mediaId".
            Dim handler As New Web.Script.Serialization.JavaScriptSerializer
            Dim data As Generic.Dictionary(Of String, Object) = handler.Deserialize(Of Generic.Dictionary(Of String, Object))(RestQuery)

            Dim maxImageCount As Integer = 0

            Try
                ' Entries are counted by indexing the list until an access throws, so the deletion
                ' runs inside the Catch. If "data" or "images" is missing, the count stays 0 and
                ' nothing is deleted.
                For i As Integer = 0 To 500
                    imageEntry = data("data")("images")(i).ToString()
                    maxImageCount = maxImageCount + 1
                Next
            Catch ex As Exception

                ' Example: with three images, indexes 0 to 2 succeed and index 3 throws with
                ' maxImageCount 3. The mediaIds at 0, 1 and 2 are then deleted one by one.
                For i As Integer = 0 To maxImageCount - 1
                    mediaId = CInt(data("data")("images")(i & "")("mediaId"))
                    iDeleteMediaIdByMediaId(mediaId)
                Next
                Return True
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sends mode 99 with the article id and returns True once the request completes, regardless of
    ''' the reply.
    ''' </summary>
    Public Function iDeleteImagesfromArticle(ByVal articleID As Integer) As Boolean
        Dim RestQuery As String
        Dim ConnectionString, ConnectionParameter As String

        Dim webClient As New Net.WebClient

        ConnectionString = Tools.GetCredentials()
        If ConnectionString = "" Then
            Return False
        End If

        ConnectionParameter = ConnectionString & "&mode=99&id=" & articleID

        RestQuery = webClient.DownloadString(ConnectionParameter)

        Return True
    End Function

    ''' <summary>
    ''' Works like iDeleteImagesfromArticle but with mode 98.
    ''' </summary>
    Public Function iDeleteDownloadsfromArticle(ByVal articleID As Integer) As Boolean
        Dim RestQuery As String
        Dim ConnectionString, ConnectionParameter As String

        Dim webClient As New Net.WebClient

        ConnectionString = Tools.GetCredentials()
        If ConnectionString = "" Then
            Return False
        End If

        ConnectionParameter = ConnectionString & "&mode=98&id=" & articleID

        RestQuery = webClient.DownloadString(ConnectionParameter)

        Return True
    End Function

End Module
