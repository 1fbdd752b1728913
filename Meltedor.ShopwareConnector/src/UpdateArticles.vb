' Pushes one article's data, images, downloads or combined media from the Office Line database to
' its Shopware shop article, and opens modal forms for the bulk jobs. Each per-article method
' first looks up the article's shop ID in jaldetoWebshopArtikel and builds a JSON payload from
' add_Article, add_images or add_downloads. It then sends the payload one of two ways, chosen by
' mandant setting 71103: as a GET with the payload in the query string after the credentials, or
' through NETRequest as a PUT. Responses are checked for failure markers and reported by message
' box or error text file. IUpdateArticle can chain into IUpdateMedia, and the three media methods
' call DeleteMedia.iDeleteMediaIdByArticle before sending.
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports Sagede.OfficeLine.Wawi.LagerEngine
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Entities.Main
Imports System.Net
Imports Microsoft.VisualBasic.FileIO
Imports System.Text

Module UpdateArticles

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' SQL literal built by string
    ''' concatenation, e.g. O'Neil becomes O''Neil. Every article-number filter in this module goes
    ''' through it.
    ''' </summary>
    Private Function EscapeSql(ByVal Wert As String) As String
        Return Replace(Wert, "'", "''")
    End Function

    ''' <summary>
    ''' Sends the full article payload for one article and returns True only when the shop answers
    ''' with success true. The Demo argument is always overwritten below, and when Abfrage is set,
    ''' IUpdateMedia runs afterwards whether the update succeeded or failed.
    ''' </summary>
    Public Function IUpdateArticle(ByVal WebshopID As Integer, ByVal Artikelnummer As String, Optional ByVal Abfrage As Boolean = False, Optional ByVal medien As Boolean = False, Optional ByVal Demo As Boolean = False, Optional bDCM As Boolean = False) As Boolean
        Dim downloadString, Credentials, Url As String
        Dim ai As Integer

        Dim webClient As New WebClient
        Dim _dbc As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim _Lookup As New GenericDataLookup(_dbc)

        Credentials = Tools.GetCredentials
        ' An empty credentials string ends the method with False and no message to the user.
        If Credentials = "" Then Return False

        ' The shop ID is scoped by mandant, webshop and article number; a result of 0 is treated
        ' as "article not in this shop" and stops the update before any request is sent.
        ai = _Lookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant =" & ShopwareConnector._mandant.Id & " AND WebshopID =" & WebshopID & " AND Artikelnummer='" & EscapeSql(Artikelnummer) & "'")
        If ai = 0 Then
            MsgBox("Der Artikel " & Artikelnummer & " konnte nicht ermittelt werden!", MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
            Return False
        End If

        ' Reads the description of group 'Funktionen' with Typ 50100; if it is empty, the method
        ' returns False without telling the user.
        Dim ArtName As String = Sagede.Core.Tools.ConversionHelper.ToString(_Lookup.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & ShopwareConnector._mandant.Id & " AND Typ = 50100 AND Gruppe = 'Funktionen'"))
        If ArtName = "" Then Return False
        ArtName = Tools.DecodeString(ArtName, "meltedor")
        ' The caller's Demo value is discarded here: it becomes True only when the decoded
        ' description starts with "Demo", and it is then passed on to add_Article.
        If Left(ArtName, 4) = "Demo" Then
            Demo = True
        Else
            Demo = False
        End If

        ' Here only a value of exactly 0 selects the query-string GET and anything else selects
        ' the PUT. The image, download and media methods instead test ToInt32 for -1, so an
        ' unusual setting value can pick different transports in different methods.
        If ShopwareConnector._mandant.PropertyManager.GetValue(71103) = 0 Then
            Url = Credentials & "&mode=15&id=articles/" & ai & "&data=" & add_Article(WebshopID, Artikelnummer, False, False, Demo, True)
        Else
            ' In the PUT mode the value stored in Url is the bare payload, with no credentials or
            ' address; NETRequest receives the shop ID separately.
            Url = add_Article(WebshopID, Artikelnummer, False, False, Demo, True)
        End If

        Dim bSuccess As Boolean
        Try
            If ShopwareConnector._mandant.PropertyManager.GetValue(71103) = 0 Then
                downloadString = webClient.DownloadString(Url)
            Else
                downloadString = NETRequest(Url, "PUT", ai, False)
            End If

            Dim Serializer As New Web.Script.Serialization.JavaScriptSerializer
            ' The response must be a JSON object with a "success" key; a missing key, a non-JSON
            ' body or a false value all end in the Catch block, the last through the thrown
            ' exception.
            Dim Dwn As Dictionary(Of String, Object) = Serializer.Deserialize(Of Dictionary(Of String, Object))(downloadString)
            bSuccess = CBool(Dwn("success"))
            If Not bSuccess Then Throw New InvalidOperationException(downloadString)

        Catch ex As Exception
            ' downloadString is still Nothing when the request itself threw, e.g. on a network
            ' error; it is set to "" so that the Contains checks below do not fail.
            If downloadString Is Nothing Then downloadString = ""
            ' Errors are reported only when the body contains "success":false or has no "success"
            ' at all. An empty body from a failed request falls in the second case and is
            ' reported; a body that mentions success in some other form is not reported, but the
            ' method still returns False.
            If downloadString.Contains("""success"":false") Or Not (downloadString.Contains("success")) Then
                ' With bDCM set, the error text file is written without any dialog, so batch runs
                ' are not interrupted.
                If bDCM Then
                    AnfangTextFile("Fehler_Artikel" & Artikelnummer & ".txt")
                    TextinTextFile(Artikelnummer & vbNewLine & vbNewLine & "Übergabe:" & vbNewLine & Url & vbNewLine & vbNewLine & "Rückgabe:" & vbNewLine & downloadString, "Fehler_Artikel" & Artikelnummer & ".txt")
                Else
                    Dim Antwort As Integer
                    ' DefaultButton2 makes No the default, so pressing Enter skips writing and
                    ' opening the error file.
                    Antwort = MsgBox("Bei der Aktualisierung des Artikels ist ein Fehler aufgetreten!" & vbNewLine & vbNewLine & "Möchten Sie weitere Informationen?", MsgBoxStyle.YesNo + MsgBoxStyle.Exclamation + MsgBoxStyle.DefaultButton2, "Aktualisierung Artikel")
                    If Antwort = vbYes Then
                        AnfangTextFile("Fehler_Artikel" & Artikelnummer & ".txt")
                        TextinTextFile(Artikelnummer & vbNewLine & vbNewLine & "Übergabe:" & vbNewLine & Url & vbNewLine & vbNewLine & "Rückgabe:" & vbNewLine & downloadString, "Fehler_Artikel" & Artikelnummer & ".txt")
                        ' The file is opened with the shell's default handler, using setting 71067
                        ' as the path prefix, which must therefore end with a separator.
                        Process.Start(ShopwareConnector._mandant.PropertyManager.GetValue(71067) & "Fehler_Artikel" & Artikelnummer & ".txt")
                    End If
                End If
            End If
            If Abfrage Then
                ' Passing True for medien suppresses IUpdateMedia's success message, so a chained
                ' call shows only error dialogs.
                IUpdateMedia(WebshopID, Artikelnummer, True)
            End If
            Return False
        End Try

        If Abfrage Then
            IUpdateMedia(WebshopID, Artikelnummer, True)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Replaces the shop article's images with the list produced by add_images. Message boxes
    ''' report the outcome unless medien is True, in which case the success box is skipped.
    ''' </summary>
    Public Sub IUpdateImages(ByVal WebshopID As Integer, ByVal Artikelnummer As String, Optional ByVal medien As Boolean = False)
        Dim downloadString, Credentials, Url, sBody As String
        Dim ImageArray As Dictionary(Of String, String)
        Dim strImgParts() As String
        Dim intPosition As Integer
        Dim dsJSON As String = ""
        Dim objCache As New StringBuilder
        Dim webClient As New WebClient
        Dim _dbc As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim _Lookup As New GenericDataLookup(_dbc)

        Dim rs As IGenericRecordset
        Dim strSQL As String
        Dim ai As Integer

        ' Same shop ID lookup as in IUpdateArticle; 0 stops the method with a message.
        ai = _Lookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant =" & ShopwareConnector._mandant.Id & " AND WebshopID =" & WebshopID & " AND Artikelnummer='" & EscapeSql(Artikelnummer) & "'")

        If ai = 0 Then
            MsgBox("Der Artikel " & Artikelnummer & " konnte nicht ermittelt werden!", MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
            Exit Sub
        End If

        ' Joins the shop mapping, the article master and the variant table, keeping only variant
        ' rows whose AuspraegungID is 0; add_images reads its data from this recordset.
        strSQL = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, " & _
        "KHKArtikelVarianten.Gewicht, KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, " & _
        "KHKArtikelVarianten.LagerbestandOhneDispo, KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, " & _
        "KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand from jaldetoWebshopArtikel " & _
        "INNER JOIN KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant " & _
        "INNER JOIN KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant " & _
        "WHERE jaldetoWebshopArtikel.Mandant =" & ShopwareConnector._mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & WebshopID & " AND jaldetoWebshopArtikel.Artikelnummer ='" & EscapeSql(Artikelnummer) & "' " & _
        "AND KHKArtikelVarianten.AuspraegungID=0"


        ' This runs before the recordset is opened and checked, so it also happens when the query
        ' then finds no row for the article.
        DeleteMedia.iDeleteMediaIdByArticle(ai, WebshopID, False, False)

        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(strSQL, False)
        If rs.EOF Then
            MsgBox("Es wurden keine Daten zum Artikel " & Artikelnummer & " gefunden!", MsgBoxStyle.Exclamation, "Keine Daten")
            rs.Close()
            Exit Sub
        End If

        ImageArray = New Dictionary(Of String, String)

        ' The images entry is added only when setting 71307 is -1. Otherwise the dictionary stays
        ' empty, dsJSON stays "" and the request body is just {}.
        If Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71307)) = -1 Then ImageArray.Add("images:4", add_images(rs))

        rs.Close()

        'JSON-String erzeugen
        For Each strImgKey As String In ImageArray.Keys
            ' Keys have the form name:position; the part before the colon becomes the JSON
            ' property name and the number decides the separator.
            strImgParts = Split(strImgKey, ":")
            intPosition = CInt(strImgParts(1))

            If intPosition <> 4 Then
                Continue For
            End If

            ' Append returns the builder itself, so dsJSON receives all text collected so far,
            ' e.g. "images":<list> for a single entry.
            dsJSON = objCache.Append(Chr(34) & strImgParts(0) & Chr(34) & ":" & ImageArray(strImgKey).ToString).ToString
        Next

        Credentials = GetCredentials()
        If Credentials = "" Then Exit Sub

        ' Unlike the Try in IUpdateArticle, these requests sit outside the Try below, so an
        ' exception from DownloadString or NETRequest reaches the caller.
        If Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71103)) = -1 Then
            sBody = "{" & dsJSON & "}"
            downloadString = NETRequest(sBody, "PUT", ai, False)
        Else
            Url = Credentials & "&mode=15&id=articles/" & ai & "&data={" & dsJSON & "}"
            downloadString = webClient.DownloadString(Url)
        End If

        Try
            ' Detects a reply whose last 19 or 20 characters are the text for an unreadable jpg or
            ' jpeg file; the lengths match the two literals exactly.
            If Right(downloadString, 19) = "jpg for reading</p>" Or Right(downloadString, 20) = "jpeg for reading</p>" Then
                MsgBox("Die Bilder des Artikels " & Artikelnummer & " konnten nicht aktualisiert werden!", MsgBoxStyle.Exclamation, "Aktualisierung Bilder")
                Exit Sub
            End If
            ' Mid is 1-based, so this compares characters 5 to 14 of the reply with "No Success".
            If Mid(downloadString, 5, 10) = "No Success" Then
                MsgBox("Die Bilder konnten nicht aktualisiert werden!", MsgBoxStyle.Exclamation, "Fehler")
                Exit Sub
            End If
            ' Runs only after neither failure marker was found.
            GenerateArtikelImages(ai)
            If medien = False Then MsgBox("Die Bilder wurden aktualisiert!", MsgBoxStyle.Information, "Aktualisierung Bilder")
        Catch ex As Exception
            MsgBox("Die Bilder konnten nicht aktualisiert werden!", MsgBoxStyle.Exclamation, "Fehler bei Update")
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as IUpdateImages but for the downloads list from add_downloads, controlled by
    ''' setting 71309. It has no unreadable-image check and does not call GenerateArtikelImages.
    ''' </summary>
    Public Sub IUpdateDownloads(ByVal WebshopID As Integer, ByVal Artikelnummer As String, Optional ByVal medien As Boolean = False)
        Dim downloadString, Credentials, Url, sBody As String
        Dim ImageArray As Dictionary(Of String, String)
        Dim strImgParts() As String
        Dim intPosition As Integer
        Dim dsJSON As String = ""
        Dim objCache As New StringBuilder
        Dim webClient As New WebClient
        Dim _dbc As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim _Lookup As New GenericDataLookup(_dbc)

        Dim rs As IGenericRecordset
        Dim strSQL As String
        Dim ai As Integer

        ai = _Lookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant =" & ShopwareConnector._mandant.Id & " AND WebshopID =" & WebshopID & " AND Artikelnummer='" & EscapeSql(Artikelnummer) & "'")

        If ai = 0 Then
            MsgBox("Der Artikel " & Artikelnummer & " konnte nicht ermittelt werden!", MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
            Exit Sub
        End If

        ' Here the delete call uses the flag pair True, False; images use False, False and
        ' combined media use False, True.
        DeleteMedia.iDeleteMediaIdByArticle(ai, WebshopID, True, False)

        strSQL = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, " & _
        "KHKArtikelVarianten.Gewicht, KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, " & _
        "KHKArtikelVarianten.LagerbestandOhneDispo, KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, " & _
        "KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand from jaldetoWebshopArtikel " & _
        "INNER JOIN KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant " & _
        "INNER JOIN KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant " & _
        "WHERE jaldetoWebshopArtikel.Mandant =" & ShopwareConnector._mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & WebshopID & " AND jaldetoWebshopArtikel.Artikelnummer = '" & EscapeSql(Artikelnummer) & "' " & _
        "AND KHKArtikelVarianten.AuspraegungID=0"


        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(strSQL, False)
        If rs.EOF Then
            MsgBox("Es wurden keine Daten zum Artikel " & Artikelnummer & " gefunden!", MsgBoxStyle.Exclamation, "Keine Daten")
            rs.Close()
            Exit Sub
        End If

        ImageArray = New Dictionary(Of String, String)

        ' With 71309 not equal to -1, nothing is added and the body sent is {}.
        If Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71309)) = -1 Then ImageArray.Add("downloads:4", add_downloads(rs))

        rs.Close()

        'JSON-String erzeugen
        For Each strImgKey As String In ImageArray.Keys
            strImgParts = Split(strImgKey, ":")
            intPosition = CInt(strImgParts(1))

            If intPosition <> 4 Then
                Continue For
            End If

            dsJSON = objCache.Append(Chr(34) & strImgParts(0) & Chr(34) & ":" & ImageArray(strImgKey).ToString).ToString
        Next

        Credentials = GetCredentials()
        If Credentials = "" Then Exit Sub

        If Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71103)) = -1 Then
            sBody = "{" & dsJSON & "}"
            downloadString = NETRequest(sBody, "PUT", ai, False)
        Else
            Url = Credentials & "&mode=15&id=articles/" & ai & "&data={" & dsJSON & "}"
            downloadString = webClient.DownloadString(Url)
        End If

        Try
            ' Same characters 5 to 14 test as in IUpdateImages; any other reply counts as success.
            If Mid(downloadString, 5, 10) = "No Success" Then
                MsgBox("Die Downloads konnten nicht aktualisiert werden!", MsgBoxStyle.Exclamation, "Fehler")
                Exit Sub
            End If
            If medien = False Then MsgBox("Die Downloads wurden aktualisiert!", MsgBoxStyle.Information, "Aktualisierung Downloads")
        Catch ex As Exception
            MsgBox("Die Downloads konnten nicht aktualisiert werden!", MsgBoxStyle.Exclamation, "Fehler bei Update")
        End Try

    End Sub

    ''' <summary>
    ''' Sends images and downloads together in one request, after calling the delete routine with
    ''' its media flag pair. The upload can be skipped entirely based on setting 71088 and on
    ''' whether the article has position-1 images or downloads.
    ''' </summary>
    Public Sub IUpdateMedia(ByVal WebshopID As Integer, ByVal Artikelnummer As String, Optional ByVal medien As Boolean = False)
        Dim downloadString, Credentials, Url, sBody As String
        Dim ImageArray As Dictionary(Of String, String)
        Dim strImgParts() As String
        Dim intPosition As Integer
        Dim dsJSON As String = ""
        Dim objCache As New StringBuilder
        Dim webClient As New WebClient
        Dim _dbc As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim _Lookup As New GenericDataLookup(_dbc)

        Dim rs As IGenericRecordset
        Dim strSQL As String
        Dim ai As Integer

        ai = _Lookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant =" & ShopwareConnector._mandant.Id & " AND WebshopID =" & WebshopID & " AND Artikelnummer='" & EscapeSql(Artikelnummer) & "'")

        If ai = 0 Then
            MsgBox("Der Artikel " & Artikelnummer & " konnte nicht ermittelt werden!", MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
            Exit Sub
        End If

        strSQL = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, " & _
        "KHKArtikelVarianten.Gewicht, KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, " & _
        "KHKArtikelVarianten.LagerbestandOhneDispo, KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, " & _
        "KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand from jaldetoWebshopArtikel " & _
        "INNER JOIN KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant " & _
        "INNER JOIN KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant " & _
        "WHERE jaldetoWebshopArtikel.Mandant =" & ShopwareConnector._mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & WebshopID & " AND jaldetoWebshopArtikel.Artikelnummer ='" & EscapeSql(Artikelnummer) & "' " & _
        "AND KHKArtikelVarianten.AuspraegungID=0"

        ' Called before the skip decision below, so this step also runs when the upload is then
        ' skipped.
        DeleteMedia.iDeleteMediaIdByArticle(ai, WebshopID, False, True)

        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(strSQL, False)

        ' The upload is skipped only when setting 71088 is below -1 and neither
        ' jaldetoWebshopImages nor jaldetoWebshopDownloads has a Position=1 row for the article.
        ' Both lookups always run because And does not short-circuit, and both read Artikelnummer
        ' from the current record.
        If Not (ShopwareConnector._mandant.PropertyManager.GetValue(71088) < -1 AndAlso (Sagede.Core.Tools.ConversionHelper.ToString(_Lookup.GetString("Artikelnummer", "jaldetoWebshopImages", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & EscapeSql(Sagede.Core.Tools.ConversionHelper.ToString(rs.Item("Artikelnummer"))) & "' AND Position=1")) = "" And Sagede.Core.Tools.ConversionHelper.ToString(_Lookup.GetString("Artikelnummer", "jaldetoWebshopDownloads", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & EscapeSql(Sagede.Core.Tools.ConversionHelper.ToString(rs.Item("Artikelnummer"))) & "' AND Position=1")) = "")) Then
            If rs.EOF Then
                MsgBox("Es wurden keine Daten zum Artikel " & Artikelnummer & " gefunden!", MsgBoxStyle.Exclamation, "Keine Daten")
                rs.Close()
                Exit Sub
            End If

            ImageArray = New Dictionary(Of String, String)

            ' Settings 71307 and 71309 combine as follows: images only gives images:4; images and
            ' downloads gives images:2 plus downloads:4; downloads only gives downloads:4. Any
            ' 71309 value other than 0 or -1 leaves images out.
            If Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71307)) = -1 And Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71309)) = 0 Then ImageArray.Add("images:4", add_images(rs))
            If Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71307)) = -1 And Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71309)) = -1 Then ImageArray.Add("images:2", add_images(rs))
            If Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71309)) = -1 Then ImageArray.Add("downloads:4", add_downloads(rs))

            rs.Close()

            'JSON-String erzeugen
            For Each strImgKey As String In ImageArray.Keys
                strImgParts = Split(strImgKey, ":")
                intPosition = CInt(strImgParts(1))

                ' Position 2 adds a trailing comma and position 4 does not. With both entries,
                ' images:2 was added before downloads:4, so the text reads
                ' "images":<i>,"downloads":<d>. The JSON is only well-formed if the entries are
                ' enumerated in that order.
                Select Case intPosition
                    Case 2
                        dsJSON = objCache.Append(Chr(34) & strImgParts(0) & Chr(34) & ":" & ImageArray(strImgKey).ToString & ",").ToString
                    Case 4
                        dsJSON = objCache.Append(Chr(34) & strImgParts(0) & Chr(34) & ":" & ImageArray(strImgKey).ToString).ToString
                End Select
            Next

            Credentials = GetCredentials()
            ' Leaving here returns from the method without reaching the recordset close at its
            ' end.
            If Credentials = "" Then Exit Sub

            If Sagede.Core.Tools.ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71103)) = -1 Then
                sBody = "{" & dsJSON & "}"
                downloadString = NETRequest(sBody, "PUT", ai, False)
            Else
                Url = Credentials & "&mode=15&id=articles/" & ai & "&data={" & dsJSON & "}"
                downloadString = webClient.DownloadString(Url)
            End If

            Try
                ' Same unreadable jpg or jpeg check as in IUpdateImages, applied to the combined
                ' media reply.
                If Right(downloadString, 19) = "jpg for reading</p>" Or Right(downloadString, 20) = "jpeg for reading</p>" Then
                    MsgBox("Medien des Artikels " & Artikelnummer & " konnten nicht aktualisiert werden!", MsgBoxStyle.Exclamation, "Aktualisierung Medien")
                    Exit Sub
                End If
                If Mid(downloadString, 5, 10) = "No Success" Then
                    MsgBox("Medien konnten nicht aktualisiert werden!", MsgBoxStyle.Exclamation, "Fehler")
                    Exit Sub
                End If
                GenerateArtikelImages(ai)
                If medien = False Then MsgBox("Medien wurden aktualisiert!", MsgBoxStyle.Information, "Aktualisierung Medien")
            Catch ex As Exception
                MsgBox("Medien konnten nicht aktualisiert werden!", MsgBoxStyle.Exclamation, "Fehler bei Update")
            End Try
        End If

        ' Reached both after a completed upload and when the upload was skipped.
        rs.Close()

    End Sub

    ''' <summary>
    ''' Only copies the arguments into a new frmUpdateInstock and shows it modally; this call blocks
    ''' until the form is closed.
    ''' </summary>
    Public Sub IUpdateInstock(ByVal iMode As Integer, ByVal WebshopID As Integer, ByVal mitVarianten As Boolean, Optional ByVal Lagerkennung As String = "", Optional ByVal iKatID As Integer = 0)
        Dim frmI As New frmUpdateInstock
        frmI.WebshopID = WebshopID
        frmI.Lagerkennung = Lagerkennung
        frmI.mitVarianten = mitVarianten
        frmI.iMode = iMode
        frmI.iKatID = iKatID
        frmI.ShowDialog()
    End Sub

    ''' <summary>
    ''' Only configures a new frmUpdateArticles from the arguments and shows it modally. MediaUpload
    ''' defaults to True when the caller omits it.
    ''' </summary>
    Public Sub IUpdateArticles(ByVal WebshopID As Integer, ByVal WithMedia As Boolean, ByVal geaendert As Boolean, Optional ByVal MediaUpload As Boolean = True)
        Dim frmI As New frmUpdateArticles
        frmI.WebshopID = WebshopID
        frmI.WithMedia = WithMedia
        frmI.geaendert = geaendert
        frmI.MediaUpload = MediaUpload
        frmI.ShowDialog()
    End Sub

    ''' <summary>
    ''' Only passes the shop, category and media flag to a new frmUpdateArticlesByKatId and shows it
    ''' modally.
    ''' </summary>
    Public Sub IUpdateArticlesByKatId(ByVal WebshopID As Integer, ByVal KatId As Integer, ByVal WithMedia As Boolean)
        Dim frmI As New frmUpdateArticlesByKatId
        frmI.WebshopID = WebshopID
        frmI.KatId = KatId
        frmI.WithMedia = WithMedia
        frmI.ShowDialog()
    End Sub

    ''' <summary>
    ''' Only passes the shop and category to a new frmUpdatePrices and shows it modally; KatID stays
    ''' 0 when the caller omits it.
    ''' </summary>
    Public Sub IUpdatePrices(ByVal WebshopID As Integer, Optional ByVal KatID As Integer = 0)
        Dim frmI As New frmUpdatePrices
        frmI.WebshopID = WebshopID
        frmI.KatID = KatID
        frmI.ShowDialog()
    End Sub


End Module
