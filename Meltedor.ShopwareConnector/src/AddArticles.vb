' Builds the JSON body that creates one article in the web shop from the ERP tables, sends it, and
' stores the shop's article ID. IAddArticle drives the flow: it calls add_Article, which reads the
' base article row and its variant rows and fills a dictionary whose keys carry a field name plus
' a format code after a colon. The variant, mainDetail, price, image and download builders each
' return JSON text that add_Article pastes in unquoted. Mandant properties switch most fields on
' at -1, and LagTyp, VariantenItemMatrix and BilderUebertragen choose between whole branches. A
' ByRef stock flag carries stock state from the builders back to add_Article, and module-level
' PreisGruppen holds state between price tiers of one customer group. Media for images and
' downloads are created through separate GET requests, and their IDs are written back to
' jaldetoWebshopImages and jaldetoWebshopDownloads.
Imports Meltedor.Billsafe.Connector.Utils
Imports Newtonsoft.Json
Imports Sagede.OfficeLine
Imports Sagede.OfficeLine.Wawi
Imports Sagede.Core
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Wawi.BelegBasic
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports Sagede.OfficeLine.Wawi.LagerEngine
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Wawi.Tools
Imports Sagede.OfficeLine.Shared
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.OfficeLine.Data.Devices.Main
Imports System.Web.Script.Serialization
Imports System.Windows.Forms

''' <summary>
''' The public fields are module-level, so every caller shares them and they keep their values
''' between calls.
''' </summary>
Module AddArticles
    Public VarOK As Boolean
    Public pDim1 As New List(Of String)
    Public pDim2 As New List(Of String)
    Public FailArticle As String

    ''' <summary>
    ''' Semicolon-separated customer group keys that already got their one entry while a comparison
    ''' price list is in use. add_priceGroups empties it at the start of every call, so it only
    ''' guards the later tier rows of the group being built: after group EK's first tier it holds
    ''' "EK;" and EK's further tiers write nothing. The test is String.Contains, so a key that is
    ''' part of a longer key also counts as present.
    ''' </summary>
    Public PreisGruppen As String

    ''' <summary>
    ''' Creates one article in the shop and stores the returned ID in jaldetoWebshopArtikel.ShopwareID.
    ''' Shopupload sends errors to text files without dialogs; bService sends them to the service
    ''' log.
    ''' </summary>
    Public Function IAddArticle(ByVal WebshopID As Integer, ByVal Artikelnummer As String, Optional ByVal Shopupload As Boolean = False, Optional ByVal Demo As Boolean = False, Optional ByVal bService As Boolean = False) As Boolean
        ' The WebClient serves only the GET transport; the POST transport goes through NETRequest.
        Dim client As Net.WebClient = New Net.WebClient()
        Dim resString As String
        Dim strNetRequest As String
        Dim ArticleID As Integer
        Dim SQL As String
        ' The credential string is the start of every GET URL built here and is cut out again with
        ' Replace before a request is written to a text file. When it is empty the function
        ' returns False before any lookup or request.
        Dim Authorize As String = GetCredentials()
        If Authorize = "" Then Return False
        Dim DemoKS As String
        '----------Abfrage zur Prüfung der Shopware-Id (grundsätzlich ok aber 0)---------
        Dim connection As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        ' The same lookup object serves the group text read below and the image and download
        ' existence checks after a successful create.
        Dim lookup As GenericDataLookup = New GenericDataLookup(connection)
        '-----------------------------------------------------------------------
        DemoKS = ConversionHelper.ToString(lookup.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & ShopwareConnector._mandant.Id & " AND Typ = 50100 AND Gruppe = '" & "Funktionen" & "'"))

        If DemoKS = "" Then Return False
        ' The stored text is decoded with the fixed key, and the result decides the demo mode
        ' below; the Demo value passed by the caller is overwritten in both branches.
        DemoKS = Tools.DecodeString(DemoKS, "meltedor")
        '------Abfrage ob Demo-Kernschlüssel-------------------
        If Left(DemoKS, 4) = "Demo" Then
            Demo = True
        Else
            Demo = False
        End If
        ' Demo_ArtikelAufShopUebertragen picks the transport. With 0 the JSON is appended as the
        ' data parameter of the credential URL with mode 14 and later sent as a GET; with any
        ' other value the bare JSON is sent by POST through NETRequest. Both calls ask for images
        ' and downloads, but add_Article still applies its own property checks.
        If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Demo_ArtikelAufShopUebertragen) = 0 Then
            strNetRequest = Authorize & "&mode=14&data=" & add_Article(WebshopID, Artikelnummer, True, True, Demo)
        Else
            strNetRequest = add_Article(WebshopID, Artikelnummer, True, True, Demo)
        End If

        Try
            ' The property is read again here so that the transport matches the request text built
            ' above.
            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Demo_ArtikelAufShopUebertragen) = 0 Then
                resString = client.DownloadString(strNetRequest)
            Else
                resString = NETRequest(strNetRequest, "POST", 0, False)
            End If
            Dim jss As New JavaScriptSerializer
            ' The reply must be a JSON object with data.id. A reply that does not parse or lacks
            ' that key throws and lands in the outer Catch, so a shop error reply is handled like
            ' a network failure.
            Dim dict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(resString)
            ArticleID = dict("data")("id")
            ' The new ID is written to ShopwareID first, and only then is the failed-article
            ' marker cleared with an empty string.
            SetArticleID(WebshopID, Artikelnummer, ArticleID)
            SetFailArticle("")
            Try
                ' Media follow the create only when BilderUebertragen is below -1, which is the
                ' range in which add_Article leaves images and downloads out of the body (it
                ' includes them only above -2). With -2, the body goes without images and
                ' IUpdateImages sends them afterwards, but only when a Position 1 row exists for
                ' this article and shop.
                If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen) < -1 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderMitUebertragen)) = -1 Then
                        If ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopImages", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & SqlText(Artikelnummer) & "' AND Position=1")) <> "" Then
                            UpdateArticles.IUpdateImages(WebshopID, ConversionHelper.ToString(Artikelnummer), True)
                        End If
                    End If

                    ' Downloads follow the same rule with their own switch and a Position 1 row in
                    ' jaldetoWebshopDownloads. The inner Try swallows any media error, so a failed
                    ' upload does not turn the created article into a failure.
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.DownloadsMitUebertragen)) = -1 Then
                        If ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopDownloads", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & SqlText(Artikelnummer) & "' AND Position=1")) <> "" Then
                            UpdateArticles.IUpdateDownloads(WebshopID, ConversionHelper.ToString(Artikelnummer), True)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' The Catch has two modes. Outside Shopupload the error is shown or logged and the
            ' article is marked as failed; in Shopupload the request and reply go to a text file
            ' and ShopwareID is set back to 0.
            If Shopupload = False Then
                ' A reply ending in "jpg for reading" (15 characters) or "jpeg for reading" (16)
                ' is reported as an image missing on the server rather than as a general create
                ' error.
                If Right(resString, 15) = "jpg for reading" Or Right(resString, 16) = "jpeg for reading" Then
                    If bService = False Then
                        MsgBox("Der Artikel " & Artikelnummer & " konnte nicht angelegt werden!" & vbCrLf & vbCrLf & "Das Bild ist auf dem Server nicht vorhanden!", MsgBoxStyle.Exclamation, "Fehler bei Anlage")
                    Else
                        ' In service mode there is no user. The error goes to jaldetoWebshopServiceLog
                        ' when bSQLLog is set, and to the log file at sPathServiceLog otherwise.
                        If bSQLLog = True Then
                            ' Now() is written as text in the current culture's date format, and
                            ' SqlText doubles single quotes in the article number and the
                            ' exception message.
                            SQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('InsertArtikel','" & Now() & "','" & "Artikelnummer: " & SqlText(Artikelnummer) & vbCrLf & SqlText(ex.Message) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
                        Else
                            WriteServiceLog(sPathServiceLog, "InsertArtikel", "Artikelnummer: " & Artikelnummer & vbCrLf & ex.Message & "")
                        End If
                    End If
                Else
                    If bService = False Then
                        ' The dialog shows the raw reply and the exception message. Yes writes the
                        ' article number, the request without credentials and the reply to
                        ' "<Artikelnummer>.txt" and opens that file from the folder in
                        ' Pfad_UebertragungsFehler; No does nothing more.
                        Select Case MsgBox("Der Artikel konnte nicht angelegt werden!" & vbCrLf & vbCrLf & resString & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & vbCrLf & "Möchten Sie weitere Informationen?", MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Fehler bei Anlage")
                            Case MsgBoxResult.Yes
                                AnfangTextFile(Artikelnummer & ".txt")
                                TextinTextFile(Artikelnummer & vbCrLf & vbCrLf & "Übergabe:" & vbCrLf & Replace(strNetRequest, Authorize, "") & vbCrLf & vbCrLf & "Rückgabe:" & vbCrLf & resString, Artikelnummer & ".txt")
                                Process.Start(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Pfad_UebertragungsFehler) & Artikelnummer & ".txt")
                            Case MsgBoxResult.No
                        End Select
                    Else
                        If bSQLLog = True Then
                            SQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('InsertArtikel','" & Now() & "','" & "Artikelnummer: " & SqlText(Artikelnummer) & vbCrLf & SqlText(ex.Message) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
                        Else
                            WriteServiceLog(sPathServiceLog, "InsertArtikel", "Artikelnummer: " & Artikelnummer & vbCrLf & ex.Message & "")
                        End If
                    End If
                End If
                ' After any non-Shopupload failure, ClearTabellen and SetFailArticle receive the
                ' article number, whether the message went to a dialog or to the service log.
                ClearTabellen(Artikelnummer, WebshopID)
                SetFailArticle(Artikelnummer)
            Else
                ' In Shopupload mode there is no dialog; the request without credentials and the
                ' reply go to FehlerinTextFile, and ShopwareID is set to 0 for this article and
                ' shop.
                FehlerinTextFile(Artikelnummer, Replace(strNetRequest, Authorize, ""), resString, "")
                SQL = "UPDATE jaldetoWebshopArtikel SET ShopwareID=0 WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & ""
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
            End If
        End Try
        ' Outside Shopupload the request string is copied to the clipboard when NetRequestInsert
        ' is -1, whether or not the create succeeded; a clipboard error only shows a message box.
        If Shopupload = False Then
            Try
                If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.NetRequestInsert) = -1 Then
                    Clipboard.SetDataObject(strNetRequest)
                End If
            Catch ex As Exception
                MsgBox("Fehler beim kopieren des JSON-Strings in die Zwischenablage", MsgBoxStyle.Exclamation, "Zwischenablage")
            End Try
        End If

        ' Past the credential and group checks the result is True even when the shop refused the
        ' article; the outcome shows in ShopwareID and in the SetFailArticle call, not in the
        ' return value.
        Return True
    End Function

    ''' <summary>
    ''' Liste aller Daten für das Anlegen eines Artikels in Shopware
    ''' </summary>
    ''' <param name="WebshopID"></param>
    ''' <param name="Artikelnummer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function add_Article(ByVal WebshopID As Integer, ByVal Artikelnummer As String, ByVal WithImages As Boolean, ByVal WithDownloads As Boolean, Optional ByVal Demo As Boolean = False, Optional Update As Boolean = False) As String
        ' Dictionary keys have the form "field:code". Code 1 writes a quoted value followed by a
        ' comma, code 2 an unquoted value (number or JSON fragment) with a comma, code 3 a quoted
        ' value without comma and code 4 an unquoted value without comma. Values are stored as
        ' String, so integers added below are converted implicitly.
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim catIDs As New List(Of Integer)
        Dim SQL As String
        Dim rs As IGenericRecordset
        Dim rs2 As IGenericRecordset
        Dim bAttributes As Boolean = False
        Dim Properties As String
        Dim Preis As Boolean
        ' The flag is passed by reference into the variant and mainDetail builders, which set it
        ' to True when stock is above 0.
        Dim bActive As Boolean = False
        '------------------------------------------------
        SQL = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand, KHKArtikelVarianten.MittlererEK, KHKArtikelVarianten.LetzterEK, KHKArtikelVarianten.KalkulatorischerEK " & _
                     "from jaldetoWebshopArtikel " & _
                     "INNER JOIN KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant " & _
                     "INNER JOIN KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant " & _
                     "INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikel.Mandant = jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopArtikel.Artikelnummer = jaldetoWebshopArtikelNode.Artikelnummer " & _
                     "WHERE jaldetoWebshopArtikel.Mandant =" & ShopwareConnector._mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & WebshopID & " AND jaldetoWebshopArtikel.Artikelnummer = '" & SqlText(Artikelnummer) & "' AND KHKArtikelVarianten.AuspraegungID=0"
        ' The inner joins need a row in jaldetoWebshopArtikelNode and a base row (AuspraegungID 0) in
        ' KHKArtikelVarianten; without either, no data is found. Only the first row is read, even
        ' when several node rows exist.
        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        ' The inner joins need a jaldetoWebshopArtikelNode row and the base row with AuspraegungID
        ' 0; only the first result row is ever read from rs.
        rs.Open(SQL)
        If rs.EOF = True Then
            ' The message box appears in every mode, because this function receives no service or
            ' Shopupload flag.
            MsgBox("Es wurden keine Daten zum Artikel " & Artikelnummer & " gefunden!", MsgBoxStyle.Exclamation, "Keine Daten")
            ' An empty result does not stop IAddArticle, which still sends this empty string as
            ' the article data.
            Return (String.Empty)
        End If
        ' With VariantenItemMatrix -1, the variants come from the ERP's Auspraegungen of this
        ' article. Any other value reads the child articles in jaldetoWebshopArtikelVariantenChildren
        ' linked by VaterArtikelnummer, ordered by Variantentext. In both cases only rows marked
        ' active (-1) are read.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.VariantenItemMatrix)) = -1 Then
            ' Matrix mode reads every active non-base variant of the article together with its two
            ' Auspraegung values; the base row with AuspraegungID 0 is left out by the WHERE
            ' clause.
            SQL = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKVariantenAuspraegungen.Auspraegung1, KHKVariantenAuspraegungen.Auspraegung2, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand, KHKArtikelVarianten.MittlererEK, KHKArtikelVarianten.LetzterEK, KHKArtikelVarianten.KalkulatorischerEK " & _
                   "FROM jaldetoWebshopArtikel INNER JOIN KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant INNER JOIN KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant INNER JOIN jaldetoWebshopArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = jaldetoWebshopArtikelVarianten.Artikelnummer AND jaldetoWebshopArtikel.Mandant = jaldetoWebshopArtikelVarianten.Mandant AND jaldetoWebshopArtikel.WebshopID = jaldetoWebshopArtikelVarianten.WebshopID AND KHKArtikelVarianten.AuspraegungID = jaldetoWebshopArtikelVarianten.AuspraegungID INNER JOIN KHKVariantenAuspraegungen ON KHKArtikelVarianten.Mandant = KHKVariantenAuspraegungen.Mandant AND KHKArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID " & _
                   "WHERE (jaldetoWebshopArtikel.Mandant = " & ShopwareConnector._mandant.Id & ") AND (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikel.Artikelnummer = '" & SqlText(Artikelnummer) & "') AND (KHKArtikelVarianten.AuspraegungID <> 0) AND (jaldetoWebshopArtikelVarianten.Aktiv = - 1)"
        Else
            ' Child mode reads the child articles of this parent. It renames the child's EAN to
            ' EAN, sets Sonderpreis to a constant 0 and exposes the child's Aktiv as
            ' VarianteAktiv, and joins the parent's jaldetoWebshopArtikel row through
            ' VaterArtikelnummer for the same shop.
            SQL = "SELECT KHKArtikel.*, jaldetoWebshopArtikelVariantenChildren.*,KHKArtikelVarianten.Lagerbestand,KHKArtikelVarianten.EANNummer AS EAN,  KHKArtikelVarianten.Gewicht, 0 AS Sonderpreis, jaldetoWebshopArtikelVariantenChildren.Aktiv AS VarianteAktiv, jaldetoWebshopArtikel.*, KHKArtikelVarianten.MittlererEK, KHKArtikelVarianten.LetzterEK, KHKArtikelVarianten.KalkulatorischerEK " & _
                  "FROM jaldetoWebshopArtikelVariantenChildren INNER JOIN KHKArtikel ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer=KHKArtikel.Artikelnummer AND jaldetoWebshopArtikelVariantenChildren.Mandant=KHKArtikel.Mandant INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer=KHKArtikelVarianten.Artikelnummer AND jaldetoWebshopArtikelVariantenChildren.Mandant=KHKArtikelVarianten.Mandant AND KHKArtikelVarianten.AuspraegungID=jaldetoWebshopArtikelVariantenChildren.AuspraegungID INNER JOIN jaldetoWebshopArtikel ON jaldetoWebshopArtikel.Artikelnummer=jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer AND jaldetoWebshopArtikel.Mandant=jaldetoWebshopArtikelVariantenChildren.Mandant AND jaldetoWebshopArtikel.WebshopID=" & WebshopID & " " & _
                  "WHERE (jaldetoWebshopArtikelVariantenChildren.Mandant = " & ShopwareConnector._mandant.Id & ") AND (jaldetoWebshopArtikelVariantenChildren.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer = '" & SqlText(Artikelnummer) & "') AND (jaldetoWebshopArtikelVariantenChildren.Aktiv = -1) ORDER BY jaldetoWebshopArtikelVariantenChildren.Variantentext"
        End If
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(SQL)
        ' At least one variant row makes this an article with variants, which adds configuratorSet
        ' and variants and changes how active is decided below.
        If rs2.EOF = True Then
            bAttributes = False
        Else
            bAttributes = True
        End If
        ' Preisuebertragung of the base row switches prices on for the variants and the
        ' mainDetail, in each case together with Preisuebertragung_Variante.
        Preis = ConversionHelper.ToBoolean(rs("Preisuebertragung"))
        '-----------------------------------------------------------------------------------------------------------------------------
        If bAttributes = True Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.VariantenItemMatrix)) = -1 Then
                ' Set_Variantenmoeglichkeiten runs before both builders, and add_confset and
                ' add_var both receive the same rs2.
                ArticleValues.Set_Variantenmoeglichkeiten(Artikelnummer, WebshopID)
                dict.Add("configuratorSet:2", add_confset(rs2, WebshopID))
                dict.Add("variants:2", add_var(rs2, WebshopID, Preis, bActive))
            Else
                ' In child mode add_confsetOVM walks rs2 to its end; add_varOVM calls MoveFirst
                ' itself, so it still reads every child.
                dict.Add("configuratorSet:2", add_confsetOVM(rs2, WebshopID))
                dict.Add("variants:2", add_varOVM(rs2, WebshopID, Preis, bActive))
            End If
        Else
            ' Without variants rs2 is closed here; with variants it is closed after the dictionary
            ' is complete.
            rs2.Close()
        End If
        '----------------------------------------------------------------------------------------------------------------------------
        bActive = False
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelIstBezeichnungSchrift)) = -1 Then
            If Demo = True Then
                ' Demo mode comes from IAddArticle, which derives it from the decoded group text.
                dict.Add("name:1", ArticleValues.Name_Demo(rs))
            Else
                dict.Add("name:1", ArticleValues.Name(rs))
            End If
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Artikelsteuersatz)) = -1 Then
            dict.Add("taxId:1", ArticleValues.Tax(rs))
        End If
        ' mainDetail is added unconditionally, so the dictionary is never empty when the trailing
        ' comma is cut at the end.
        dict.Add("mainDetail:2", add_mainDetail(rs, Preis, WebshopID, bActive))
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelPageTitle)) <> 0 Then
            ' Unlike the other switches, which test for -1, the page title is sent for any nonzero
            ' ArtikelPageTitle value.
            dict.Add("metaTitle:1", ReplaceZeichen(ConversionHelper.ToString(rs("Title")), False, False))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelHerstellerID)) = -1 Then
            dict.Add("supplierId:1", ArticleValues.SupplierId(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelKurztext)) = -1 Then
            dict.Add("description:1", ArticleValues.ShortDescription(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelLangtext)) = -1 Then
            dict.Add("descriptionLong:1", ArticleValues.Description(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelHinzufuegen)) = -1 Then
            dict.Add("added:1", ArticleValues.Added(rs))
        End If
        ' LagTyp decides how "active" is found, and nothing is sent unless ArtikelAktiv is -1.
        ' With 0 the value comes from Active. With -1 an article without variants is active
        ' only when its main stock is above 0. With -2 the same stock rule applies, but only while
        ' LookupAbverkauf returns True for the article; otherwise Active decides. Articles
        ' with variants use Active in every mode.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LagTyp)) = 0 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelAktiv)) = -1 Then
                dict.Add("active:2", ArticleValues.Active(rs))
            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LagTyp)) = -1 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelAktiv)) = -1 Then
                If bAttributes = False Then
                    If bActive = True Then
                        dict.Add("active:2", 1)
                        ' IstSichtbar follows what is sent: -1 when the article goes out as
                        ' active, 0 when it goes out inactive.
                        SQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'"
                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
                    Else
                        dict.Add("active:2", 0)
                        SQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'"
                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
                    End If
                Else
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelAktiv)) = -1 Then
                        dict.Add("active:2", ArticleValues.Active(rs))
                    End If
                End If
            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LagTyp)) = -2 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelAktiv)) = -1 Then
                ' LookupAbverkauf receives the article number and shop ID; when it returns False
                ' this mode falls back to Active like LagTyp 0.
                If LookupAbverkauf(rs("Artikelnummer"), WebshopID) = True Then
                    If bAttributes = False Then
                        If bActive = True Then
                            dict.Add("active:2", 1)
                            SQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
                        Else
                            dict.Add("active:2", 0)
                            SQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
                        End If
                    Else
                        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelAktiv)) = -1 Then
                            dict.Add("active:2", ArticleValues.Active(rs))
                        End If
                    End If
                Else
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelAktiv)) = -1 Then
                        dict.Add("active:2", ArticleValues.Active(rs))
                    End If
                End If
            Else
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelAktiv)) = -1 Then
                    dict.Add("active:2", ArticleValues.Active(rs))
                End If
            End If
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Highlight)) = -1 Then
            dict.Add("highlight:2", ArticleValues.Highlight(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Keywords)) = -1 Then
            dict.Add("keywords:1", ArticleValues.Keywords(rs))
        End If
        ' Images and downloads go into the body only when BilderUebertragen is above -2 and both
        ' the property switch and the WithImages or WithDownloads argument are set; at -2 and
        ' below IAddArticle uploads them after the create.
        If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen) > -2 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderMitUebertragen)) = -1 And WithImages = True Then
                dict.Add("images:2", add_images(rs))
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.DownloadsMitUebertragen)) = -1 And WithDownloads = True Then
                dict.Add("downloads:2", add_downloads(rs))
            End If
        End If
        ' Categories are always sent on a create. With Update set they are sent only when
        ' UebertragenKategorieUpdaten is -1.
        catIDs = ArticleValues.CatIds(rs)
        If Update = True Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebertragenKategorieUpdaten)) = -1 Then
                dict.Add("categories:2", add_categories(catIDs))
            End If
        Else
            dict.Add("categories:2", add_categories(catIDs))
        End If

        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Ausverkaufsliste)) = -1 Then
            dict.Add("laststock:2", ArticleValues.Laststock(rs))
        End If

        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.ArtikelIstUebersetzung)) = -1 Then
            dict.Add("translations:2", ArticleValues.translations(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Prop_Artikel_Links)) = -1 Then
            dict.Add("links:2", ArticleValues.links(rs, WebshopID))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Prop_Artikel_Zubehoer)) = -1 Then
            dict.Add("related:2", ArticleValues.Zubehoer(rs, WebshopID))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Prop_Artikel_AehnlicheArtikel)) = -1 Then
            dict.Add("similar:2", ArticleValues.aehnlicheArtikel(rs, WebshopID))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Prop_Item_Eigenschaften)) = -1 Then
            ' With property set 0, or when propertyValues returns "[{}]", filterGroupId is sent
            ' empty and no propertyValues entry is added. For example, set 12 with real values
            ' sends filterGroupId "12" and the property list.
            If ConversionHelper.ToInt32(rs("ArtikeleigenschaftSetID")) <> 0 Then
                Properties = ArticleValues.propertyValues(rs("ArtikeleigenschaftSetID"), WebshopID, rs("Artikelnummer"))
                If Properties = "[{}]" Then
                    dict.Add("filterGroupId:1", "")
                Else
                    dict.Add("filterGroupId:1", rs("ArtikeleigenschaftSetID"))
                    dict.Add("propertyValues:2", Properties)
                End If
            Else
                dict.Add("filterGroupId:1", "")
            End If
        End If
        ' rs2 is closed here only when variants were found, because it was already closed above
        ' otherwise.
        rs.Close()
        If bAttributes = True Then
            rs2.Close()
        End If
        ' Every entry here has code 1 or 2 and ends with a comma. For example "name:1"=Shirt and
        ' "active:2"=1 give "name":"Shirt","active":1, and the last comma is cut below.
        For Each key In dict.Keys
            values = Split(key, ":")
            Select Case CInt(values(1))
                Case 1
                    JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """" & ",").ToString()
                Case 2
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString & ",").ToString()
                Case 3
                    JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """").ToString()
                Case 4
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
            End Select
        Next
        ' Cutting one character removes the comma after the last entry; this relies on mainDetail
        ' always being present.
        JSON = Left(JSON, Len(JSON) - 1)
        Return "{" & JSON & "}"
    End Function

    ''' <summary>
    ''' Varianten zu Artikel anlegen
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function add_var(ByVal rs As IGenericRecordset, ByVal WebshopID As Integer, ByVal Preis As Boolean, ByRef bLagerbestand As Boolean) As String
        ' Builds the JSON array of matrix variants: first one object per active variant row, then
        ' one inactive object per row of tswiWebshopVarianten.
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim iZeile As Integer
        Dim i As Integer
        Dim rs2 As IGenericRecordset
        Dim SQL As String
        Dim VarGroups As New List(Of String)
        '-------------Varianten ermitteln--------------
        VarGroups = ArticleValues.VarGroups(rs)
        '-------------------------------------------------
        SQL = "SELECT tswiWebshopVarianten.Auspraegung1, tswiWebshopVarianten.Auspraegung2, tswiWebshopVarianten.Option1, tswiWebshopVarianten.Option2, KHKVariantenAuspraegungen.AuspraegungID, jaldetoWebshopArtikelVarianten.WebshopID, KHKArtikelVarianten.Lagerbestand, KHKArtikel.*,jaldetoWebshopArtikel.*, jaldetoWebshopArtikelVarianten.Inhalt, KHKArtikelVarianten.EANNummer AS EAN, KHKArtikelVarianten.MittlererEK, KHKArtikelVarianten.LetzterEK, KHKArtikelVarianten.KalkulatorischerEK " & _
              "FROM tswiWebshopVarianten INNER JOIN KHKVariantenAuspraegungen ON tswiWebshopVarianten.Option1 = KHKVariantenAuspraegungen.Auspraegung1 AND tswiWebshopVarianten.Option2 = KHKVariantenAuspraegungen.Auspraegung2 AND tswiWebshopVarianten.Variante = KHKVariantenAuspraegungen.Variante INNER JOIN jaldetoWebshopArtikelVarianten ON KHKVariantenAuspraegungen.Mandant = jaldetoWebshopArtikelVarianten.Mandant AND KHKVariantenAuspraegungen.AuspraegungID = jaldetoWebshopArtikelVarianten.AuspraegungID INNER JOIN KHKArtikelVarianten ON KHKVariantenAuspraegungen.Mandant = KHKArtikelVarianten.Mandant AND KHKVariantenAuspraegungen.AuspraegungID = KHKArtikelVarianten.AuspraegungID AND jaldetoWebshopArtikelVarianten.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN KHKArtikel ON jaldetoWebshopArtikelVarianten.Mandant = KHKArtikel.Mandant AND jaldetoWebshopArtikelVarianten.Artikelnummer = KHKArtikel.Artikelnummer INNER JOIN jaldetoWebshopArtikel ON jaldetoWebshopArtikelVarianten.Artikelnummer = jaldetoWebshopArtikel.Artikelnummer AND jaldetoWebshopArtikelVarianten.Mandant = jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelVarianten.WebshopID = jaldetoWebshopArtikel.WebshopID " & _
              "WHERE (jaldetoWebshopArtikelVarianten.Aktiv = - 1) AND (jaldetoWebshopArtikelVarianten.Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "') AND (jaldetoWebshopArtikelVarianten.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikelVarianten.AbMenge=1)"
        'hier wurde die kernbedingung "KHKArtikelVarianten.Lagerbestand > 0" entfernt, um auch alle varianten ohne mit lager in shopware anzulegen.
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(SQL)
        ' In SQL a NULL never equals NULL, so a variant without a second value finds no row when
        ' Option2 is part of the join; the second query joins on Option1 and Variante only.
        If rs2.EOF = True Then
            rs2.Close()
            SQL = "SELECT tswiWebshopVarianten.Auspraegung1, tswiWebshopVarianten.Auspraegung2, tswiWebshopVarianten.Option1, tswiWebshopVarianten.Option2, KHKVariantenAuspraegungen.AuspraegungID, jaldetoWebshopArtikelVarianten.WebshopID, KHKArtikelVarianten.Lagerbestand, KHKArtikel.*,jaldetoWebshopArtikel.*, jaldetoWebshopArtikelVarianten.Inhalt, KHKArtikelVarianten.EANNummer AS EAN, KHKArtikelVarianten.MittlererEK, KHKArtikelVarianten.LetzterEK, KHKArtikelVarianten.KalkulatorischerEK " & _
              "FROM tswiWebshopVarianten INNER JOIN KHKVariantenAuspraegungen ON tswiWebshopVarianten.Option1 = KHKVariantenAuspraegungen.Auspraegung1 AND tswiWebshopVarianten.Variante = KHKVariantenAuspraegungen.Variante INNER JOIN jaldetoWebshopArtikelVarianten ON KHKVariantenAuspraegungen.Mandant = jaldetoWebshopArtikelVarianten.Mandant AND KHKVariantenAuspraegungen.AuspraegungID = jaldetoWebshopArtikelVarianten.AuspraegungID INNER JOIN KHKArtikelVarianten ON KHKVariantenAuspraegungen.Mandant = KHKArtikelVarianten.Mandant AND KHKVariantenAuspraegungen.AuspraegungID = KHKArtikelVarianten.AuspraegungID AND jaldetoWebshopArtikelVarianten.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN KHKArtikel ON jaldetoWebshopArtikelVarianten.Mandant = KHKArtikel.Mandant AND  jaldetoWebshopArtikelVarianten.Artikelnummer = KHKArtikel.Artikelnummer INNER JOIN jaldetoWebshopArtikel ON jaldetoWebshopArtikelVarianten.Artikelnummer = jaldetoWebshopArtikel.Artikelnummer AND jaldetoWebshopArtikelVarianten.Mandant = jaldetoWebshopArtikel.Mandant And jaldetoWebshopArtikelVarianten.WebshopID = jaldetoWebshopArtikel.WebshopID " & _
              "WHERE (jaldetoWebshopArtikelVarianten.Aktiv = - 1) AND (jaldetoWebshopArtikelVarianten.Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "') AND (jaldetoWebshopArtikelVarianten.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikelVarianten.AbMenge=1)"
            'hier wurde die kernbedingung "KHKArtikelVarianten.Lagerbestand > 0" entfernt, um auch alle varianten ohne mit lager in shopware anzulegen.
            rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
            rs2.Open(SQL)
        End If
        '----------------------------------------------------
        iZeile = 0
        Do Until rs2.EOF = True
            ' The flag is reset for every row, so it describes only the current variant. After the
            ' loop it holds the last row's state, and add_Article resets it anyway.
            Dim VarInstock As Decimal = Nothing
            bLagerbestand = False
            dict.Clear()
            dict.Add("isMain:1", ArticleValues.isMain(rs2, WebshopID))
            dict.Add("number:1", ArticleValues.VarNumber(rs2))

            VarInstock = ArticleValues.InstockVar(rs2)
            If bLagerbestand = False Then
                If VarInstock > 0 Then
                    bLagerbestand = True
                Else
                    bLagerbestand = False
                End If
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebertragenEinkaufspreisVarianten)) = -1 Then
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.EinkaufspreisverwendenVarianten)) < 0 Then
                    dict.Add("purchasePrice:1", ArticleValues.get_EKPreis(rs2))
                End If
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BestandUebertragen)) = -1 Then
                ' The decimal stock becomes text, so it is written quoted in the current culture's
                ' format.
                dict.Add("instock:1", VarInstock)
            End If
            dict.Add("additionaltext:1", ArticleValues.additionaltext(rs2))
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.VersandkostenFrei)) = -1 Then
                ' shippingFree comes from the parent row, the same for every variant, and code 5
                ' writes it unquoted with a comma, like code 2.
                dict.Add("shippingFree:5", ArticleValues.ShippingFree(rs))
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.EANUebertragen)) = -1 Then
                dict.Add("ean:1", ConversionHelper.ToString(rs2("EAN")))
            End If
            ' With LagTyp 0 the stored active value of the variant is sent as a number in quotes.
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LagTyp)) = 0 Then
                ' When LagTyp is not 0, including -2, a variant is active only when its own stock
                ' is above 0. Unlike add_varOVM, LookupAbverkauf is not consulted here.
                dict.Add("active:1", CStr(ConversionHelper.ToInt32(ArticleValues.Active(rs2))))
            Else
                If bLagerbestand = True Then
                    dict.Add("active:1", 1)
                Else
                    dict.Add("active:1", "0")
                End If
            End If
            ' With Inhalt nonzero, the decimal is turned into text and a comma becomes a dot, for
            ' example 0,5 under a German culture becomes "0.5". unitId is sent only in this case.
            If ConversionHelper.ToDecimal(rs2("Inhalt")) <> 0 Then
                dict.Add("purchaseUnit:1", Replace(CStr(ConversionHelper.ToDecimal(rs2("Inhalt"))), ",", "."))
                dict.Add("referenceUnit:1", ArticleValues.Referenceunit(rs2))
                dict.Add("unitId:1", CStr(ArticleValues.UnitId(rs2)))
            Else
                dict.Add("purchaseUnit:1", "")
                dict.Add("referenceUnit:1", "")
            End If

            ' Options are built with modus 2 and the parent's article number.
            dict.Add("configuratorOptions:2", add_confOptions(rs2, WebshopID, ConversionHelper.ToString(rs("Artikelnummer")), 2))
            If Preis = True And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Preisuebertragung_Variante)) = -1 Then
                dict.Add("prices:2", add_prices(rs2))
            End If
            ' BilderUebertragen at -3 or lower gives the main variant the full attribute set, the
            ' shipping time and the supplier number, and the other variants the variant
            ' attributes. Above -3, for example at -2, every variant gets only the variant
            ' attributes.
            If Not ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen)) > -3 Then
                If ArticleValues.isMain(rs2, WebshopID) = 1 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebergabeAttribute)) = -1 Then
                        dict.Add("attribute:2", add_attributes(rs2))
                    End If
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LieferzeitwertUebertragen)) = -1 Then
                        dict.Add("shippingtime:1", ConversionHelper.ToString(rs2("USER_jaldetoWebshopLieferzeit")))
                    End If
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.PrioHstNr)) = -1 Then
                        dict.Add("supplierNumber:1", ArticleValues.SupplierNumber(rs))
                    End If
                Else
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebergabeAttribute)) = -1 Then
                        dict.Add("attribute:2", add_attributesVar(rs2))
                    End If
                End If
            Else
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebergabeAttribute)) = -1 Then
                    dict.Add("attribute:2", add_attributesVar(rs2))
                End If
            End If

            ' The array text is built by hand: "{" before the first row, "},{" after every row but
            ' the last and "}" after the last, chosen by comparing the row index with RecordCount.
            ' Three rows give {a},{b},{c}.
            If iZeile = 0 Then
                JSON &= "{"
            End If
            For Each key In dict.Keys
                values = Split(key, ":")
                Select Case CInt(values(1))
                    Case 1
                        JSON &= """" & values(0) & """:" & """" & dict(key).ToString & """" & ","
                    Case 2
                        JSON &= """" & values(0) & """:" & dict(key).ToString & ","
                    Case 3
                        JSON &= """" & values(0) & """:" & """" & dict(key).ToString & """"
                    Case 4
                        JSON &= """" & values(0) & """:" & dict(key).ToString
                    Case 5
                        JSON &= """" & values(0) & """:" & dict(key).ToString & ","
                End Select
            Next
            ' Cutting the last character removes the comma after the row's last entry, since no
            ' entry here uses code 3 or 4.
            JSON = Left(JSON, Len(JSON) - 1)
            If iZeile <> rs2.RecordCount - 1 Then
                JSON &= "},{"
            Else
                JSON &= "}"
            End If
            iZeile = iZeile + 1
            rs2.MoveNext()
        Loop
        rs2.Close()
        ' These two calls run after the active variants are read and before tswiWebshopVarianten
        ' is queried again for the inactive entries.
        ArticleValues.Set_InaktiveAktiv4Artikel(ConversionHelper.ToString(rs("Variante")), ConversionHelper.ToString(rs("Artikelnummer")))
        ArticleValues.Set_AktiveInaktiv4Artikel(ConversionHelper.ToString(rs("Artikelnummer")), WebshopID)
        ' With more than one variant group every active row is read; with one group only rows
        ' whose Auspraegung2 is filled.
        If VarGroups.Count > 1 Then
            SQL = "SELECT * FROM tswiWebshopVarianten WHERE Aktiv=-1"
        Else
            SQL = "SELECT * FROM tswiWebshopVarianten WHERE Aktiv=-1 AND Auspraegung2 is not NULL"
        End If
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(SQL)
        iZeile = 0
        i = 0
        Dim connection As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim lookup As GenericDataLookup = New GenericDataLookup(connection)
        ' Each row here becomes a variant sent with isMain 0, active 0, instock 0 (when stock is
        ' sent) and an empty additional text.
        Do Until rs2.EOF = True
            dict.Clear()
            dict.Add("isMain:1", "0")
            'Set the special articlenumber
            If IsDBNull(rs2("Option2")) = False Then
                ' The variant number is the article number plus the AuspraegungID whose
                ' Auspraegung1 and Auspraegung2 match Option1 and Option2. Without a match the
                ' suffix is MaxID() plus a counter; "+" binds tighter than "&", so with MaxID 120
                ' two unmatched rows get _120 and _121.
                If lookup.GetInt32("AuspraegungID", "KHKVariantenAuspraegungen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Auspraegung1='" & SqlText(rs2("Option1")) & "' AND Auspraegung2='" & SqlText(rs2("Option2")) & "'") = 0 Then
                    dict.Add("number:1", ConversionHelper.ToString(rs("Artikelnummer")) & "_" & ArticleValues.MaxID() + i)
                    i = i + 1
                Else
                    dict.Add("number:1", ConversionHelper.ToString(rs("Artikelnummer")) & "_" & lookup.GetInt32("AuspraegungID", "KHKVariantenAuspraegungen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Auspraegung1='" & SqlText(rs2("Option1")) & "' AND Auspraegung2='" & SqlText(rs2("Option2")) & "'"))
                End If
            Else
                ' Rows without Option2 are matched against Auspraegung2 IS NULL, because an
                ' equality test would never match a NULL.
                If lookup.GetInt32("AuspraegungID", "KHKVariantenAuspraegungen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Auspraegung1='" & SqlText(rs2("Option1")) & "' AND Auspraegung2 is NULL") = 0 Then
                    dict.Add("number:1", ConversionHelper.ToString(rs("Artikelnummer")) & "_" & ArticleValues.MaxID() + i)
                    i = i + 1
                Else
                    dict.Add("number:1", ConversionHelper.ToString(rs("Artikelnummer")) & "_" & lookup.GetInt32("AuspraegungID", "KHKVariantenAuspraegungen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Auspraegung1='" & SqlText(rs2("Option1")) & "' AND Auspraegung2 is NULL"))
                End If
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BestandUebertragen)) = -1 Then
                dict.Add("instock:1", "0")
            End If
            dict.Add("additionaltext:1", "")
            dict.Add("active:1", "0")
            dict.Add("configuratorOptions:2", add_confOptions(rs2, WebshopID, ConversionHelper.ToString(rs("Artikelnummer")), 2))
            If Preis = True And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Preisuebertragung_Variante)) = -1 Then
                ' Prices of these entries come from the parent row rs, not from a variant row.
                dict.Add("prices:2", add_prices(rs))
            End If
            ' ",{" joins the first inactive entry to the array text of the active entries written
            ' above.
            If iZeile = 0 Then
                JSON &= ",{"
            End If
            For Each key In dict.Keys
                values = Split(key, ":")
                Select Case CInt(values(1))
                    Case 1
                        JSON &= """" & values(0) & """:" & """" & dict(key).ToString & """" & ","
                    Case 2
                        JSON &= """" & values(0) & """:" & dict(key).ToString & ","
                    Case 3
                        JSON &= """" & values(0) & """:" & """" & dict(key).ToString & """"
                    Case 4
                        JSON &= """" & values(0) & """:" & dict(key).ToString
                End Select
            Next
            JSON = Left(JSON, Len(JSON) - 1)
            If iZeile <> rs2.RecordCount - 1 Then
                JSON &= "},{"
            Else
                JSON &= "}"
            End If
            iZeile = iZeile + 1
            rs2.MoveNext()
        Loop

        rs2.Close()
        ' Set_ALLInaktiv receives the article's Variante value after the last read of
        ' tswiWebshopVarianten.
        ArticleValues.Set_ALLInaktiv(ConversionHelper.ToString(rs("Variante")))
        Return "[" & JSON & "]"
    End Function

    ''' <summary>
    ''' Varianten zu Artikel anlegen
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function add_varOVM(ByVal rs As IGenericRecordset, ByVal WebshopID As Integer, ByVal Preis As Boolean, ByRef bLagerbestand As Boolean) As String
        ' Builds the variants array from child articles. The rows come from rs, the child
        ' recordset opened by add_Article, and inactive entries come from tswiWebshopVariantenOVM.
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim iZeile As Integer
        Dim i As Integer
        Dim VarInstock As Decimal
        Dim sVater As String
        Dim iVarSet As Integer
        Dim rs3 As GenericRecordset
        Dim SQL As String
        Dim tempiLaenge As Integer = 0
        iZeile = 0
        ' add_confsetOVM may have left rs at its end, so the cursor is reset. Parent number and
        ' VariantenSet are taken from the first row, because every row belongs to the same parent.
        rs.MoveFirst()
        sVater = ConversionHelper.ToString(rs("VaterArtikelnummer"))
        iVarSet = ConversionHelper.ToInt32(rs("VariantenSet"))
        Dim connection As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim lookup As GenericDataLookup = New GenericDataLookup(connection)
        Do Until rs.EOF = True
            bLagerbestand = False
            ' Child stock is read here for the active decision and read again when instock is
            ' sent.
            VarInstock = ArticleValues.InstockVarOVM(rs, WebshopID)
            dict.Clear()
            dict.Add("isMain:1", ArticleValues.isMainOVM(rs))
            ' A child with an AuspraegungID is numbered "<Artikelnummer>_<AuspraegungID>", for
            ' example A100_7; a child with 0 keeps its plain number.
            If ConversionHelper.ToInt32(rs("AuspraegungID")) <> 0 Then
                dict.Add("number:1", ConversionHelper.ToString(rs("Artikelnummer")) & "_" & ConversionHelper.ToString(rs("AuspraegungID")))
            Else
                dict.Add("number:1", ConversionHelper.ToString(rs("Artikelnummer")))
            End If

            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebertragenEinkaufspreisVarianten)) = -1 Then
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.EinkaufspreisverwendenVarianten)) < 0 Then
                    dict.Add("purchasePrice:1", ArticleValues.get_EKPreis(rs))
                End If
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BestandUebertragen)) = -1 Then
                dict.Add("instock:1", ArticleValues.InstockVarOVM(rs, WebshopID))
            End If
            ' The additional text joins both variant texts, for example "Variante: Rot | XL"; both
            ' go through ReplaceZeichen.
            dict.Add("additionaltext:1", "Variante: " & ReplaceZeichen(rs("Variantentext"), False, False) & " | " & ReplaceZeichen(ConversionHelper.ToString(rs("Variantentext2")), False, False))
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.VersandkostenFrei)) = -1 Then
                dict.Add("shippingFree:5", ArticleValues.ShippingFree(rs))
            End If
            ' VarInstock holds the stock read at the top of the loop. bLagerbestand was reset there, so the
            ' state applies to this child only.
            If bLagerbestand = False Then
                If VarInstock > 0 Then
                    bLagerbestand = True
                Else
                    bLagerbestand = False
                End If
            End If
            ' Only LagTyp 0, -1 and -2 add an active entry; any other value leaves the key out for
            ' the child.
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LagTyp)) = 0 Then
                dict.Add("active:1", CStr(ConversionHelper.ToInt32(ArticleValues.ActiveOVM(rs))))
            ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LagTyp)) = -1 Then
                If bLagerbestand = True Then
                    dict.Add("active:1", 1)
                Else
                    dict.Add("active:1", "0")
                End If
            ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LagTyp)) = -2 Then
                ' For -2, the stock rule applies only when LookupAbverkauf returns True for
                ' the child; otherwise ActiveOVM decides.
                If LookupAbverkauf(rs("Artikelnummer"), WebshopID) = True Then
                    If bLagerbestand = True Then
                        dict.Add("active:1", 1)
                    Else
                        dict.Add("active:1", "0")
                    End If
                Else
                    dict.Add("active:1", CStr(ConversionHelper.ToInt32(ArticleValues.ActiveOVM(rs))))
                End If
            End If


            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.GewichtVerwenden)) = -1 Then
                dict.Add("weight:1", ArticleValues.Weight(rs))
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.EANUebertragen)) = -1 Then
                dict.Add("ean:1", ConversionHelper.ToString(rs("EAN")))
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LieferzeitwertUebertragen)) = -1 Then
                dict.Add("shippingtime:1", ConversionHelper.ToString(rs("USER_jaldetoWebshopLieferzeit")))
            End If
            If ConversionHelper.ToDecimal(ArticleValues.Purchaseunit(rs)) <> 0 Then
                dict.Add("purchaseUnit:1", ArticleValues.Purchaseunit(rs))
                dict.Add("referenceUnit:1", ArticleValues.Referenceunit(rs))
                dict.Add("unitId:1", CStr(ArticleValues.UnitId(rs)))
            Else
                dict.Add("purchaseUnit:1", "")
                dict.Add("referenceUnit:1", "")
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.VariantenItemMatrix)) = 0 Then
                ' With VariantenItemMatrix 0 every child gets the parent's Mengeneinheit as
                ' packUnit.
                dict.Add("packUnit:1", ConversionHelper.ToString(lookup.GetString("Mengeneinheit", "jaldetoWebshopArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & SqlText(rs("VaterArtikelnummer")) & "'")))
            End If

            dict.Add("configuratorOptions:2", add_confOptionsOVM(rs))
            If Preis = True And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Preisuebertragung_Variante)) = -1 Then
                dict.Add("prices:2", add_prices(rs))
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebergabeAttribute)) = -1 Then
                dict.Add("attribute:2", add_attributes(rs))
            End If
            If iZeile = 0 Then
                JSON &= "{"
            End If
            For Each key In dict.Keys
                values = Split(key, ":")
                Select Case CInt(values(1))
                    Case 1
                        JSON &= """" & values(0) & """:" & """" & dict(key).ToString & """" & ","
                    Case 2
                        JSON &= """" & values(0) & """:" & dict(key).ToString & ","
                    Case 3
                        JSON &= """" & values(0) & """:" & """" & dict(key).ToString & """"
                    Case 4
                        JSON &= """" & values(0) & """:" & dict(key).ToString
                    Case 5
                        JSON &= """" & values(0) & """:" & dict(key).ToString & ","
                End Select
            Next
            JSON = Left(JSON, Len(JSON) - 1)
            ' The same manual array assembly as in add_var, using the child recordset's
            ' RecordCount.
            If iZeile <> rs.RecordCount - 1 Then
                JSON &= "},{"
            Else
                JSON &= "}"
            End If
            iZeile = iZeile + 1
            rs.MoveNext()
        Loop
        ' The temporary table is rebuilt for this parent before the inactive entries are read.
        SetTempVariantenOVM(sVater, WebshopID, iVarSet)
        ' Reads this connection's rows with Aktiv 0 whose Option1 and whose Option2 each occur in
        ' some row of the table that has Aktiv 1.
        SQL = "SELECT * FROM tswiWebshopVariantenOVM WHERE Option1 IN (SELECT Option1 FROM tswiWebshopVariantenOVM WHERE Aktiv=1) AND Option2 IN (SELECT Option2 FROM tswiWebshopVariantenOVM WHERE Aktiv=1) AND Aktiv=0 AND ConnID=" & iConnID & ""
        rs3 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs3.Open(SQL)
        iZeile = 0
        ' After the loop rs sits at its end; MoveFirst makes add_prices below use the first
        ' child's row for every inactive entry.
        rs.MoveFirst()
        Do Until rs3.EOF = True
            dict.Clear()
            dict.Add("isMain:1", "0")
            'Set the special articlenumber
            If ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND VaterArtikelnummer='" & SqlText(sVater) & "' AND Variantentext='" & SqlText(rs3("Option1")) & "' AND Variantentext2='" & SqlText(rs3("Option2")) & "'")) = "" Then
                dict.Add("number:1", sVater & "_" & ConversionHelper.ToString(rs3("ID")))
            Else
                dict.Add("number:1", ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & WebshopID & " AND VaterArtikelnummer='" & SqlText(sVater) & "' AND Variantentext='" & SqlText(rs3("Option1")) & "' AND Variantentext2='" & SqlText(rs3("Option2")) & "'")))
            End If
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BestandUebertragen)) = -1 Then
                dict.Add("instock:1", "0")
            End If
            dict.Add("additionaltext:1", "")
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.VersandkostenFrei)) = -1 Then
                ' shippingFree is written here as a quoted "0" with code 1, while the active
                ' children send it unquoted with code 5.
                dict.Add("shippingFree:1", "0")
            End If
            dict.Add("active:1", "0")
            dict.Add("configuratorOptions:2", add_confOptionsOVMInaktiv(rs3))
            If Preis = True And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Preisuebertragung_Variante)) = -1 Then
                dict.Add("prices:2", add_prices(rs))
            End If
            If iZeile = 0 Then
                ' ",{" joins the first inactive entry to the active entries above.
                JSON &= ",{"
            End If
            For Each key In dict.Keys
                values = Split(key, ":")
                Select Case CInt(values(1))
                    Case 1
                        JSON &= """" & values(0) & """:" & """" & dict(key).ToString & """" & ","
                    Case 2
                        JSON &= """" & values(0) & """:" & dict(key).ToString & ","
                    Case 3
                        JSON &= """" & values(0) & """:" & """" & dict(key).ToString & """"
                    Case 4
                        JSON &= """" & values(0) & """:" & dict(key).ToString
                End Select
            Next
            JSON = Left(JSON, Len(JSON) - 1)
            If iZeile <> rs3.RecordCount - 1 Then
                JSON &= "},{"
            Else
                JSON &= "}"
            End If
            iZeile = iZeile + 1
            rs3.MoveNext()
        Loop
        rs3.Close()
        rs3 = Nothing
        ' The child recordset passed in by add_Article is closed here.
        rs.Close()

        Return "[" & JSON & "]"
    End Function

    Public Function add_confOptionsOVMInaktiv(ByVal rs As GenericRecordset) As Object
        Dim JSON As String
        ' Result for a row with groups Farbe and Größe and options Rot and XL:
        ' [{"group":"Farbe","option":"Rot"},{"group":"Größe","option":"XL"}]. The values are
        ' written as stored, without ReplaceZeichen.
        JSON = """group"":""" & ConversionHelper.ToString(rs("Auspraegung1")) & """,""option"":""" & ConversionHelper.ToString(rs("Option1")) & """},{""group"":""" & ConversionHelper.ToString(rs("Auspraegung2")) & """,""option"":""" & ConversionHelper.ToString(rs("Option2")) & """"
        Return "[{" & JSON & "}]"
    End Function


    ''' <summary>
    ''' Fills tswiWebshopVariantenOVM with every pair of distinct Variantentext and Variantentext2
    ''' among the parent's active children for which no active child exists in this shop. Rows are
    ''' keyed by iConnID, and iLfdNr numbers them from 1 in each call.
    ''' </summary>
    Public Sub SetTempVariantenOVM(ByVal sVaterArtikelnummer As String, ByVal iWebshopID As Integer, ByVal iVarSet As Integer)
        Dim SQL As String
        Dim rs As GenericRecordset
        Dim rs2 As GenericRecordset
        Dim bStatus As Boolean
        Dim sVar As String
        Dim iLfdNr As Integer = 0
        Dim sAusp1 As String
        Dim sAusp2 As String

        Dim connection As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim lookup As GenericDataLookup = New GenericDataLookup(connection)
        '------Inaktive Varianten löschen---------------------------
        SQL = "DELETE FROM tswiWebshopVariantenOVM WHERE ConnID=" & iConnID & ""
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
        ' With no variant set the table stays empty for this connection, and add_varOVM then finds
        ' no inactive rows.
        If iVarSet = 0 Then
            Exit Sub
        End If
        ' The set name and both group names come from jaldetoWebshopVariantenSets and are copied into
        ' every row.
        sVar = ConversionHelper.ToString(lookup.GetString("VariantenSet", "jaldetoWebshopVariantenSets", "Mandant=" & ShopwareConnector._mandant.Id & " AND ID=" & iVarSet & ""))
        sAusp1 = ConversionHelper.ToString(lookup.GetString("Auspraegung1", "jaldetoWebshopVariantenSets", "Mandant=" & ShopwareConnector._mandant.Id & " AND ID=" & iVarSet & ""))
        sAusp2 = ConversionHelper.ToString(lookup.GetString("Auspraegung2", "jaldetoWebshopVariantenSets", "Mandant=" & ShopwareConnector._mandant.Id & " AND ID=" & iVarSet & ""))
        'Eineindeutige Varianten holen.
        SQL = "SELECT Variantentext AS Variante FROM jaldetoWebshopArtikelVariantenChildren WHERE VaterArtikelnummer='" & SqlText(sVaterArtikelnummer) & "' AND Aktiv=-1 GROUP BY Variantentext"
        rs = _mandant.MainDevice.GenericConnection.OpenRecordset(SQL, True)
        Do Until rs.EOF = True
            SQL = "SELECT Variantentext2 AS Variante FROM jaldetoWebshopArtikelVariantenChildren WHERE VaterArtikelnummer='" & SqlText(sVaterArtikelnummer) & "' AND Aktiv=-1 GROUP BY Variantentext2"
            rs2 = _mandant.MainDevice.GenericConnection.OpenRecordset(SQL, True)
            Do Until rs2.EOF = True
                ' The lookup returns the Aktiv value of the child with exactly this pair in this
                ' shop, and 0 when no such child exists. With first texts Rot and Blau and second
                ' texts S and M, where only Rot/S and Blau/M are active, Rot/M gets ID 1 and
                ' Blau/S gets ID 2.
                bStatus = (ConversionHelper.ToInt32(lookup.GetInt32("Aktiv", "jaldetoWebshopArtikelVariantenChildren", "Mandant=" & ShopwareConnector._mandant.Id & " AND WebshopID=" & iWebshopID & " AND VaterArtikelnummer='" & SqlText(sVaterArtikelnummer) & "' AND Variantentext='" & SqlText(rs("Variante")) & "' AND Variantentext2='" & SqlText(rs2("Variante")) & "'")) <> 0)
                If bStatus = False Then
                    iLfdNr = iLfdNr + 1
                    ' Only pairs without an active child are inserted, so the Aktiv column of
                    ' every inserted row is 0.
                    SQL = "INSERT INTO tswiWebshopVariantenOVM(ConnID, ID, Variante, VarianteID, Auspraegung1, Auspraegung2, Option1, Option2, Aktiv) " & _
                          "VALUES(" & iConnID & "," & iLfdNr & ",'" & SqlText(sVar) & "'," & iVarSet & ",'" & SqlText(sAusp1) & "','" & SqlText(sAusp2) & "','" & SqlText(rs("Variante")) & "','" & SqlText(rs2("Variante")) & "'," & ConversionHelper.ToInt32(bStatus) & ")"
                    _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
                End If
                rs2.MoveNext()
            Loop
            rs2.Close()
            rs2 = Nothing
            rs.MoveNext()
        Loop
        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' baut die Optionen zu einer Variante auf.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function add_confOptions(ByVal rs As IGenericRecordset, ByVal WebshopID As Integer, ByVal Artikelnummer As String, ByVal modus As Integer) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim vaLen As Integer
        Dim i As Integer
        Dim VarGroups As New List(Of String)
        Dim OptName As String
        ' The group names come from the variant row, and the counted group is the loop index.
        VarGroups = ArticleValues.VarGroups(rs)
        'kreuze anzahl vargroups durch
        vaLen = VarGroups.Count - 1
        For i = 0 To vaLen
            dict.Clear()
            ' The group name goes through ReplaceZeichen; confoptionname receives the raw group
            ' name, the article number and the modus.
            OptName = ReplaceZeichen(VarGroups.Item(i).ToString, False, False)
            dict.Add("group:1", OptName)
            dict.Add("option:3", ArticleValues.confoptionname(rs, WebshopID, VarGroups.Item(i).ToString, Artikelnummer, modus))
            For Each key In dict.Keys
                values = Split(key, ":")
                Select Case CInt(values(1))
                    Case 1
                        JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """" & ",").ToString()
                    Case 3
                        JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """").ToString()
                End Select
            Next
            ' Groups are joined with "},{" and the result is wrapped in "[{" and "}]". With groups
            ' Farbe and Größe: [{"group":"Farbe","option":"Rot"},{"group":"Größe","option":"XL"}].
            If i <> VarGroups.Count - 1 Then
                JSON = sb.Append("},{").ToString()
            End If
        Next
        Return "[{" & JSON & "}]"
    End Function

    Public Function add_confOptionsOVM(ByVal rs As IGenericRecordset) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim OptName As String
        Dim sGruppen As String
        Dim sGruppenwerte As String()
        Dim iAnzGruppen As Integer

        ' Both group titles are joined with ";". An empty second title leaves the text ending in
        ' ";", for example "Farbe;", which means one group; "Farbe;Größe" means two.
        sGruppen = ConversionHelper.ToString(rs.Item("Gruppentitel")) & ";" & ConversionHelper.ToString(rs.Item("Gruppentitel2"))
        sGruppenwerte = Split(sGruppen, ";")
        If Right(sGruppen, 1) = ";" Then
            iAnzGruppen = 1
        Else
            iAnzGruppen = 2
        End If
        For i = 1 To iAnzGruppen
            dict.Clear()
            If iAnzGruppen = 1 Then
                ' With one group an empty first title is sent as "Variante"; with two groups the
                ' titles are used as they are.
                dict.Add("group:1", ConversionHelper.ToString(IIf(ConversionHelper.ToString(rs.Item("Gruppentitel")) = "", "Variante", ReplaceZeichen(ConversionHelper.ToString(rs.Item("Gruppentitel")), False, False))))
                dict.Add("option:3", ConversionHelper.ToString(ReplaceZeichen(rs.Item("Variantentext"), False, False)))
            Else
                If i = 1 Then
                    dict.Add("group:1", ConversionHelper.ToString(ReplaceZeichen(rs.Item("Gruppentitel"), False, False)))
                    dict.Add("option:3", ConversionHelper.ToString(ReplaceZeichen(rs.Item("Variantentext"), False, False)))
                Else
                    dict.Add("group:1", ConversionHelper.ToString(ReplaceZeichen(rs.Item("Gruppentitel2"), False, False)))
                    dict.Add("option:3", ConversionHelper.ToString(ReplaceZeichen(rs.Item("Variantentext2"), False, False)))
                End If
            End If
            For Each key In dict.Keys
                values = Split(key, ":")
                Select Case CInt(values(1))
                    Case 1
                        JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """" & ",").ToString()
                    Case 3
                        JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """").ToString()
                End Select
            Next
            ' The separator is written only after the first of two groups, giving [{group
            ' 1},{group 2}].
            If iAnzGruppen = 2 And i = 1 Then
                JSON = sb.Append("},{").ToString()
            End If
        Next
        Return "[{" & JSON & "}]"
    End Function

    ''' <summary>
    ''' baut das ConfigurationSet auf
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function add_confset(ByVal rs As IGenericRecordset, ByVal WebshopID As Integer) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim type As Integer
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim VarGroups As New List(Of String)
        ' The result is {"groups":[...]}, where the groups array comes from add_confgroups.
        VarGroups = ArticleValues.VarGroups(rs)
        dict.Add("groups:4", add_confgroups(rs, VarGroups, WebshopID))
        For Each key In dict.Keys
            values = Split(key, ":")
            type = CInt(values(1))
            Select Case type
                Case 4
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
            End Select
        Next
        Return "{" & JSON & "}"
    End Function

    Public Function add_confsetOVM(ByVal rs As IGenericRecordset, ByVal WebshopID As Integer) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim type As Integer
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim sGruppen As String
        ' The joined titles let add_confgroupsOVM count the groups by the trailing ";".
        sGruppen = ConversionHelper.ToString(rs.Item("Gruppentitel")) & ";" & ConversionHelper.ToString(rs.Item("Gruppentitel2"))
        dict.Add("groups:4", add_confgroupsOVM(rs, sGruppen))
        For Each key In dict.Keys
            values = Split(key, ":")
            type = CInt(values(1))
            Select Case type
                Case 4
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
            End Select
        Next
        Return "{" & JSON & "}"
    End Function
    ''' <summary>
    ''' baut die ConfiguratorGroups
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="VarGroups"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function add_confgroups(ByVal rs As IGenericRecordset, ByVal VarGroups As List(Of String), ByVal WebshopID As Integer) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer = 0
        Dim iLaenge As Integer = 0
        Dim OptName As String
        i = VarGroups.Count - 1
        iLaenge = VarGroups.Count - 1
        For index = 0 To iLaenge
            dict.Clear()
            ' Each group object is {"name":...,"options":[...]}. add_options gets the group's
            ' index and the number of groups, which choose its query.
            OptName = ReplaceZeichen(VarGroups.Item(index).ToString, False, False)
            dict.Add("name:1", OptName)
            dict.Add("options:4", add_options(rs, index, VarGroups.Count, WebshopID))
            For Each key In dict.Keys
                values = Split(key, ":")
                Select Case CInt(values(1))
                    Case 1
                        ' A missing value is written as an empty quoted string, so the comma
                        ' layout stays intact.
                        If dict(key) Is Nothing Then
                            JSON = sb.Append("""" & values(0) & """:" & """" & """" & ",").ToString()
                        Else
                            JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """" & ",").ToString()
                        End If
                    Case 4
                        If dict(key) Is Nothing Then
                            JSON = sb.Append("""" & values(0) & """:" & """" & """" & ",").ToString()
                        Else
                            JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
                        End If
                End Select
            Next
            ' Groups are separated by "},{", and the result is wrapped in "[{" and "}]".
            If index <> VarGroups.Count - 1 Then
                JSON = sb.Append("},{").ToString()
            End If
            i = i - 1
        Next
        Return "[{" & JSON & "}]"
    End Function
    Public Function add_confgroupsOVM(ByVal rs As IGenericRecordset, ByVal sGruppen As String) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim index As Integer = 0
        Dim OptName As String = ""
        Dim sGruppenwerte As String()
        sGruppenwerte = Split(sGruppen, ";")
        Dim iAnzGruppen As Integer
        ' A trailing ";" means the second title is empty and only one group is built.
        If Right(sGruppen, 1) = ";" Then
            iAnzGruppen = 1
        Else
            iAnzGruppen = 2
        End If
        For index = 1 To iAnzGruppen
            ' add_optionsOVM reads rs to its end, so the cursor is reset before every group.
            rs.MoveFirst()
            dict.Clear()
            If index = 1 Then
                ' An empty title becomes "Variante" for either group.
                OptName = ConversionHelper.ToString(IIf(ConversionHelper.ToString(rs.Item("Gruppentitel")) = "", "Variante", ReplaceZeichen(ConversionHelper.ToString(rs.Item("Gruppentitel")), False, False)))
            Else
                OptName = ConversionHelper.ToString(IIf(ConversionHelper.ToString(rs.Item("Gruppentitel2")) = "", "Variante", ReplaceZeichen(ConversionHelper.ToString(rs.Item("Gruppentitel2")), False, False)))
            End If
            dict.Add("name:1", OptName)
            dict.Add("options:4", add_optionsOVM(rs, iAnzGruppen, index))
            For Each key In dict.Keys
                values = Split(key, ":")
                Select Case CInt(values(1))
                    Case 1
                        JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """" & ",").ToString()
                    Case 4
                        JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
                End Select
            Next
            ' The separator follows only the first of two groups.
            If iAnzGruppen = 2 And index = 1 Then
                JSON = sb.Append("},{").ToString()
            End If
        Next
        Return "[{" & JSON & "}]"
    End Function

    ''' <summary>
    ''' gibt die gruppenoptionen zu jeder cg; falls es 1 optionsgruppe gibt werden keine varianten zurück gegeben.
    ''' </summary>
    ''' <param name="rs">datenmenge die die kriterien enthält die werte zur konfiguratorgruppe enthält. </param>
    ''' <param name="i">zählvariable</param>
    ''' <param name="VarGroupCount">anzahl der variantengruppen</param>
    ''' <returns>json anweisung für die optionen</returns>
    ''' <remarks></remarks>
    Public Function add_options(ByVal rs As IGenericRecordset, ByVal i As Integer, ByVal VarGroupCount As Integer, ByVal WebshopID As Integer) As String
        Dim rs2 As IGenericRecordset
        Dim sql As String
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim z As Integer = 0
        Dim OptName As String
        ' With several groups, index 0 reads the distinct Auspraegung1 values and any higher index
        ' the distinct Auspraegung2 values of the article's variants in this shop, without a
        ' filter on Aktiv.
        If VarGroupCount > 1 Then
            If i = 0 Then
                sql = "SELECT jaldetoWebshopArtikelVarianten.WebshopID, jaldetoWebshopArtikelVarianten.Artikelnummer, jaldetoWebshopArtikelVarianten.Mandant, KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung1 as Option1 " & _
                      "FROM jaldetoWebshopArtikelVarianten INNER JOIN KHKVariantenAuspraegungen ON jaldetoWebshopArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID " & _
                      "WHERE WebshopID=" & WebshopID & " " & _
                      "GROUP BY jaldetoWebshopArtikelVarianten.WebshopID, jaldetoWebshopArtikelVarianten.Artikelnummer, jaldetoWebshopArtikelVarianten.Mandant, KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung1 " & _
                      "HAVING (jaldetoWebshopArtikelVarianten.Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "')"
            Else
                sql = "SELECT jaldetoWebshopArtikelVarianten.WebshopID, jaldetoWebshopArtikelVarianten.Artikelnummer, jaldetoWebshopArtikelVarianten.Mandant, KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung2 as Option2 " & _
                     "FROM jaldetoWebshopArtikelVarianten INNER JOIN KHKVariantenAuspraegungen ON jaldetoWebshopArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID " & _
                     "WHERE WebshopID=" & WebshopID & " " & _
                     "GROUP BY jaldetoWebshopArtikelVarianten.WebshopID, jaldetoWebshopArtikelVarianten.Artikelnummer, jaldetoWebshopArtikelVarianten.Mandant, KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung2 " & _
                     "HAVING (jaldetoWebshopArtikelVarianten.Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "')"
            End If
        Else
            ' With a single group only active variants are read, and only their Auspraegung1
            ' values.
            sql = "SELECT jaldetoWebshopArtikelVarianten.WebshopID, jaldetoWebshopArtikelVarianten.Artikelnummer, jaldetoWebshopArtikelVarianten.Mandant, KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung1 as Option1 " & _
                "FROM jaldetoWebshopArtikelVarianten INNER JOIN KHKVariantenAuspraegungen ON jaldetoWebshopArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID " & _
                "WHERE WebshopID=" & WebshopID & "  AND (jaldetoWebshopArtikelVarianten.Aktiv = -1) " & _
                "GROUP BY jaldetoWebshopArtikelVarianten.WebshopID, jaldetoWebshopArtikelVarianten.Artikelnummer, jaldetoWebshopArtikelVarianten.Mandant, KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung1 " & _
                "HAVING (jaldetoWebshopArtikelVarianten.Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "')"
        End If
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(sql)
        ' The array closes and the function returns at the row whose index equals RecordCount-1.
        ' Options Rot, Blau give [{"name":"Rot"},{"name":"Blau"}].
        Do Until rs2.EOF = True
            If VarGroupCount > 1 Then
                If i > 0 Then
                    OptName = ReplaceZeichen(rs2("Option2"), False, False)
                    If z = rs2.RecordCount - 1 Then
                        JSON = sb.Append("{""name"":""" & OptName & """}").ToString()
                        Return "[" & JSON & "]"
                    Else
                        JSON = sb.Append("{""name"":""" & OptName & """},").ToString()
                        z = z + 1
                        rs2.MoveNext()
                    End If
                Else
                    OptName = ReplaceZeichen(rs2("Option1"), False, False)
                    If z = rs2.RecordCount - 1 Then
                        JSON = sb.Append("{""name"":""" & OptName & """}").ToString()
                        Return "[" & JSON & "]"
                    Else
                        JSON = sb.Append("{""name"":""" & OptName & """},").ToString()
                        z = z + 1
                        rs2.MoveNext()
                    End If
                End If
            Else
                OptName = ReplaceZeichen(rs2("Option1"), False, False)
                If z = rs2.RecordCount - 1 Then
                    JSON = sb.Append("{""name"":""" & OptName & """}").ToString()
                    Return "[" & JSON & "]"
                Else
                    JSON = sb.Append("{""name"":""" & OptName & """},").ToString()
                    z = z + 1
                    rs2.MoveNext()
                End If
            End If
        Loop
        rs2.Close()
        ' Without rows the function returns an empty string.
        Return String.Empty
    End Function

    Public Function add_optionsOVM(ByVal rs As IGenericRecordset, ByVal iAnzahl As Integer, ByVal iIndex As Integer) As String
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim z As Integer = 0
        Dim OptName As String
        Dim OptName2 As String
        Dim Optionsbezeichnung As String()
        Dim Optionsbezeichnung2 As String()
        ' Both arrays start with one empty slot, which the first found name overwrites. An unused
        ' array keeps the empty slot and is skipped when the text is written.
        ReDim Optionsbezeichnung(0)
        ReDim Optionsbezeichnung2(0)
        ' For the second group the cursor is reset before reading.
        If iIndex = 2 Then rs.MoveFirst()
        Dim iAnzOptionen As Integer = 0
        Dim iAnzOptionen2 As Integer = 0
        Do Until rs.EOF = True
            If iAnzahl = 1 Then
                ' Names are kept once each, in the order they first appear: rows Rot, Blau, Rot
                ' give Rot, Blau.
                If System.Linq.Enumerable.Contains(Optionsbezeichnung, ConversionHelper.ToString(ReplaceZeichen(rs.Item("Variantentext"), False, False))) = False Then
                    OptName = ReplaceZeichen(rs.Item("Variantentext"), False, False)
                    ReDim Preserve Optionsbezeichnung(iAnzOptionen)
                    Optionsbezeichnung(iAnzOptionen) = OptName
                    iAnzOptionen = iAnzOptionen + 1
                End If
            Else
                If iIndex = 1 Then
                    If System.Linq.Enumerable.Contains(Optionsbezeichnung, ConversionHelper.ToString(ReplaceZeichen(rs.Item("Variantentext"), False, False))) = False Then
                        OptName = ReplaceZeichen(rs.Item("Variantentext"), False, False)
                        ReDim Preserve Optionsbezeichnung(iAnzOptionen)
                        Optionsbezeichnung(iAnzOptionen) = OptName
                        iAnzOptionen = iAnzOptionen + 1
                    End If
                Else
                    If System.Linq.Enumerable.Contains(Optionsbezeichnung2, ConversionHelper.ToString(ReplaceZeichen(rs.Item("Variantentext2"), False, False))) = False Then
                        OptName2 = ReplaceZeichen(rs.Item("Variantentext2"), False, False)
                        ReDim Preserve Optionsbezeichnung2(iAnzOptionen2)
                        Optionsbezeichnung2(iAnzOptionen2) = OptName2
                        iAnzOptionen2 = iAnzOptionen2 + 1
                    End If
                End If
            End If
            z = z + 1
            rs.MoveNext()
        Loop
        ' The first array is written first. For group 1 it returns at its last name; for group 2
        ' its only slot is empty, so the second array is written instead.
        For z = 0 To Optionsbezeichnung.Length - 1
            If Optionsbezeichnung(z) <> "" Then
                If z = Optionsbezeichnung.Length - 1 Then
                    JSON = sb.Append("{""name"":""" & Optionsbezeichnung(z) & """}").ToString()
                    Return "[" & JSON & "]"
                Else
                    JSON = sb.Append("{""name"":""" & Optionsbezeichnung(z) & """},").ToString()
                End If
            End If
        Next
        ' Second-group names, for example S, M give [{"name":"S"},{"name":"M"}].
        For z = 0 To Optionsbezeichnung2.Length - 1
            If Optionsbezeichnung2(z) <> "" Then
                If z = Optionsbezeichnung2.Length - 1 Then
                    JSON = sb.Append("{""name"":""" & Optionsbezeichnung2(z) & """}").ToString()
                    Return "[" & JSON & "]"
                Else
                    JSON = sb.Append("{""name"":""" & Optionsbezeichnung2(z) & """},").ToString()
                End If
            End If
        Next
        rs.Close()
        Return String.Empty
    End Function

    ''' <summary>
    ''' baut das Feld mainDetail auf (enthällt Artikelinformattionen sowie die Variante in der alle wresentlichen Informationen enthalten sind.)
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns>JSONString für das mainDetail</returns>
    ''' <remarks>Pflichtfelder nach der API: active, number. 
    ''' ohne definierten Lagerbestand wird die Variante nicht übergeben da sie nicht bestellbar ist.</remarks>
    Public Function add_mainDetail(ByVal rs As IGenericRecordset, ByVal Preis As Boolean, ByVal WebshopID As Integer, ByRef bLagerbestand As Boolean) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim type As Integer = 1
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        '------Mainvarianteselektierung---
        dict.Add("number:1", ArticleValues.Number(rs))
        '----------------------------------
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Einheit)) = -1 Then
            ' unitId uses code 2, so it is written unquoted.
            dict.Add("unitId:2", ArticleValues.UnitId(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.PrioHstNr)) = -1 Then
            dict.Add("supplierNumber:1", ArticleValues.SupplierNumber(rs))
        End If
        ' Stock is read once and used both for the ByRef flag and for the instock entry.
        Dim Instock As Decimal = ArticleValues.Instock(rs, WebshopID)
        If bLagerbestand = False Then
            If Instock > 0 Then
                bLagerbestand = True
            Else
                bLagerbestand = False
            End If
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebertragenEinkaufspreisVarianten)) = -1 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.EinkaufspreisverwendenVarianten)) < 0 Then
                dict.Add("purchasePrice:1", ArticleValues.get_EKPreis(rs))
            End If
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Ausverkaufsliste)) = -1 Then
            dict.Add("laststock:2", ArticleValues.Laststock(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BestandUebertragen)) = -1 Then
            dict.Add("instock:1", Instock)
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.MindestAnzahl)) = -1 Then
            ' The key holds a trailing space; Split gives "1 " as the code, which CInt reads as 1,
            ' and the field name stays stockMin.
            dict.Add("stockMin:1 ", ArticleValues.Stockmin(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.GewichtVerwenden)) = -1 Then
            dict.Add("weight:1", ArticleValues.Weight(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BreiteUebertragen)) = -1 Then
            dict.Add("width:1", ArticleValues.Width(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LaengeUebertragen)) = -1 Then
            dict.Add("len:1", ArticleValues.Length(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.HoeheUebertragen)) = -1 Then
            dict.Add("height:1", ArticleValues.Height(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.EANUebertragen)) = -1 Then
            dict.Add("ean:1", ArticleValues.EAN(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Preiseinheit)) = -1 Then
            dict.Add("purchaseUnit:1", ArticleValues.Purchaseunit(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Referenzeinheit)) = -1 Then
            dict.Add("referenceUnit:1", ArticleValues.Referenceunit(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Packinhalt)) = -1 Then
            dict.Add("packUnit:1", ArticleValues.Packunit(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.VersandkostenFrei)) = -1 Then
            dict.Add("shippingFree:2", ArticleValues.ShippingFree(rs))
        End If
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.UebergabeAttribute)) = -1 Then
            dict.Add("attribute:2", add_attributes(rs))
        End If

        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.LieferzeitwertUebertragen)) = -1 Then
            dict.Add("shippingtime:1", ConversionHelper.ToString(rs("USER_jaldetoWebshopLieferzeit")))
        End If
        ' The main detail is always sent with active "1"; prices are added only when the article's
        ' price flag and Preisuebertragung_Variante are both set.
        If Preis = True And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.Preisuebertragung_Variante)) = -1 Then
            dict.Add("active:1", "1")
            dict.Add("prices:2", add_prices(rs))
        Else
            dict.Add("active:1", "1")
        End If
        For Each key In dict.Keys
            values = Split(key, ":")
            type = CInt(values(1))
            Select Case type
                Case 1
                    JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """" & ",").ToString()
                Case 2
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString & ",").ToString()
                Case 3
                    JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """").ToString()
                Case 4
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
            End Select
        Next
        ' Cutting the last character removes the final comma, since no entry here uses code 3 or 4
        ' and number is always present.
        JSON = Left(JSON, Len(JSON) - 1)
        Return "{" & JSON & "}"
    End Function

    Public Function add_mainDetailForPrices(ByVal rs As IGenericRecordset) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim type As Integer = 1
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        '------Mainvarianteselektierung---
        dict.Add("prices:4", add_prices(rs))
        For Each key In dict.Keys
            values = Split(key, ":")
            type = CInt(values(1))
            Select Case type
                Case 4
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
            End Select
        Next
        Return "{" & JSON & "}"
    End Function

    ''' <summary>
    ''' erstellt die Kategoriefelder
    ''' </summary>
    ''' <param name="catIDs">liste der kategorien</param>
    ''' <returns>string für die kategoriezuweisung des artikels</returns>
    ''' <remarks>pflichtfeld sind die ids</remarks>
    Public Function add_categories(ByVal catIDs As List(Of Integer)) As String
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim intLoop As Integer
        ' Each ID is written quoted. IDs 5 and 7 give [{"id":"5"},{"id":"7"}], and the function
        ' returns at the last index.
        For intLoop = 0 To catIDs.Count
            If intLoop = catIDs.Count - 1 Then
                JSON = sb.Append("{" & """" & "id" & """" & ":" & """" & catIDs.Item(intLoop).ToString & """" & "}").ToString()
                Return "[" & JSON & "]"
            Else
                JSON = sb.Append("{" & """" & "id" & """" & ":" & """" & catIDs.Item(intLoop).ToString & """" & "},").ToString()
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' erstellt das Attributsfeld für die Variante
    ''' </summary>
    ''' <returns> string mit dem id feld sowie den felder die als attribute geliefert werden. weitere evtl. umzuwandelnde zeichen werden hierzu durch die funktion verändert/entfernt
    ''' e.g. {"id": "1"} mit eigenschaften werden dies felder entsprechend angepasst.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function add_attributes(ByVal rs As IGenericRecordset) As String
        Return ArticleValues.Attributes(rs)
    End Function

    Public Function add_attributesVar(ByVal rs As IGenericRecordset) As String
        Return ArticleValues.AttributesVar(rs)
    End Function

    ''' <summary>
    ''' erstellt den preis für eine spezielle zuweisung an einen kunden eines bestimmten customergroups 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function add_prices(ByVal rs As IGenericRecordset) As String
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim SQL As String

        Dim connection As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim lookup As GenericDataLookup = New GenericDataLookup(connection)
        '------Kundengruppen aus dem shop holen------------
        SQL = "SELECT * FROM jaldetoWebshopKundengruppen WHERE Mandant=" & ShopwareConnector._mandant.Id & ""
        Dim grp As GenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        grp.Open(SQL)

        Do Until grp.EOF = True
            ' The text built so far is passed in, so add_priceGroups knows whether to start with a
            ' comma; its result is appended. Groups EK and H give [{...EK...},{...H...}].
            JSON = sb.Append(add_priceGroups(JSON, rs, ConversionHelper.ToString(grp("Kuerzel")), ConversionHelper.ToInt32(grp("PreislistenID")), ConversionHelper.ToString(grp("BruttoNetto")), ConversionHelper.ToInt32(grp("VergleichspreislistenID")), ConversionHelper.ToString(grp("PreiskennzeichenVergleich")))).ToString()
            grp.MoveNext()
        Loop

        grp.Close()
        Return "[" & JSON & "]"
    End Function
    Public Function add_priceGroups(ByVal str As String, ByVal rs As IGenericRecordset, ByVal Group As String, ByVal ListeID As Integer, ByVal BruttoNetto As String, Optional ByVal VergleichslisteID As Integer = 0, Optional ByVal BruttoNetto2 As String = "") As String
        Dim sb As New System.Text.StringBuilder
        Dim SQL As String
        Dim von As Integer
        Dim iBis As Integer
        Dim einzelpreis As Decimal
        Dim steuer As Decimal
        Dim sonderpreis As Decimal
        Dim pseudoPreis As Decimal
        Dim iCounter As Integer = 0
        Dim rabatt As Decimal = Nothing

        ' PreisGruppen is emptied on every call, so the one-entry rule with a comparison list
        ' applies within one group only.
        PreisGruppen = ""

        Dim connection As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim lookup As GenericDataLookup = New GenericDataLookup(connection)

        '-------Prüfung ob AuspraegungID in KHKPreislistenArtikel für die liste gepflegt ist.... Wenn nicht dann Basisliste, wenn Basisliste keinen Artikelpreis auch Basisliste...-----------
        SQL = "SELECT * FROM KHKPreislistenArtikel WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "' And ListeID = " & ListeID & " AND AuspraegungID =" & rs("AuspraegungID") & ""
        Dim rs2 As IGenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(SQL)
        If rs2.EOF Then 'Kein Artikelpreis gefunden-> Basisliste oder keine Zuordnung
            ListeID = ConversionHelper.ToInt32(lookup.GetInt32("Basisliste", "KHKPreislisten", "Mandant=" & ShopwareConnector._mandant.Id & " AND ID=" & ListeID & ""))
        End If

        ' The comparison list falls back to its Basisliste in the same way.
        SQL = "SELECT * FROM KHKPreislistenArtikel WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "' And ListeID = " & VergleichslisteID & " AND AuspraegungID =" & rs("AuspraegungID") & ""
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(SQL)
        If rs2.EOF Then 'Kein Artikelpreis gefunden-> Basisliste oder keine Zuordnung
            VergleichslisteID = ConversionHelper.ToInt32(lookup.GetInt32("Basisliste", "KHKPreislisten", "Mandant=" & ShopwareConnector._mandant.Id & " AND ID=" & VergleichslisteID & ""))
        End If
        rs2 = Nothing

        ' A comparison list that still holds no price for this article and variant is dropped by
        ' setting its ID to 0.
        If VergleichslisteID <> 0 Then
            SQL = "SELECT * FROM KHKPreislistenArtikel WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "' And ListeID = " & VergleichslisteID & " AND AuspraegungID =" & rs("AuspraegungID") & ""
            rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
            rs2.Open(SQL)
            If rs2.EOF Then 'Kein Artikelpreis gefunden-> Basisliste oder keine Zuordnung
                VergleichslisteID = 0
            End If
            rs2 = Nothing
        End If

        SQL = "SELECT * FROM KHKPreislistenArtikel WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "' And ListeID = " & ListeID & " AND AuspraegungID =" & rs("AuspraegungID") & " AND AbMenge > 0"
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        '-------Prüfung ob AuspraegungID in KHKPreislistenArtikel für die liste gepflegt ist....Ende--------------
        rs2.Open(SQL)

        ' Without a comparison list, tier rows above AbMenge 0 are used when any exist, and
        ' iCounter records that case; otherwise all rows of the list are read. With a comparison
        ' list all rows are read, ordered by AbMenge.
        If VergleichslisteID = 0 Then
            If rs2.EOF Then
                rs2.Close()
                SQL = "SELECT * FROM KHKPreislistenArtikel WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "' And ListeID = " & ListeID & " AND AuspraegungID =" & rs("AuspraegungID") & " ORDER BY AbMenge"
            Else
                rs2.Close()
                iCounter = iCounter + 1
                SQL = "SELECT * FROM KHKPreislistenArtikel WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "' And ListeID = " & ListeID & " AND AuspraegungID =" & rs("AuspraegungID") & " AND AbMenge > 0 ORDER BY AbMenge"
            End If
        Else
            SQL = "SELECT * FROM KHKPreislistenArtikel WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer = '" & SqlText(rs("Artikelnummer")) & "' And ListeID = " & ListeID & " AND AuspraegungID =" & rs("AuspraegungID") & " ORDER BY AbMenge"
        End If
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(SQL)


        ' The list's IstBruttopreis tells whether its prices include tax; it decides the
        ' conversions below together with the group's BruttoNetto text.
        Dim bBrutto As Boolean = ConversionHelper.ToDBBoolean(lookup.GetBoolean("IstBruttopreis", "KHKPreislisten", "Mandant =" & ShopwareConnector._mandant.Id & " AND ID =" & ListeID & ""))

        ' With no price rows the incoming text is emptied, so no comma is added and an empty
        ' string is returned.
        If rs2.EOF = True Then
            str = ""
        End If
        ' With DefaultPreisueberragung -1, no comparison list and tiers above 0, an extra entry
        ' covers the quantities below the first tier.
        If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.DefaultPreisueberragung) = -1 Then
            If VergleichslisteID = 0 Then
                If iCounter > 0 Then
                    Do Until rs2.EOF = True
                        'ursprünglich eigentlich bei abmenge 0 die preise übertragen, allerdings nur implementiert wenn noch kein staffelpreis da ist.

                        If rs2.Item("AbMenge") <> 0 And rs2.Item("AbMenge") <> 1 Then
                            von = 1
                            einzelpreis = ConversionHelper.ToDecimal(lookup.GetDecimal("Einzelpreis", "KHKPreislistenArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND ListeID=" & ListeID & " AND AbMenge=0 AND AuspraegungID =" & rs("AuspraegungID") & ""))
                            If BruttoNetto = "Netto" Then
                                If bBrutto = True Then
                                    ' A net group on a gross list divides by (100 + rate) / 100:
                                    ' 119.00 at 19 % becomes 100.00.
                                    einzelpreis = einzelpreis / ((100 + ArticleValues.Steuersatz(rs)) / 100)
                                    sonderpreis = ConversionHelper.ToDecimal(rs("Sonderpreis")) / ((100 + ArticleValues.Steuersatz(rs)) / 100)
                                    pseudoPreis = ConversionHelper.ToDecimal(rs("Pseudopreis")) / ((100 + ArticleValues.Steuersatz(rs)) / 100)
                                Else
                                    einzelpreis = ConversionHelper.ToDecimal(einzelpreis)
                                    sonderpreis = ConversionHelper.ToDecimal(rs("Sonderpreis"))
                                    pseudoPreis = ConversionHelper.ToDecimal(rs("Pseudopreis"))
                                End If
                            Else
                                If bBrutto = True Then
                                    einzelpreis = ConversionHelper.ToDecimal(einzelpreis)
                                    sonderpreis = ConversionHelper.ToDecimal(rs("Sonderpreis"))
                                    pseudoPreis = ConversionHelper.ToDecimal(rs("Pseudopreis"))
                                Else
                                    ' A gross group on a net list adds the tax amount: 100.00 at
                                    ' 19 % becomes 119.00.
                                    steuer = einzelpreis * ArticleValues.Steuersatz(rs) / 100
                                    einzelpreis = einzelpreis + steuer
                                    steuer = ConversionHelper.ToDecimal(rs("Sonderpreis")) * ArticleValues.Steuersatz(rs) / 100
                                    sonderpreis = ConversionHelper.ToDecimal(rs("Sonderpreis")) + steuer
                                    steuer = ConversionHelper.ToDecimal(rs("Pseudopreis")) * ArticleValues.Steuersatz(rs) / 100
                                    pseudoPreis = ConversionHelper.ToDecimal(rs("Pseudopreis")) + steuer
                                End If
                            End If
                            '---------------------------------------
                            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.RabattsatzUebergeben) = -1 Then
                                ' Customer prices apply only when bKundenmanagement is 1 after
                                ' get_Berechtigung and the group's KundengruppeShop names an
                                ' account marked KsPreis in jaldetoWebshopKunden.
                                Call get_Berechtigung()
                                If bKundenmanagement = 1 Then
                                    Dim KdNr As String
                                    Dim bKsPreis As Boolean
                                    KdNr = ConversionHelper.ToString(lookup.GetString("KundengruppeShop", "jaldetoWebshopKundengruppen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kuerzel='" & SqlText(Group) & "'"))
                                    bKsPreis = ConversionHelper.ToBoolean(lookup.GetBoolean("KsPreis", "jaldetoWebshopKunden", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kto='" & SqlText(KdNr) & "'"))
                                    If KdNr <> "" And bKsPreis = True Then
                                        Dim beleg As Sagede.OfficeLine.Wawi.BelegEngine.Beleg
                                        Dim bpos As Sagede.OfficeLine.Wawi.BelegEngine.BelegPosition
                                        Dim bRabattMatrix As Boolean
                                        beleg = New Sagede.OfficeLine.Wawi.BelegEngine.Beleg(ShopwareConnector._mandant, CType(4000, Sagede.OfficeLine.Wawi.Tools.Erfassungsart))
                                        bpos = New Sagede.OfficeLine.Wawi.BelegEngine.BelegPosition(beleg)
                                        beleg.Initialize("VFR", Now(), CShort(Year(Now)))
                                        beleg.SetKonto(KdNr, False)
                                        ' The customer price comes from a document position built
                                        ' for the group's shop customer account and this article
                                        ' and variant; without a comparison list it replaces the
                                        ' unit price, with one it replaces the special price.
                                        bpos.SetArtikel(CStr(rs("Artikelnummer")), CInt(rs("AuspraegungID")))
                                        If VergleichslisteID = 0 Then
                                            einzelpreis = bpos.Einzelpreis
                                        Else
                                            sonderpreis = bpos.Einzelpreis
                                        End If
                                        rabatt = bpos.Rabatt
                                        bRabattMatrix = ConversionHelper.ToBoolean(lookup.GetBoolean("Rabattmatrix", "jaldetoWebshopKundengruppen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kuerzel='" & SqlText(Group) & "'"))
                                        If bRabattMatrix = True Then
                                            If VergleichslisteID = 0 Then
                                                If rabatt > 0 Then
                                                    ' With Rabattmatrix set, a positive discount is
                                                    ' applied once more: 100.00 at 10 % becomes 90.00.
                                                    einzelpreis = einzelpreis * ((100 - rabatt) / 100)
                                                End If
                                            Else
                                                If rabatt > 0 Then
                                                    sonderpreis = sonderpreis * ((100 - rabatt) / 100)
                                                End If
                                            End If
                                        End If
                                        ' The special price is capped at the list's AbMenge 0 unit
                                        ' price.
                                        If sonderpreis > ConversionHelper.ToDecimal(lookup.GetDecimal("Einzelpreis", "KHKPreislistenArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND ListeID=" & ListeID & " AND AbMenge=0 AND AuspraegungID =" & rs("AuspraegungID") & "")) Then
                                            sonderpreis = ConversionHelper.ToDecimal(lookup.GetDecimal("Einzelpreis", "KHKPreislistenArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND ListeID=" & ListeID & " AND AbMenge=0 AND AuspraegungID =" & rs("AuspraegungID") & ""))
                                        End If
                                        beleg = Nothing
                                        bpos = Nothing
                                        ' Setting the comparison ID to 0 makes the later entries
                                        ' of this group use the path without a comparison list.
                                        VergleichslisteID = 0
                                    End If
                                End If
                            End If
                            '--------------------------------------
                            If str <> "" Then
                                str = sb.Append(",").ToString()
                            End If
                            ' The extra entry runs from 1 to the first tier's AbMenge minus 1.
                            str = sb.Append(add_price(Group, von, einzelpreis, sonderpreis, 0, CStr(rs2.Item("AbMenge") - 1), VergleichslisteID, CInt(rs("AuspraegungID")), ArticleValues.Steuersatz(rs), BruttoNetto, bBrutto, CStr(rs("Artikelnummer")), BruttoNetto2, rabatt, pseudoPreis)).ToString()
                        End If
                        rs2.MoveNext()
                        Exit Do
                    Loop
                End If
            End If
        End If
        ' The cursor goes back to the first tier for the main loop.
        If Not IsNothing(rs2) Then
            If Not rs2.RecordCount = 0 Then
                rs2.MoveFirst()
            End If
        End If
        Do Until rs2.EOF = True
            ' A comma goes before each entry when text exists, unless the group already got its
            ' single comparison entry.
            If PreisGruppen.Contains(Group) = False Then
                If str <> "" Then
                    str = sb.Append(",").ToString()
                End If
            End If
            ' Tier AbMenge 0 starts at 1. With PreisgruppeBerechnen -1 and UmrechnungsfaktorGP
            ' above 1, the start is divided by the factor and stored as an Integer: 10 / 4 = 2.5
            ' becomes 2.
            If rs2.Item("AbMenge") = 0 Then
                von = 1
            Else
                von = ConversionHelper.ToInt32(rs2.Item("AbMenge"))
                If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.PreisgruppeBerechnen) = -1 Then
                    If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                        von = von / ConversionHelper.ToDecimal((rs("UmrechnungsfaktorGP")))
                    End If
                End If
            End If
            If BruttoNetto = "Netto" Then
                If bBrutto = True Then
                    ' A net group on a gross list takes the AbMenge 0 price for every tier and
                    ' removes the tax; the other cases use the tier row's own unit price.
                    einzelpreis = ConversionHelper.ToDecimal(lookup.GetDecimal("Einzelpreis", "KHKPreislistenArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND AbMenge=0" & " AND AuspraegungID=" & rs("AuspraegungID") & " AND ListeID=" & ListeID & "") / ((100 + ArticleValues.Steuersatz(rs)) / 100))
                    sonderpreis = ConversionHelper.ToDecimal(rs("Sonderpreis")) / ((100 + ArticleValues.Steuersatz(rs)) / 100)
                    pseudoPreis = ConversionHelper.ToDecimal(rs("Pseudopreis")) / ((100 + ArticleValues.Steuersatz(rs)) / 100)
                Else
                    einzelpreis = ConversionHelper.ToDecimal(rs2("Einzelpreis"))
                    sonderpreis = ConversionHelper.ToDecimal(rs("Sonderpreis"))
                    pseudoPreis = ConversionHelper.ToDecimal(rs("Pseudopreis"))
                End If
            Else
                If bBrutto = True Then
                    einzelpreis = ConversionHelper.ToDecimal(rs2("Einzelpreis"))
                    sonderpreis = ConversionHelper.ToDecimal(rs("Sonderpreis"))
                    pseudoPreis = ConversionHelper.ToDecimal(rs("Pseudopreis"))
                Else
                    steuer = ConversionHelper.ToDecimal(rs2("Einzelpreis")) * ArticleValues.Steuersatz(rs) / 100
                    einzelpreis = ConversionHelper.ToDecimal(rs2("Einzelpreis")) + steuer
                    steuer = ConversionHelper.ToDecimal(rs("Sonderpreis")) * ArticleValues.Steuersatz(rs) / 100
                    sonderpreis = ConversionHelper.ToDecimal(rs("Sonderpreis")) + steuer
                    steuer = ConversionHelper.ToDecimal(rs("Pseudopreis")) * ArticleValues.Steuersatz(rs) / 100
                    pseudoPreis = ConversionHelper.ToDecimal(rs("Pseudopreis")) + steuer
                End If
            End If

            '---------------------------------------
            rs2.MoveNext()
            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.RabattsatzUebergeben) = -1 Then
                Call get_Berechtigung()
                If bKundenmanagement = 1 Then
                    Dim KdNr As String
                    Dim bKsPreis As Boolean
                    KdNr = ConversionHelper.ToString(lookup.GetString("KundengruppeShop", "jaldetoWebshopKundengruppen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kuerzel='" & SqlText(Group) & "'"))
                    bKsPreis = ConversionHelper.ToBoolean(lookup.GetBoolean("KsPreis", "jaldetoWebshopKunden", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kto='" & SqlText(KdNr) & "'"))
                    If KdNr <> "" And bKsPreis = True Then
                        Dim beleg As Sagede.OfficeLine.Wawi.BelegEngine.Beleg
                        Dim bpos As Sagede.OfficeLine.Wawi.BelegEngine.BelegPosition
                        Dim bRabattMatrix As Boolean
                        beleg = New Sagede.OfficeLine.Wawi.BelegEngine.Beleg(ShopwareConnector._mandant, CType(4000, Sagede.OfficeLine.Wawi.Tools.Erfassungsart))
                        bpos = New Sagede.OfficeLine.Wawi.BelegEngine.BelegPosition(beleg)
                        beleg.Initialize("VFR", Now(), CShort(Year(Now)))
                        beleg.SetKonto(KdNr, False)
                        bpos.SetArtikel(CStr(rs("Artikelnummer")), CInt(rs("AuspraegungID")))
                        ' The customer price is asked for the tier's start quantity; an error from
                        ' RefreshArtikelpreis is swallowed, and the position's current price is
                        ' used.
                        bpos.Menge = von
                        Try
                            bpos.RefreshArtikelpreis()
                        Catch ex As Exception

                        End Try
                        If VergleichslisteID = 0 Then
                            einzelpreis = bpos.Einzelpreis
                        Else
                            sonderpreis = bpos.Einzelpreis
                        End If
                        rabatt = bpos.Rabatt
                        bRabattMatrix = ConversionHelper.ToBoolean(lookup.GetBoolean("Rabattmatrix", "jaldetoWebshopKundengruppen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kuerzel='" & SqlText(Group) & "'"))
                        If bRabattMatrix = True Then
                            If VergleichslisteID = 0 Then
                                If rabatt > 0 Then
                                    einzelpreis = einzelpreis * ((100 - rabatt) / 100)
                                End If
                            Else
                                If rabatt > 0 Then
                                    sonderpreis = sonderpreis * ((100 - rabatt) / 100)
                                End If
                            End If
                        End If
                        ' In this loop the special price is capped at the comparison list's
                        ' AbMenge 0 unit price.
                        If sonderpreis > ConversionHelper.ToDecimal(lookup.GetDecimal("Einzelpreis", "KHKPreislistenArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND ListeID=" & VergleichslisteID & " AND AbMenge=0 AND AuspraegungID =" & rs("AuspraegungID") & "")) Then
                            sonderpreis = ConversionHelper.ToDecimal(lookup.GetDecimal("Einzelpreis", "KHKPreislistenArtikel", "Mandant=" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND ListeID=" & VergleichslisteID & " AND AbMenge=0" & " AND AuspraegungID =" & rs("AuspraegungID") & ""))
                        End If
                        beleg = Nothing
                        bpos = Nothing
                        VergleichslisteID = 0
                    End If
                End If
            End If
            '---------------------------------------
            If sonderpreis = einzelpreis Then
                sonderpreis = 0
            End If
            'Sonderpreis Handling!
            If Not rs2.EOF Then
                ' The range ends one below the next tier's AbMenge, divided by UmrechnungsfaktorGP
                ' first when PreisgruppeBerechnen is -1: next tier 50 gives 49, or 11 with factor
                ' 4 (50 / 4 rounds to 12).
                iBis = CInt(rs2.Item("AbMenge"))
                If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.PreisgruppeBerechnen) = -1 Then
                    If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) <> 0 Then
                        iBis = CInt(iBis / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")))
                    End If
                End If
                iBis = iBis - 1
            End If
            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.PreisgruppeBerechnen) = -1 Then
                ' With a factor above 1, prices are scaled by UmrechnungsfaktorGP /
                ' GrundpreisBasis: 2.00 with factor 4 and basis 1 becomes 8.00.
                If ConversionHelper.ToInt16(rs("UmrechnungsfaktorGP")) > 1 Then
                    einzelpreis = einzelpreis * ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) / ConversionHelper.ToDecimal(rs("GrundpreisBasis"))
                    sonderpreis = sonderpreis * ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) / ConversionHelper.ToDecimal(rs("GrundpreisBasis"))
                End If
            End If
            ' With a comparison list only the group's first tier is written, with no discount
            ' rate, and the group is then recorded in PreisGruppen.
            If VergleichslisteID <> 0 Then
                If PreisGruppen.Contains(Group) = False Then
                    If rs2.EOF Then
                        str = sb.Append(add_price(Group, von, einzelpreis, sonderpreis, 0, "beliebig", VergleichslisteID, CInt(rs("AuspraegungID")), ArticleValues.Steuersatz(rs), BruttoNetto, bBrutto, CStr(rs("Artikelnummer")), BruttoNetto2, 0, pseudoPreis)).ToString()
                    Else
                        str = sb.Append(add_price(Group, von, einzelpreis, sonderpreis, 0, CStr(iBis), VergleichslisteID, CInt(rs("AuspraegungID")), ArticleValues.Steuersatz(rs), BruttoNetto, bBrutto, CStr(rs("Artikelnummer")), BruttoNetto2, 0, pseudoPreis)).ToString()
                    End If
                    PreisGruppen = PreisGruppen & Group & ";"
                End If
            Else
                ' The last tier is open-ended and gets the text "beliebig" as its end.
                If rs2.EOF Then
                    str = sb.Append(add_price(Group, von, einzelpreis, sonderpreis, 0, "beliebig", VergleichslisteID, CInt(rs("AuspraegungID")), ArticleValues.Steuersatz(rs), BruttoNetto, bBrutto, CStr(rs("Artikelnummer")), BruttoNetto2, rabatt, pseudoPreis)).ToString()
                Else
                    str = sb.Append(add_price(Group, von, einzelpreis, sonderpreis, 0, CStr(iBis), VergleichslisteID, CInt(rs("AuspraegungID")), ArticleValues.Steuersatz(rs), BruttoNetto, bBrutto, CStr(rs("Artikelnummer")), BruttoNetto2, rabatt, pseudoPreis)).ToString()
                End If
            End If
        Loop
        rs2.Close()
        Return str
    End Function
    ''' <summary>
    ''' preisaufbau pro preisgruppe.
    ''' </summary>
    ''' <param name="customerGroupKey">KundengruppenNr</param>
    ''' <param name="from">staffelpreis</param>
    ''' <param name="price">aktueller einzelpreis</param>
    ''' <param name="pseudoPrice">sonderpreis</param>
    ''' <param name="basePrice">preis falls staffelpreis verwendet wird (im einzelpreis wird der staffelpreis einzelpreis übertragen)</param>
    ''' <param name="bis">staffelpreis endmenge (von-bis)</param>
    ''' <returns>json string für die unterschiedlichen preispunkte (kundengruppen)</returns>
    ''' <remarks></remarks>
    Public Function add_price(ByVal customerGroupKey As String, ByVal from As Integer, ByVal price As Decimal, Optional ByVal pseudoPrice As Decimal = 0, Optional ByVal basePrice As Decimal = 0, Optional ByVal bis As String = "beliebig", Optional ByVal VergleichspreislisteID As Integer = 0, Optional ByVal AuspraegungID As Integer = 0, Optional ByVal Steuersatz As Decimal = 0, Optional ByVal BruttoNetto As String = "", Optional ByVal Brutto As Boolean = False, Optional ByVal Artikel As String = "", Optional ByVal BruttoNetto2 As String = "", Optional ByVal Rabattsatz As Decimal = 0, Optional ByVal RealPseudopreis As Decimal = 0) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String
        Dim sb As New System.Text.StringBuilder
        Dim steuer As Decimal

        Dim connection As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim lookup As GenericDataLookup = New GenericDataLookup(connection)
        ' The object is built in the StringBuilder, starting with "{"; the last entry must be one
        ' of the codes without a comma.
        JSON = sb.Append("{").ToString()

        dict.Add("customerGroupKey:1", customerGroupKey)
        ' A special price becomes the price, and the regular price becomes pseudoPrice. Regular
        ' 50.00 and special 40.00 give "price":"40","pseudoPrice":"50".
        If pseudoPrice <> 0 Then
            dict.Add("from:2", from)
            dict.Add("to:1", bis)
            dict.Add("price:1", pseudoPrice)
            If RealPseudopreis <> 0 Then
                ' A separate pseudo price, when given, replaces the regular price as pseudoPrice,
                ' but only for the tier that starts at 1.
                If from = 1 Then 'Bei erstem Preis kommt es vor, dass eine Staffel vorher nicht Pseudopreis war, jetzt aber Pseudo ist. Dieser PseudoPreis geht vor
                    dict.Add("pseudoPrice:3", RealPseudopreis)
                End If
            Else
                dict.Add("pseudoPrice:3", price)
            End If
        Else
            ' Without a special price, a comparison list supplies the price: its AbMenge 0 unit
            ' price is read and converted by BruttoNetto2 and that list's own gross flag.
            If VergleichspreislisteID <> 0 Then
                pseudoPrice = lookup.GetDecimal("Einzelpreis", "KHKPreislistenArtikel", "Artikelnummer='" & SqlText(Artikel) & "' AND Mandant=" & ShopwareConnector._mandant.Id & " AND ListeID=" & VergleichspreislisteID & " AND AbMenge=0 AND AuspraegungID= " & AuspraegungID & "")
                If pseudoPrice <> 0 Then
                    Brutto = ConversionHelper.ToDBBoolean(lookup.GetBoolean("IstBruttopreis", "KHKPreislisten", "Mandant =" & ShopwareConnector._mandant.Id & " AND ID =" & VergleichspreislisteID & ""))
                    If BruttoNetto2 = "Netto" Then
                        If Brutto = True Then
                            pseudoPrice = pseudoPrice / ((100 + Steuersatz) / 100)
                            RealPseudopreis = RealPseudopreis / ((100 + Steuersatz) / 100)
                        Else
                            pseudoPrice = ConversionHelper.ToDecimal(pseudoPrice)
                            RealPseudopreis = ConversionHelper.ToDecimal(RealPseudopreis)
                        End If
                    Else
                        If Brutto = True Then
                            pseudoPrice = ConversionHelper.ToDecimal(pseudoPrice)
                            RealPseudopreis = ConversionHelper.ToDecimal(RealPseudopreis)
                        Else
                            ' steuer holds the tax amount in this step: 100.00 at 19 % adds
                            ' 19.00.
                            steuer = pseudoPrice * Steuersatz / 100
                            pseudoPrice = pseudoPrice + steuer
                            steuer = RealPseudopreis * Steuersatz / 100
                            RealPseudopreis = RealPseudopreis + steuer
                        End If
                    End If
                    ' When the converted comparison price equals the regular price, nothing is
                    ' done here and the normal entry below is written.
                    If pseudoPrice = price Then 'Preis gleich dann weiterspringen....
                    Else
                        ' Otherwise the comparison price is the price and the regular price (or
                        ' the pseudo price) is pseudoPrice. The jump skips from and to, so this
                        ' entry has no range.
                        dict.Add("price:1", pseudoPrice)
                        If RealPseudopreis <> 0 Then
                            dict.Add("pseudoPrice:3", RealPseudopreis)
                        Else
                            dict.Add("pseudoPrice:3", price)
                        End If
                        GoTo schreiben
                    End If
                End If
            End If
            ' The normal entry has from, to and price, with price last, so no comma follows it.
            dict.Add("from:2", from)
            dict.Add("to:1", bis)


            ' A separate pseudo price on the tier starting at 1 is written after the price.
            If RealPseudopreis <> 0 Then
                If from = 1 Then 'Bei erstem Preis kommt es vor, dass eine Staffel vorher nicht Pseudopreis war, jetzt aber Pseudo ist. Dieser PseudoPreis geht vor
                    dict.Add("price:1", price)
                    dict.Add("pseudoPrice:3", RealPseudopreis)
                Else
                    dict.Add("price:3", price)
                End If
            Else
                dict.Add("price:3", price)
            End If
        End If
schreiben:
        ' basePrice is added only when nonzero; add_priceGroups always passes 0.
        If basePrice <> 0 Then
            dict.Add("basePrice:3", basePrice)
        End If
        ' The same code rules as in add_Article; the values are Decimal text in the current
        ' culture's format.
        For Each key In dict.Keys
            values = Split(key, ":")
            Select Case CInt(values(1))
                Case 1
                    JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """" & ",").ToString()
                Case 2
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString & ",").ToString()
                Case 3
                    JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """").ToString()
                Case 4
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
            End Select
        Next
        JSON = sb.Append("}").ToString()
        Return JSON
    End Function
    Public Function add_Varprice(ByVal customerGroupKey As String, ByVal price As Decimal) As String
        Dim dict As New Dictionary(Of String, String)
        Dim values As String()
        Dim JSON As String
        Dim sb As New System.Text.StringBuilder
        ' Result example: [{"customerGroupKey":"EK","price":"9.99"}], with the decimal written in
        ' the current culture's format.
        JSON = sb.Append("[{").ToString()
        'en sondervariante für die varianten preise, da diese nicht über staffelpreise funktionieren.
        dict.Add("customerGroupKey:1", customerGroupKey)
        dict.Add("price:3", price)
        For Each key In dict.Keys
            values = Split(key, ":")
            Select Case CInt(values(1))
                Case 1
                    JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """" & ",").ToString()
                Case 2
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString & ",").ToString()
                Case 3
                    JSON = sb.Append("""" & values(0) & """:" & """" & dict(key).ToString & """").ToString()
                Case 4
                    JSON = sb.Append("""" & values(0) & """:" & dict(key).ToString).ToString()
            End Select
        Next
        JSON = sb.Append("}]").ToString()
        Return JSON
    End Function
    ''' <summary>
    ''' erstellt die Bilder die zum Artikel hinzugefügt werden sollen sofern die einstellung gewählt wurden
    ''' </summary>
    ''' <param name="rs">private Datenmenge</param>
    ''' <returns>string mit den bildinformationen</returns>
    ''' <remarks>pfad ist der einzige pflichtparameter. es besteht keine möglichkeit dem image einen namen anzuhängen.</remarks>
    Public Function add_images(ByVal rs As IGenericRecordset) As String
        Dim dict As New Dictionary(Of String, String)
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim SQL As String
        Dim rs2 As IGenericRecordset
        Dim BildPath As String
        Dim sRelations As String
        Dim iRet As Integer
        Dim iCounter As Integer = 0

        Dim connection As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim lookup As GenericDataLookup = New GenericDataLookup(connection)

        ' Only images of the base article are read: AuspraegungID 0 and no variant article number.
        SQL = "SELECT * FROM jaldetoWebshopImages WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID =" & rs("WebshopID") & " AND AuspraegungID = 0 AND (VariantenArtikelnummer = '' OR VariantenArtikelnummer IS NULL)"
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(SQL)
        Do Until rs2.EOF = True
            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen) < -1 Then
                'Hier kommt der Code zum dynamischen Bilderladen
                iRet = CreateImage(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.DefaultImagePath).ToString & Replace(GetFileFromPath(ConversionHelper.ToString(rs2("Bild"))), " ", ""), ConversionHelper.ToString(rs2.Item("Titel")), rs("Artikelnummer"), CInt(rs("WebshopID")), CInt(rs2("BildID")))
                If Not iRet <> 0 Then
                    rs2.MoveNext()
                    Continue Do
                End If

            End If
            iCounter += 1
            JSON = sb.Append("{").ToString()
            dict = New Dictionary(Of String, String)
            dict.Add("description", ReplaceZeichen(ConversionHelper.ToString(rs2("Titel")), False, False))
            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen) < -1 Then
                ' Uploaded images are sent with the media ID; otherwise a link is built from the
                ' default path, with spaces removed from the whole path.
                dict.Add("mediaId", iRet)
            Else
                BildPath = ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.DefaultImagePath).ToString & GetFileFromPath(ConversionHelper.ToString(rs2("Bild")))
                BildPath = Replace(BildPath, " ", "")
                dict.Add("link", BildPath)
            End If
            ' Position 1 marks the main image with main 1; every other position gets 2.
            If ConversionHelper.ToInt32(rs2("Position")) = 1 Then
                dict.Add("main", 1)
            Else
                dict.Add("main", 2)
            End If
            dict.Add("position", ConversionHelper.ToInt32(rs2("Position")))
            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen) < -1 Then
                ' Option relations are added only when ArticleValues.Relations returns something
                ' other than "[[]]" or "[]".
                sRelations = ArticleValues.Relations(rs2, rs("Artikelnummer"), CInt(rs("WebshopID")))
                If sRelations <> "[[]]" And sRelations <> "[]" Then
                    dict.Add("options", sRelations)
                End If
            Else
                dict.Add("relations", "")
            End If

            ' The last key is written without a comma: options unquoted when present, else
            ' position unquoted; with links, relations quoted. Example with a link:
            ' {"description":"Front","link":"...","main":"1","position":"1","relations":""}.
            For Each key In dict.Keys
                If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen) < -1 Then
                    If dict.ContainsKey("options") Then
                        If key = "options" Then
                            If dict(key) Is Nothing Then
                                JSON = sb.Append("""" & key & """:" & "").ToString()
                            Else
                                JSON = sb.Append("""" & key & """:" & dict(key).ToString).ToString()
                            End If
                        Else
                            If dict(key) Is Nothing Then
                                JSON = sb.Append("""" & key & """:" & """" & """" & ",").ToString()
                            Else
                                JSON = sb.Append("""" & key & """:" & """" & dict(key).ToString & """" & ",").ToString()
                            End If
                        End If
                    Else
                        If key = "position" Then
                            If dict(key) Is Nothing Then
                                JSON = sb.Append("""" & key & """:" & "").ToString()
                            Else
                                JSON = sb.Append("""" & key & """:" & dict(key).ToString).ToString()
                            End If
                        Else
                            If dict(key) Is Nothing Then
                                JSON = sb.Append("""" & key & """:" & """" & """" & ",").ToString()
                            Else
                                JSON = sb.Append("""" & key & """:" & """" & dict(key).ToString & """" & ",").ToString()
                            End If
                        End If
                    End If
                Else
                    If key = "relations" Then
                        If dict(key) Is Nothing Then
                            JSON = sb.Append("""" & key & """:" & """" & """").ToString()
                        Else
                            JSON = sb.Append("""" & key & """:" & """" & dict(key).ToString & """").ToString()
                        End If
                    Else
                        If dict(key) Is Nothing Then
                            JSON = sb.Append("""" & key & """:" & """" & """" & ",").ToString()
                        Else
                            JSON = sb.Append("""" & key & """:" & """" & dict(key).ToString & """" & ",").ToString()
                        End If
                    End If
                End If
            Next
            ' Objects are separated by "," until the counter reaches RecordCount; images skipped
            ' after a failed upload do not raise the counter.
            If iCounter = rs2.RecordCount Then
                JSON = sb.Append("}").ToString()
            Else
                JSON = sb.Append("},").ToString()
            End If
            rs2.MoveNext()
        Loop
        rs2.Close()
        Return "[" & JSON & "]"
    End Function
    ''' <summary>
    ''' erstellt die Downloads die zum Artikel hinzugefügt werden sollen sofern die einstellung gewählt wurden
    ''' </summary>
    ''' <param name="rs">private Datenmenge</param>
    ''' <returns>string mit den bildinformationen</returns>
    ''' <remarks>pfad ist der einzige pflichtparameter. es besteht keine möglichkeit dem image einen namen anzuhängen.</remarks>
    Public Function add_downloads(ByVal rs As IGenericRecordset) As String
        Dim dict As New Dictionary(Of String, String)
        Dim JSON As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim SQL As String
        Dim rs2 As IGenericRecordset
        Dim iCounter As Integer = 0
        Dim iRet As Integer
        Dim MediaInfo(1) As String
        ' Only downloads of the base article are read, with AuspraegungID 0.
        SQL = "SELECT * FROM jaldetoWebshopDownloads WHERE Mandant =" & ShopwareConnector._mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID =" & rs("WebshopID") & " AND AuspraegungID = 0"
        rs2 = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs2.Open(SQL)
        Do Until rs2.EOF = True
            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen) < -1 Then
                'Hier kommt der Code zum dynamischen Bilderladen
                iRet = CreateDownload(ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.DefaultDownloadPath).ToString & Replace(GetFileFromPath(ConversionHelper.ToString(rs2("PDF"))), " ", ""), ConversionHelper.ToString(rs2.Item("Titel")), rs("Artikelnummer"), CInt(rs("WebshopID")), CInt(rs2("PDFID")))
                If Not iRet <> 0 Then
                    rs2.MoveNext()
                    Continue Do
                End If

            End If
            iCounter += 1
            JSON = sb.Append("{").ToString()
            dict = New Dictionary(Of String, String)
            ' An empty title becomes "PDF".
            If ConversionHelper.ToString(rs2("Titel")) = "" Then
                dict.Add("name", "PDF")
            Else
                dict.Add("name", ReplaceZeichen(ConversionHelper.ToString(rs2("Titel")), False, False))
            End If
            If ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.BilderUebertragen) < -1 Then
                dict.Add("mediaId", iRet)
                ' The file path is built from the media's name and extension: zip and rar go under
                ' media/archive, every other extension under media/pdf, for example
                ' media/pdf/manual.pdf.
                MediaInfo = GetMediaInfo(iRet)
                If MediaInfo(1) = "zip" Or MediaInfo(1) = "rar" Then
                    dict.Add("file", "media/archive/" & MediaInfo(0) & "." & MediaInfo(1))
                Else
                    dict.Add("file", "media/pdf/" & MediaInfo(0) & "." & MediaInfo(1))
                End If
                ' size is sent as a constant 0.
                dict.Add("size", 0)
            Else
                dict.Add("link", ShopwareConnector._mandant.PropertyManager.GetValue(MandantProperties.DefaultDownloadPath).ToString & Replace(GetFileFromPath(ConversionHelper.ToString(rs2("PDF"))), " ", ""))
            End If
            dict.Add("position", ConversionHelper.ToInt32(rs2("Position")))

            For Each key In dict.Keys
                ' position is the last key and is written quoted without a comma; every other key
                ' is quoted with a comma.
                If key = "position" Then
                    JSON = sb.Append("""" & key & """:" & """" & dict(key).ToString & """").ToString()
                Else
                    JSON = sb.Append("""" & key & """:" & """" & dict(key).ToString & """" & ",").ToString()
                End If
            Next

            If iCounter = rs2.RecordCount Then
                JSON = sb.Append("}").ToString()
            Else
                JSON = sb.Append("},").ToString()
            End If
            rs2.MoveNext()
        Loop
        rs2.Close()
        Return "[" & JSON & "]"
    End Function

    Public Sub SetArticleID(ByVal WebshopID As Integer, ByVal Artikelnummer As String, ByVal ArticleID As Integer)
        Dim SQL As String
        ' The ID is written for one article in one shop and mandant; IAddArticle calls this after
        ' a successful create.
        SQL = "UPDATE jaldetoWebshopArtikel SET ShopwareID = " & ArticleID & " WHERE WebshopID =" & WebshopID & " AND Artikelnummer ='" & SqlText(Artikelnummer) & "' AND Mandant =" & ShopwareConnector._mandant.Id

        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
    End Sub
    Public Sub SetMediaID(ByVal WebshopID As Integer, ByVal Artikelnummer As String, ByVal MediaID As Integer, ByVal BildID As Integer)
        Dim SQL As String
        ' Links the uploaded media to the image row given by BildID; CreateImage calls this after
        ' a successful upload.
        SQL = "UPDATE jaldetoWebshopImages SET MediaID = " & MediaID & " WHERE WebshopID=" & WebshopID & " AND Artikelnummer ='" & SqlText(Artikelnummer) & "' AND BildID = " & BildID & " AND Mandant =" & ShopwareConnector._mandant.Id

        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
    End Sub
    Public Sub SetMediaIDDownloads(ByVal WebshopID As Integer, ByVal Artikelnummer As String, ByVal MediaID As Integer, ByVal PDFId As Integer)
        Dim SQL As String
        ' Links the uploaded media to the download row given by PDFId; CreateDownload calls this
        ' after a successful upload.
        SQL = "UPDATE jaldetoWebshopDownloads SET MediaID = " & MediaID & " WHERE WebshopID=" & WebshopID & " AND Artikelnummer ='" & SqlText(Artikelnummer) & "' AND PDFID = " & PDFId & "AND Mandant =" & ShopwareConnector._mandant.Id

        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(SQL)
    End Sub

    Public Function CreateImage(ByVal ImagePath As String, ByVal title As String, ByVal Artikelnummer As String, ByVal WebshopID As Integer, ByVal BildID As Integer) As Integer
        Dim client As Net.WebClient = New Net.WebClient()
        Dim resString As String = ""
        Dim strNetRequest As String
        Dim MediaID As Integer
        Dim Authorizeinsert As String = GetCredentials()

        ' Without credentials 0 is returned, which add_images reads as a failed upload.
        If Authorizeinsert = "" Then
            Return 0
        End If
        ' The title falls back to the article number; both values go into the GET URL with mode
        ' 91.
        If title = "" Then
            strNetRequest = Authorizeinsert & "&mode=91&title=" & Artikelnummer & "&path=" & ImagePath & ""
        Else
            strNetRequest = Authorizeinsert & "&mode=91&title=" & title & "&path=" & ImagePath & ""
        End If

        Try
            resString = client.DownloadString(strNetRequest)
            Dim jss As New JavaScriptSerializer
            Dim dict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(resString)
            ' The reply must hold data.id; the ID is stored on the image row before it is
            ' returned.
            MediaID = dict("data")("id")
            SetMediaID(WebshopID, Artikelnummer, MediaID, BildID)
        Catch ex As Exception
            ' On failure the message and reply go to "Images_<Artikelnummer>.txt", and MediaID
            ' keeps its default 0.
            TextinTextFile(ex.Message & vbCrLf & ConversionHelper.ToString(resString), "Images_" & Artikelnummer & ".txt")
        End Try
        Return MediaID
    End Function
    Public Function CreateDownload(ByVal DownloadPath As String, ByVal title As String, ByVal Artikelnummer As String, ByVal WebshopID As Integer, ByVal PDFID As Integer) As Integer
        Dim client As Net.WebClient = New Net.WebClient()
        Dim resString As String
        Dim strNetRequest As String
        Dim MediaID As Integer
        Dim Authorizeinsert As String = GetCredentials()

        If Authorizeinsert = "" Then
            Return 0
        End If
        ' Same flow as CreateImage with mode 92; failures go to "Downloads_<Artikelnummer>.txt"
        ' and return 0.
        If title = "" Then
            strNetRequest = Authorizeinsert & "&mode=92&title=" & Artikelnummer & "&path=" & DownloadPath & ""
        Else
            strNetRequest = Authorizeinsert & "&mode=92&title=" & title & "&path=" & DownloadPath & ""
        End If

        Try
            resString = client.DownloadString(strNetRequest)
            Dim jss As New JavaScriptSerializer
            Dim dict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(resString)
            MediaID = dict("data")("id")
            SetMediaIDDownloads(WebshopID, Artikelnummer, MediaID, PDFID)
        Catch ex As Exception
            TextinTextFile(ex.Message & vbCrLf & ConversionHelper.ToString(resString), "Downloads_" & Artikelnummer & ".txt")
        End Try
        Return MediaID
    End Function

    Public Function GetMediaInfo(mediaID As Integer) As String()
        Dim Name As String = ""
        Dim FileExt As String = ""
        Dim MediaInfo(1) As String
        Dim client As Net.WebClient = New Net.WebClient()
        Dim resString As String
        Dim strNetRequest As String
        Dim Authorizeinsert As String = GetCredentials()
        ' Without credentials both slots hold the text "0"; when the request fails both stay
        ' empty.
        If Authorizeinsert = "" Then
            MediaInfo(0) = 0
            MediaInfo(1) = 0
            Return MediaInfo
        End If

        strNetRequest = Authorizeinsert & "&mode=94&mediaID=" & mediaID & ""

        Try
            resString = client.DownloadString(strNetRequest)
            Dim jss As New JavaScriptSerializer
            Dim dict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(resString)
            ' Reads data.name and data.extension from the reply for the media ID.
            Name = dict("data")("name")
            FileExt = dict("data")("extension")
        Catch ex As Exception
        End Try
        MediaInfo(0) = Name
        MediaInfo(1) = FileExt
        Return MediaInfo
    End Function

    Public Sub GenerateArtikelImages(articleID As Integer)
        Dim client As Net.WebClient = New Net.WebClient()
        Dim resString As String
        Dim strNetRequest As String
        Dim Authorizeinsert As String = GetCredentials()
        If Authorizeinsert = "" Then
            Return
        End If
        ' Sends a mode 93 GET for the article ID; the reply is not read, and errors are swallowed.
        strNetRequest = Authorizeinsert & "&mode=93&id=" & articleID
        Try
            resString = client.DownloadString(strNetRequest)
        Catch ex As Exception
        End Try
    End Sub

    Private Function SqlText(ByVal value As Object) As String
        ' Doubles single quotes so the value can be placed inside a quoted SQL literal: O'Neil
        ' becomes O''Neil.
        Return Replace(ConversionHelper.ToString(value), "'", "''")
    End Function

End Module
