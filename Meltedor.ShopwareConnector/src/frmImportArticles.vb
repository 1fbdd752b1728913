' Imports Shopware articles into the Office Line tables of one webshop. A timer started on load
' runs IImportArticles once. It downloads the article list, converts it from JSON to XML, saves it
' as Articles.xml and lets ReadArticles pull the IDs back out of that file. For each ID not yet in
' jaldetoWebshopArtikel it downloads the single article and hands the parsed dictionary to
' ImportArticle, which writes the main row, links, category nodes and optional variants and
' deletes its own rows when a stage fails. The class-level counters and newline-separated number
' lists filled along the way are written to Artikel.txt and summed up in a final message box
' before the form closes.
Imports System.Web
Imports System.Net
Imports Newtonsoft.Json
Imports System.Xml

Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.OfficeLine.Data.Entities.Main.TaxGroup.Provider
Imports Sagede.OfficeLine.Data.Devices.Main
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Data.Enumerations.Main
Imports System.Text
Imports System.Drawing.Imaging
Imports Sagede.Core.Tools

Public Class frmImportArticles
    ''' <summary>
    ''' Checked by Timer_Tick before the import starts, and also used as the counter of the category
    ''' loops in ImportArticle, which changes its value.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' Filled by ReadArticles through ByRef during IImportArticles; the elements are Shopware IDs
    ''' as text, and a run that finds no IDs leaves a single element.
    ''' </summary>
    Public ArticleIDs() As String
    ''' <summary>
    ''' Webshop the import is for; every category check compares against it, and every inserted or
    ''' deleted row is keyed by it together with the mandant.
    ''' </summary>
    Dim WebshopID As Integer
    ''' <summary>
    ''' The counters and lists below collect outcomes over all articles of a run, and each list
    ''' holds article numbers joined by line breaks; IImportArticles resets only iImportiert,
    ''' iAnlegen and iFehler at its start.
    ''' </summary>
    Dim iImportiert As Integer = 0
    Dim iAnlegen As Integer = 0
    Dim iFehler As Integer = 0
    Dim iVorhanden As Integer = 0
    ''' <summary>
    ''' Numbers that exist in the shop but have no KHKArtikel row, so they have to be created in
    ''' Office Line first.
    ''' </summary>
    Dim sArtikelAnlegen As String = ""
    Dim sArtikelFehler As String = ""
    Dim sArtikelVorhanden As String = ""
    Dim sArtikelImportiert As String = ""

    Sub New(ByVal PWebshopID As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        WebshopID = PWebshopID

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
#Region "Main"

    Private Sub frmImportArticles_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Starting a timer instead of importing here lets the form appear before the blocking
        ' import runs on the UI thread.
        Timer.Start()
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If i = 0 Then
            ' Stopping first matters because the MsgBox calls inside the import pump messages, and
            ' without the stop a further tick could start a second run.
            Timer.Stop()
            IImportArticles()
        End If
    End Sub

    Private Sub IImportArticles()
        ' One client serves both the list request and every single-article request.
        Dim client As System.Net.WebClient = New System.Net.WebClient()
        Dim url, responsebody As String
        iImportiert = 0
        iAnlegen = 0
        iFehler = 0
        ' Lookups against the mandant's main database, used to skip Shopware IDs already present
        ' in jaldetoWebshopArtikel and to read their article numbers.
        Dim connection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)
        'Einstellungen abrufen
        Dim authinfo As String = GetCredentials()
        ' An empty result from GetCredentials ends the import before any request; authinfo must
        ' already carry a query string, since the mode is appended with an ampersand.
        If authinfo = "" Then Me.Close() : Exit Sub
        url = authinfo & "&mode=50"

        'XML Daten downloaden
        Try
            ' List request (mode 50); a download error closes the form without writing a log.
            responsebody = client.DownloadString(url)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler")
            Close()
            Exit Sub
        End Try
        Dim iMsgBox As Integer
        Dim Attributes As Boolean
        Dim ArtB As Boolean
        ' Both questions are asked once, and their answers apply to every article of the run.
        iMsgBox = MsgBox("Möchten Sie die Attribute (Freitextfelder) importieren?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Attribute")
        Select Case iMsgBox
            Case vbYes
                Attributes = True
            Case vbNo
                Attributes = False
        End Select
        iMsgBox = MsgBox("Möchten Sie die Artikelbeschreibung formatiert importieren?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Artikelbeschreibung")
        Select Case iMsgBox
            Case vbYes
                ArtB = True
            Case vbNo
                ArtB = False
        End Select

        'XML speichern
        Dim doc As XmlDocument = New XmlDocument()
        Dim root As XmlElement = doc.CreateElement("RootNode")
        Try
            ' DeserializeXmlNode wraps the JSON under a RootNode element, so each item of a
            ' top-level JSON array becomes a repeated child element; the file goes into the folder
            ' from property 71067, whose value is joined without a separator and must end with
            ' one.
            doc = JsonConvert.DeserializeXmlNode(responsebody, "RootNode")
            doc.Save(System.Convert.ToString(_mandant.PropertyManager.GetValue(71067)) & "Articles.xml")


            ' The IDs are read back from the saved file, not from doc, so the save must succeed
            ' first; a failed save jumps to the outer Catch and no article is processed.
            ReadArticles(ArticleIDs)
            ' Both branches set Maximum to the number of IDs, and because an empty list still
            ' leaves a one-element array, Maximum is at least 1.
            If ArticleIDs.Length = 1 Then
                ProgressBar.Maximum = 1
            Else
                ProgressBar.Maximum = ArticleIDs.Length
            End If
            ProgressBar.Step = 1
            Dim iIndex As Integer = 0


            ' Runs exactly ArticleIDs.Length times, since iIndex grows by one at the end of each
            ' pass.
            Do While iIndex <> ArticleIDs.Length
                'Anzahl Artikel anzeigen
                If ArticleIDs(iIndex) = Nothing Then
                    ' The one-element array left by an empty list has Nothing at index 0 and shows
                    ' [0 / 0]; otherwise, for example, the third of 12 IDs shows [3 / 12].
                    lblAnzahl.Text = "[" & iIndex & " / " & iIndex & "]"
                Else
                    lblAnzahl.Text = "[" & iIndex + 1 & " / " & ArticleIDs.Length & "]"
                End If
                lblAnzahl.Visible = True

                ' A result of 0 means no jaldetoWebshopArtikel row of this mandant has the
                ' ShopwareID yet, so the article is downloaded (mode 51) and imported; otherwise
                ' it counts as already present.
                If lookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND ShopwareID=" & ConversionHelper.ToInt32(ArticleIDs(iIndex)) & "") = 0 Then         'URL für einzelen Artikel
                    url = authinfo & "&mode=51&id=" & ArticleIDs(iIndex)
                    Try
                        'Download des einzelnen Artikels
                        responsebody = client.DownloadString(url)
                        'Pasen der einzelnen Artikels in ein Dictionary
                        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer
                        ' JavaScriptSerializer yields nested dictionaries, which ImportArticle
                        ' reads by late-bound indexing such as dictArticle("data")("mainDetail").
                        Dim dictArticle As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(responsebody)
                        'Import Artikel Daten
                        ImportArticle(dictArticle, Attributes, ArtB)

                    Catch ex As Exception
                        ' Exceptions that leave ImportArticle only produce this message; they are
                        ' added neither to iFehler nor to the error list, and the loop goes on
                        ' with the next ID.
                        MsgBox(ex.Message & vbCrLf & "ArticleID: " & ArticleIDs(iIndex), MsgBoxStyle.Exclamation, "Fehler Import")
                    End Try
                Else
                    iVorhanden = iVorhanden + 1
                    If sArtikelVorhanden = "" Then
                        ' The stored article number is looked up again with the same condition, so
                        ' this list shows Office Line numbers rather than Shopware IDs.
                        sArtikelVorhanden = ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND ShopwareID=" & ConversionHelper.ToInt32(ArticleIDs(iIndex)) & ""))
                    Else
                        sArtikelVorhanden = sArtikelVorhanden & vbCrLf & ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND ShopwareID=" & ConversionHelper.ToInt32(ArticleIDs(iIndex)) & ""))
                    End If
                End If
                ' The bar advances for every ID whatever the outcome, and the refreshes repaint
                ' the form because the loop runs on the UI thread.
                ProgressBar.PerformStep()
                ProgressBar.Refresh()
                Me.Refresh()
                iIndex += 1
            Loop
        Catch ex As Exception
            ' Reached when saving or reading the XML fails, or on any error outside the
            ' per-article Try; the log and summary below still run with whatever was counted so
            ' far.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler")
        End Try
        'Loggen
        AnfangTextFile("Artikel.txt")
        TextinTextFile("nicht in Office Line angelegte Artikel:" & vbCrLf & sArtikelAnlegen, "Artikel.txt")
        TextinTextFile("fehlerhafte Artikel:" & vbCrLf & sArtikelFehler, "Artikel.txt")
        TextinTextFile("bereits vorhandene Artikel:" & vbCrLf & sArtikelVorhanden, "Artikel.txt")
        TextinTextFile("importierte Artikel:" & vbCrLf & sArtikelImportiert, "Artikel.txt")
        EndeFehlerTextFile("Artikel.txt")
        'Import Artikel beendet
        MsgBox(iImportiert & " Artikel wurde(n) importiert!" & vbCrLf & vbCrLf & iAnlegen & " Artikel muss/müssen in der Office Line angelegt werden!" & vbCrLf & iFehler + iVorhanden & " Artikel wurde(n) nicht importiert!" & vbCrLf & vbCrLf & "Weitere Informationen stehen in der Datei unter:" & vbCrLf & _mandant.PropertyManager.GetValue(71067) & "Artikel.txt", MsgBoxStyle.Information, "Abgleich - Artikel")

        Close()

    End Sub

    ''' <summary>
    ''' Collects the inner text of the first child of each root child whose first child is named id,
    ''' growing IDs by one per match with ReDim Preserve, so IDs ends with exactly that many
    ''' entries, or one if none matched.
    ''' </summary>
    Private Sub ReadArticles(ByRef IDs As String())
        Dim xmlPath As String = System.Convert.ToString(_mandant.PropertyManager.GetValue(71067)) & "Articles.xml"
        Dim xmlDoc As New XmlDocument
        ' Load sits outside the Try, so a missing or unreadable file raises to the outer Catch in
        ' IImportArticles.
        xmlDoc.Load(xmlPath)
        Dim j As Integer = 0
        Try
            Dim xmlRoot1 As XmlNode = Nothing
            ' A missing RootNode, or a child with no children of its own, throws inside the Try;
            ' the message is shown and IDs keeps the entries gathered before the failure.
            xmlRoot1 = xmlDoc.SelectSingleNode("RootNode")
            'Erzeugen sämtliches Kind Knoten vom Kopfknoten
            Dim xmlChildren1 As XmlNodeList = xmlRoot1.ChildNodes
            ' Liest Daten ein
            For Each xmlNode1 As XmlNode In xmlChildren1
                ' For a response such as {"data":[{"id":5},{"id":7}],"total":2}, the two data
                ' elements start with id and give "5" and "7", while total starts with a text node
                ' and is skipped.
                If xmlNode1.FirstChild.Name = "id" Then
                    ReDim Preserve IDs(j)
                    IDs(j) = xmlNode1.FirstChild.InnerText
                    j += 1
                End If
            Next xmlNode1
            ' With no match, IDs still gets one element, so callers can read IDs(0) without
            ' checking the length.
            If j = 0 Then ReDim Preserve IDs(j)
        Catch ex As Exception
            MsgBox("Knoten in der XML-Datei nicht gefunden", MsgBoxStyle.Critical, "Articles.xml")
        End Try

    End Sub

    ''' <summary>
    ''' Imports one downloaded article. It checks the number against KHKArtikel and requires the
    ''' first category to belong to WebshopID, then writes the main row, the USER_WebshopName
    ''' update, links, category and node rows and, when enabled, variant rows. Success, missing
    ''' numbers and each handled failure add to one counter and its list, and handled failures
    ''' delete rows keyed by mandant, webshop and number before returning. Exceptions outside the
    ''' Try blocks go up to IImportArticles.
    ''' </summary>
    Private Sub ImportArticle(ByVal dictArticle As Dictionary(Of String, Object), ByVal bAttr As Boolean, ByVal bArtB As Boolean)
        Dim connection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)
        Dim ArtikelNr, sSQL As String
        Dim jaldetoRecset As IGenericRecordset
        Dim j As Integer = 0
        Dim sNode, sFehlertext As String

        'Artikelnummer Kontrolle
        ArtikelNr = dictArticle("data")("mainDetail")("number")
        Dim iIndex As Integer = 0
        ' With property 71150 at -1, everything from the last underscore on is cut off: "AB-100_2"
        ' has its underscore at position 7, so Mid keeps the first 6 characters, "AB-100"; a
        ' number without an underscore stays whole.
        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71150)) = -1 Then
            iIndex = InStrRev(ArtikelNr, "_")
            If iIndex > 0 Then ArtikelNr = Mid(ArtikelNr, 1, iIndex - 1)
        End If
        ' Single quotes are doubled so the number can sit inside the literal SQL strings built
        ' below.
        Dim sArtikelNrSql As String = Replace(ArtikelNr, "'", "''")
        'Import Anfang
        If lookup.GetString("Artikelnummer", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & sArtikelNrSql & "'") <> "" Then            'wenn Artikelnr = Artikelnr aus OL
            'Kategorie checken
            Dim katNode As Dictionary(Of String, Object)
            Dim AnzahlKat As Integer = dictArticle("data")("categories").count
            Dim KatID As Integer
            Dim WID As Integer
            If AnzahlKat > 0 Then 'Kategorie zugewiesen
                ' Property 71088 above -3 means categories is a JSON object keyed by category ID;
                ' otherwise it is an array of objects read through their id field.
                If _mandant.PropertyManager.GetValue(71088) > -3 Then
                    katNode = dictArticle("data")("categories")
                    For Each obj As KeyValuePair(Of String, Object) In katNode
                        'Kontrolle ob Main Category oder First Category
                        If ConversionHelper.ToInt32(obj.Key) <> 0 Then
                            ' j is still 0 here, so the first key that is not 0 sets WID and the
                            ' loop ends.
                            If j = 0 Then
                                ' WID is the webshop that jaldetoWebshopKategorien assigns to that
                                ' category for this mandant, or 0 when no row is found.
                                WID = ConversionHelper.ToInt32(lookup.GetInt32("WebshopID", "jaldetoWebshopKategorien", "Mandant=" & _mandant.Id & " AND KatID=" & ConversionHelper.ToInt32(obj.Key) & ""))
                                Exit For
                            Else
                                j = j + 1
                            End If
                        End If
                    Next
                Else
                    ' In this branch the first array element is taken without checking its id for
                    ' 0.
                    For i = 0 To AnzahlKat - 1
                        KatID = ConversionHelper.ToInt32(CObj(dictArticle("data")("categories")(i))("id"))
                        'Kontrolle ob Main Category oder First Category
                        If j = 0 Then
                            WID = ConversionHelper.ToInt32(lookup.GetInt32("WebshopID", "jaldetoWebshopKategorien", "Mandant=" & _mandant.Id & " AND KatID=" & KatID & ""))
                            Exit For
                        Else
                            j = j + 1
                        End If
                    Next
                End If
            End If
            ' j is reset because it serves again as the first-category marker in the category
            ' import below.
            j = 0
            'Webshop Kontrolle
            If WID <> 0 Then ' Kategorie ist zugewiesen
                If WID <> WebshopID Then            'Kategorie nicht vom WebshopImport
                    iFehler = iFehler + 1
                    If sArtikelFehler = "" Then
                        sArtikelFehler = ArtikelNr & ": " & "VergleichWebshopID"
                    Else
                        sArtikelFehler = sArtikelFehler & vbCrLf & ArtikelNr & ": " & "VergleichWebshopID"
                    End If
                    Exit Sub
                End If
            Else ' Kategorie ist nicht zugewiesen
                iFehler = iFehler + 1
                If sArtikelFehler = "" Then
                    sArtikelFehler = ArtikelNr & ": " & "keiner Kategorie zugeordnet"
                Else
                    sArtikelFehler = sArtikelFehler & vbCrLf & ArtikelNr & ": " & "keiner Kategorie zugeordnet"
                End If
                Exit Sub
            End If

            ' The recordset over the whole table is only used to append one row.
            sSQL = "SELECT * FROM jaldetoWebshopArtikel"
            jaldetoRecset = New GenericRecordset(_mandant.MainDevice)
            jaldetoRecset.Open(sSQL, False)
            Try
                'Import Hauptartikel
                jaldetoRecset.AddNew()
                jaldetoRecset("WebshopID") = WebshopID
                jaldetoRecset("Artikelnummer") = ArtikelNr
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71150)) = -1 Then
                    ' Ordernumber keeps the full shop number with its suffix, while Artikelnummer
                    ' holds the shortened one.
                    jaldetoRecset("Ordernumber") = ConversionHelper.ToString(dictArticle("data")("mainDetail")("number"))
                End If
                jaldetoRecset("Mandant") = _mandant.Id
                jaldetoRecset("Artikelbeschreibung") = dictArticle("data")("descriptionLong")
                jaldetoRecset("IstSichtbar") = dictArticle("data")("active")
                jaldetoRecset("Sonderpreis") = 0
                jaldetoRecset("Releasedate") = dictArticle("data")("added")
                jaldetoRecset("ShopwareID") = dictArticle("data")("id")
                jaldetoRecset("Keywords") = dictArticle("data")("keywords")
                If bArtB Then
                    ' When the formatted import was chosen, the long description is stored a
                    ' second time in the HTML column.
                    jaldetoRecset("ArtikelbeschreibungHTML") = dictArticle("data")("descriptionLong")
                End If
                jaldetoRecset("Hervorheben") = dictArticle("data")("highlight")
                jaldetoRecset("Abverkauf") = dictArticle("data")("lastStock")
                jaldetoRecset("Versandkostenfrei") = dictArticle("data")("mainDetail")("shippingFree")
                jaldetoRecset("Kurzbeschreibung") = dictArticle("data")("description")
                ' -1 is the true value in these flag columns, as it is for Aktiv and Vorauswahl
                ' further down.
                jaldetoRecset("Updated") = -1
                jaldetoRecset("Preisuebertragung") = -1
                ' This parameterized update runs at once, before Update saves the new row, and the
                ' Catch below does not undo it.
                Dim sSQLWebshopName As String = "UPDATE KHKArtikel SET USER_WebshopName = @webshopName WHERE Mandant = @mandant AND Artikelnummer = @artikelnummer"
                Dim cmdWebshopName As IGenericCommand = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sSQLWebshopName)

                cmdWebshopName.AppendInParameter("mandant", _mandant.Id.[GetType](), _mandant.Id)
                cmdWebshopName.AppendInParameter("artikelnummer", ArtikelNr.[GetType](), ArtikelNr)
                ' The parameter type comes from the runtime value, so a null shop name makes
                ' GetType throw; the Catch then counts an error and no jaldetoWebshopArtikel row is
                ' written.
                cmdWebshopName.AppendInParameter("webshopName", dictArticle("data")("name").[GetType](), dictArticle("data")("name"))

                cmdWebshopName.ExecuteNonQuery()

                If bAttr Then
                    'Attribute (Freitextfelder)
                    jaldetoRecset("Freitextfeld1") = dictArticle("data")("mainDetail")("attribute")("attr1")
                    jaldetoRecset("Freitextfeld2") = dictArticle("data")("mainDetail")("attribute")("attr2")
                    jaldetoRecset("Attr3") = dictArticle("data")("mainDetail")("attribute")("attr3")
                    jaldetoRecset("Attr4") = dictArticle("data")("mainDetail")("attribute")("attr4")
                    jaldetoRecset("Attr5") = dictArticle("data")("mainDetail")("attribute")("attr5")
                    jaldetoRecset("Attr6") = dictArticle("data")("mainDetail")("attribute")("attr6")
                    jaldetoRecset("Attr7") = dictArticle("data")("mainDetail")("attribute")("attr7")
                    jaldetoRecset("Attr8") = dictArticle("data")("mainDetail")("attribute")("attr8")
                    jaldetoRecset("Attr9") = dictArticle("data")("mainDetail")("attribute")("attr9")
                    jaldetoRecset("Attr10") = dictArticle("data")("mainDetail")("attribute")("attr10")
                    jaldetoRecset("Attr11") = dictArticle("data")("mainDetail")("attribute")("attr11")
                    jaldetoRecset("Attr12") = dictArticle("data")("mainDetail")("attribute")("attr12")
                    jaldetoRecset("Attr13") = dictArticle("data")("mainDetail")("attribute")("attr13")
                    jaldetoRecset("Attr14") = dictArticle("data")("mainDetail")("attribute")("attr14")
                    jaldetoRecset("Attr15") = dictArticle("data")("mainDetail")("attribute")("attr15")
                    jaldetoRecset("Attr16") = dictArticle("data")("mainDetail")("attribute")("attr16")
                    jaldetoRecset("Attr18") = dictArticle("data")("mainDetail")("attribute")("attr18")
                    jaldetoRecset("Attr19") = dictArticle("data")("mainDetail")("attribute")("attr19")
                    jaldetoRecset("Attr20") = dictArticle("data")("mainDetail")("attribute")("attr20")
                End If
                ' Update writes the main row; any exception before it leaves no
                ' jaldetoWebshopArtikel row, so the Catch only counts the error and returns.
                jaldetoRecset.Update()
                jaldetoRecset = Nothing
            Catch ex As Exception
                iFehler = iFehler + 1
                If sArtikelFehler = "" Then
                    sArtikelFehler = ArtikelNr & ": " & ex.Message
                Else
                    sArtikelFehler = sArtikelFehler & vbCrLf & ArtikelNr & ": " & ex.Message
                End If
                jaldetoRecset = Nothing
                Exit Sub
            End Try
            Try
                Dim AnzahlSeo As Integer = 0
                ' A missing links entry throws to the Catch below, which deletes the main row and
                ' the category rows.
                AnzahlSeo = dictArticle("data")("links").Count     'Suchwort Anzahl ermitteln
                Dim Node As String
                Dim Link As String
                For iSeo As Integer = 0 To AnzahlSeo - 1
                    Node = dictArticle("data")("links")(iSeo)("name")
                    Link = dictArticle("data")("links")(iSeo)("link")
                    ' Each link becomes one jaldetoWebshopArtikelLinks row keyed by the shortened
                    ' number, with quotes doubled in both the name and the link.
                    sSQL = "INSERT INTO jaldetoWebshopArtikelLinks(Artikelnummer,Mandant,WebshopID,Name,Link) VALUES('" & sArtikelNrSql & "'," & _mandant.Id & "," & WebshopID & ",'" & Replace(Node, "'", "''") & "','" & Replace(Link, "'", "''") & "')"
                    Try
                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                    Catch ex As Exception
                        sFehlertext = ex.Message
                        ' The err label removes the rows written for this article.
                        GoTo err
                    End Try
                Next
            Catch ex As Exception
                iFehler = iFehler + 1
                If sArtikelFehler = "" Then
                    sArtikelFehler = ArtikelNr & ": " & ex.Message
                Else
                    sArtikelFehler = sArtikelFehler & vbCrLf & ArtikelNr & ": " & ex.Message
                End If
                jaldetoRecset = Nothing
                sSQL = "DELETE FROM jaldetoWebshopArtikel WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & sArtikelNrSql & "'"
                DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                sSQL = "DELETE FROM jaldetoWebshopArtikelKategorien WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & sArtikelNrSql & "'"
                DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                Exit Sub
            End Try
            
            'Import Kategorie

            sSQL = "SELECT * FROM jaldetoWebshopArtikelNode"
            ' A fresh recordset for the node table, whose pending row receives the first category
            ' ID.
            jaldetoRecset = New GenericRecordset(_mandant.MainDevice)
            jaldetoRecset.Open(sSQL, False)
            AnzahlKat = 0
            Try
                ' The first non-zero category goes into this pending jaldetoWebshopArtikelNode row;
                ' only the further ones get rows in both jaldetoWebshopArtikelKategorien and
                ' jaldetoWebshopArtikelNode through the direct inserts.
                jaldetoRecset.AddNew()
                AnzahlKat = dictArticle("data")("categories").count
                If AnzahlKat > 0 Then 'Kategorie zugewiesen
                    ' Same layout switch as in the check above, but here both branches skip
                    ' category ID 0.
                    If _mandant.PropertyManager.GetValue(71088) > -3 Then
                        katNode = dictArticle("data")("categories")
                        For Each obj As KeyValuePair(Of String, Object) In katNode
                            'Kontrolle ob Main Category oder First Category
                            If ConversionHelper.ToInt32(obj.Key) <> 0 Then
                                If j = 0 Then
                                    jaldetoRecset("KatID") = obj.Key
                                Else
                                    ' KategorienName is copied from jaldetoWebshopKategorien for
                                    ' this mandant, webshop and category.
                                    sSQL = "INSERT INTO jaldetoWebshopArtikelKategorien(Artikelnummer,Mandant,WebshopID,KatID,KategorienName) VALUES('" & sArtikelNrSql & "'," & _mandant.Id & "," & WebshopID & "," & ConversionHelper.ToInt32(obj.Key) & ",'" & Replace(ConversionHelper.ToString(lookup.GetString("KategorienName", "jaldetoWebshopKategorien", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND KatID=" & ConversionHelper.ToInt32(obj.Key) & "")), "'", "''") & "')"
                                    sNode = "INSERT INTO jaldetoWebshopArtikelNode(KatID,Artikelnummer,Mandant,WebshopID) VALUES(" & ConversionHelper.ToInt32(obj.Key) & ",'" & sArtikelNrSql & "'," & _mandant.Id & "," & WebshopID & ")"
                                    Try
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sNode)
                                    Catch ex As Exception
                                        sFehlertext = ex.Message
                                        GoTo err
                                    End Try
                                End If
                                ' j counts non-zero categories, so only the first one reaches the
                                ' pending row: with keys 0, 12 and 15, the 0 is skipped, 12 goes
                                ' into the row and 15 gets the two inserts.
                                j = j + 1
                            End If
                        Next
                    Else
                        For i = 0 To AnzahlKat - 1
                            KatID = ConversionHelper.ToInt32(CObj(dictArticle("data")("categories")(i))("id"))
                            'Kontrolle ob Main Category oder First Category
                            If KatID <> 0 Then
                                If j = 0 Then
                                    jaldetoRecset("KatID") = KatID
                                Else
                                    sSQL = "INSERT INTO jaldetoWebshopArtikelKategorien(Artikelnummer,Mandant,WebshopID,KatID,KategorienName) VALUES('" & sArtikelNrSql & "'," & _mandant.Id & "," & WebshopID & "," & KatID & ",'" & Replace(ConversionHelper.ToString(lookup.GetString("KategorienName", "jaldetoWebshopKategorien", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND KatID=" & KatID & "")), "'", "''") & "')"
                                    sNode = "INSERT INTO jaldetoWebshopArtikelNode(KatID,Artikelnummer,Mandant,WebshopID) VALUES(" & KatID & ",'" & sArtikelNrSql & "'," & _mandant.Id & "," & WebshopID & ")"
                                    Try
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sNode)
                                    Catch ex As Exception
                                        sFehlertext = ex.Message
                                        GoTo err
                                    End Try
                                End If
                                j = j + 1
                            End If
                        Next
                    End If
                End If

                'Kategorie eingebunden
                jaldetoRecset("Artikelnummer") = ArtikelNr
                jaldetoRecset("Mandant") = _mandant.Id
                jaldetoRecset("WebshopID") = WebshopID
                ' The node row is saved last, so a failure anywhere before this point leaves no
                ' pending row in the table.
                jaldetoRecset.Update()
                jaldetoRecset = Nothing
            Catch ex As Exception
                iFehler = iFehler + 1
                If sArtikelFehler = "" Then
                    sArtikelFehler = ArtikelNr & ": " & ex.Message
                Else
                    sArtikelFehler = sArtikelFehler & vbCrLf & ArtikelNr & ": " & ex.Message
                End If
                jaldetoRecset = Nothing
                'Rückabwicklung
                sSQL = "DELETE FROM jaldetoWebshopArtikel WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & sArtikelNrSql & "'"
                DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                sSQL = "DELETE FROM jaldetoWebshopArtikelKategorien WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & sArtikelNrSql & "'"
                DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                Exit Sub
            End Try

            ' With property 71125 at 0 and at least one entry in details, the article is also
            ' written as a variant group.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = 0 Then
                If dictArticle("data")("details").count <> 0 Then
                    sSQL = "SELECT * FROM jaldetoWebshopArtikelVariantenChildren"
                    jaldetoRecset = New GenericRecordset(_mandant.MainDevice)
                    jaldetoRecset.Open(sSQL, False)
                    Try
                        ' configuratorOptions is indexed by the string key "0", so only the first
                        ' option's name becomes the variant text.
                        Dim Eigenschaften As Dictionary(Of String, Object) = dictArticle("data")("mainDetail")("configuratorOptions")("0")
                        ' The first row stands for the main article itself, with parent and child
                        ' number equal and Vorauswahl set to -1.
                        jaldetoRecset.AddNew()
                        jaldetoRecset("WebshopID") = WebshopID
                        jaldetoRecset("VaterArtikelnummer") = ArtikelNr
                        jaldetoRecset("Mandant") = _mandant.Id
                        jaldetoRecset("Artikelnummer") = ArtikelNr
                        jaldetoRecset("Variantentext") = Eigenschaften("name")
                        ' A shop value of 1 for active maps to -1, and any other value maps to 0;
                        ' each detail follows the same rule.
                        If dictArticle("data")("mainDetail")("active") = 1 Then
                            jaldetoRecset("Aktiv") = -1
                        Else
                            jaldetoRecset("Aktiv") = 0
                        End If
                        jaldetoRecset("Checkbild") = 0
                        jaldetoRecset("Vorauswahl") = -1
                        jaldetoRecset.Update()

                        Dim AnzahlVar As Integer = dictArticle("data")("details").count
                        ' Each detail adds one row under the shortened parent number, using its
                        ' own number as given and not preselected; the same recordset is reused
                        ' for every AddNew and Update.
                        For j = 0 To AnzahlVar - 1
                            Eigenschaften = dictArticle("data")("details")(j)
                            jaldetoRecset.AddNew()
                            jaldetoRecset("WebshopID") = WebshopID
                            jaldetoRecset("VaterArtikelnummer") = ArtikelNr
                            jaldetoRecset("Mandant") = _mandant.Id
                            jaldetoRecset("Artikelnummer") = Eigenschaften("number")
                            jaldetoRecset("Variantentext") = Eigenschaften("configuratorOptions")("0")("name")
                            If Eigenschaften("active") = 1 Then
                                jaldetoRecset("Aktiv") = -1
                            Else
                                jaldetoRecset("Aktiv") = 0
                            End If
                            jaldetoRecset("Checkbild") = 0
                            jaldetoRecset("Vorauswahl") = 0
                            jaldetoRecset.Update()
                        Next
                    Catch ex As Exception
                        iFehler = iFehler + 1
                        If sArtikelFehler = "" Then
                            sArtikelFehler = ArtikelNr & ": " & ex.Message
                        Else
                            sArtikelFehler = sArtikelFehler & vbCrLf & ArtikelNr & ": " & ex.Message
                        End If
                        jaldetoRecset = Nothing
                        ' This rollback removes the main row, the link, category and node rows and
                        ' every variant row with this parent number.
                        sSQL = "DELETE FROM jaldetoWebshopArtikel WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & sArtikelNrSql & "'"
                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                        sSQL = "DELETE FROM jaldetoWebshopArtikelNode WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & sArtikelNrSql & "'"
                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                        ExecuteSQL("DELETE FROM jaldetoWebshopArtikelKategorien WHERE Mandant=@p0 AND WebshopID=@p1 AND Artikelnummer=@p2", _mandant.Id, WebshopID, ArtikelNr)
                        ExecuteSQL("DELETE FROM jaldetoWebshopArtikelLinks WHERE Mandant=@p0 AND WebshopID=@p1 AND Artikelnummer=@p2", _mandant.Id, WebshopID, ArtikelNr)
                        sSQL = "DELETE FROM jaldetoWebshopArtikelVariantenChildren WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND VaterArtikelnummer='" & sArtikelNrSql & "'"
                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                        Exit Sub
                    End Try
                End If
            End If
            ' Also reached when variants are skipped, in which case the recordset is already
            ' Nothing.
            jaldetoRecset = Nothing

            ' An article is counted as imported only after it has passed every stage above.
            If sArtikelImportiert = "" Then
                sArtikelImportiert = ArtikelNr
            Else
                sArtikelImportiert = sArtikelImportiert & vbCrLf & ArtikelNr
            End If
            iImportiert = iImportiert + 1
        Else    'Artikel anlegen
            iAnlegen = iAnlegen + 1
            If sArtikelAnlegen = "" Then
                sArtikelAnlegen = ArtikelNr
            Else
                sArtikelAnlegen = sArtikelAnlegen & vbCrLf & ArtikelNr
            End If
            Exit Sub
        End If

        ' Keeps the success and missing-number paths from falling into the err block below.
        Exit Sub
' Reached only by GoTo from a failed link or category insert; sFehlertext holds that message.
err:
        iFehler = iFehler + 1
        If sArtikelFehler = "" Then
            sArtikelFehler = ArtikelNr & ": " & sFehlertext
        Else
            sArtikelFehler = sArtikelFehler & vbCrLf & ArtikelNr & ": " & sFehlertext
        End If
        jaldetoRecset = Nothing
        'Rückabwicklung
        sSQL = "DELETE FROM jaldetoWebshopArtikel WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & sArtikelNrSql & "'"
        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
        ' ExecuteSQL receives mandant, webshop and number, which fill @p0, @p1 and @p2 in that
        ' order.
        ExecuteSQL("DELETE FROM jaldetoWebshopArtikelLinks WHERE Mandant=@p0 AND WebshopID=@p1 AND Artikelnummer=@p2", _mandant.Id, WebshopID, ArtikelNr)
        ExecuteSQL("DELETE FROM jaldetoWebshopArtikelKategorien WHERE Mandant=@p0 AND WebshopID=@p1 AND Artikelnummer=@p2", _mandant.Id, WebshopID, ArtikelNr)
        ExecuteSQL("DELETE FROM jaldetoWebshopArtikelNode WHERE Mandant=@p0 AND WebshopID=@p1 AND Artikelnummer=@p2", _mandant.Id, WebshopID, ArtikelNr)
    End Sub
#End Region
End Class
