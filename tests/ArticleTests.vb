' Connector jobs for articles, variants, media and uploads, called as the host calls them, against
' the database, the gateway stand-in and the FTP server.
Imports System.IO
Imports System.Windows.Forms
Imports Meltedor.ShopwareConnector
Imports Newtonsoft.Json.Linq
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine

''' <summary>
''' Every test shares the one Mandant that Prepare builds, so rows from earlier tests stay in the
''' database. For that reason the helpers create articles under fresh random numbers, and each test
''' that changes a property sets it back in a Finally.
''' </summary>
Public Class ArticleTests
    Private Const Connector As String = "Meltedor.ShopwareConnector.ShopwareConnector"
    ''' <summary>
    ''' Uploaded files are read back from below this local folder (media/, api/ and invoices/), so
    ''' the tests expect it to be the directory that the FTP server on FtpPort serves.
    ''' </summary>
    Private Const Ftp As String = "/tmp/shopware-ftp/"
    ''' <summary>
    ''' Being Shared and ReadOnly, this runs Prepare once, when the class is first used, so the
    ''' setup statements and the licence call are never repeated per test.
    ''' </summary>
    Private Shared ReadOnly Mandant As Mandant = Prepare()
    Private ReadOnly Lookup As New GenericDataLookup(Mandant.MainDevice)

    ''' <summary>Tax, price lists for the groups EK (gross) and H (net), the variant FG, media links on
    ''' the FTP server; the upload switches and the licence rows come from the setup, and the refused
    ''' licence call stores its refusal in the row the article jobs read.</summary>
    Private Shared Function Prepare() As Mandant
        Dim m = FreshMandant("articles")
        ' Both media link properties get this URL, so the media the connector registers point at
        ' the same folder that the Ftp constant names.
        Dim media = "ftp://127.0.0.1:" & FtpPort & "/media/"
        For Each statement In {"INSERT INTO khkmandanten (Mandant,Jahr,Eigenschaft,Wert) VALUES (1,0,71307,'-1'),(1,0,71309,'-1'),(1,0,71368,'-1'),(1,0,71102,'0'),(1,0,71438,'" & media & "'),(1,0,71439,'" & media & "')",
                "INSERT INTO khksteuerklassen VALUES (1,'*',2),(2,'*',3),(3,'*',4)",
                "INSERT INTO khksteuertabelle (Steuercode,Land,Steuersatz,AltBuchenAuf,GueltigAb) VALUES (2,'*',19,NULL,NULL),(3,'*',7,NULL,NULL),(4,'*',16,2,now()+interval '30 days')",
                "INSERT INTO khkpreislisten VALUES (1,1,0,0),(1,2,0,-1)",
                "INSERT INTO khkvarianten VALUES (1,'FG',2,'Farbe','Größe')",
                "INSERT INTO khkvariantenauspraegungen VALUES (1,11,'FG','Rot','S'),(1,12,'FG','Rot','M'),(1,13,'FG','Blau','S'),(1,14,'FG','Blau','M')",
                "INSERT INTO jaldetowebshopkundengruppen (Mandant,Kuerzel,PreislistenID,BruttoNetto) VALUES (1,'EK',1,'Brutto'),(1,'H',2,'Netto')"}
            m.MainDevice.GenericConnection.ExecuteNonQuery(statement)
        Next
        ' The licence call runs under its own Dialogs, so a message box it opens is closed without
        ' failing the setup.
        Using New Dialogs
            Host.Invoke(m, Connector, "Lizenz_abrufen", {"123456789", "1.0.0"})
        End Using
        Return m
    End Function

    ''' <summary>Calls a job as the host does; a message box it opens is closed and fails the test.</summary>
    Private Shared Function Run(method As String, ParamArray args As Object()) As Object
        Using dialogs As New Dialogs
            ' Assigning to the function name sets the return value while the Using block is still
            ' open, so the dialog check runs before the Dialogs are disposed and the job's result
            ' is still returned.
            Run = Host.Invoke(Mandant, Connector, method, args)
            ' Any message box fails the test, with the texts of all boxes joined by " | " as the
            ' failure message.
            Assert.True(dialogs.Seen.Count = 0, String.Join(" | ", dialogs.Seen))
        End Using
    End Function

    ''' <summary>Calls a job as the host does and returns the texts of the message boxes it opened,
    ''' answered from answers (else OK).</summary>
    Private Shared Function Boxes(answers As DialogResult(), method As String, ParamArray args As Object()) As List(Of String)
        Using dialogs As New Dialogs
            ' Answers are queued in the order the boxes open, and any boxes beyond the queue get
            ' OK.
            For Each answer In answers
                dialogs.Answers.Enqueue(answer)
            Next
            Host.Invoke(Mandant, Connector, method, args)
            ' Unlike Run, an open box does not fail the test here; callers assert on the returned
            ' texts, and the job's own return value is dropped.
            Return dialogs.Seen
        End Using
    End Function

    Private Shared Sub SetProperty(id As Integer, value As String)
        ' Deleting first makes this work whether or not the property row exists, and it leaves
        ' exactly one row with the new value.
        Sql(Mandant, "DELETE FROM khkmandanten WHERE Mandant=1 AND Eigenschaft=" & id)
        Sql(Mandant, "INSERT INTO khkmandanten (Mandant,Jahr,Eigenschaft,Wert) VALUES (1,0," & id & ",'" & value & "')")
    End Sub

    ''' <summary>An article "Tisch" in web shop 1 (category 3, 100.00 on the net list, 5 in stock on
    ''' place 1).</summary>
    Private Shared Function NewArticle(Optional steuerklasse As Integer = 1) As String
        ' The number is eight hex characters of a new GUID, so articles from different tests in
        ' the shared Mandant do not collide.
        Dim nr = "T" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
        Sql(Mandant, "INSERT INTO khkartikel (Mandant,Artikelnummer,Bezeichnung1,Bezeichnung2,Steuerklasse) VALUES (1,'" & nr & "','Tisch','Eiche'," & steuerklasse & ")")
        Sql(Mandant, "INSERT INTO khkartikelvarianten (Mandant,Artikelnummer,AuspraegungID) VALUES (1,'" & nr & "',0)")
        Sql(Mandant, "INSERT INTO khklagerplatzbestaende (Mandant,PlatzID,Artikelnummer,AuspraegungID,Bestand) VALUES (1,1,'" & nr & "',0,5)")
        ' This is price list 1, variant 0, from quantity 0 at 100; with tax class 1 (19 %) the EK
        ' group sees 100 * 1.19 = 119,00.
        Sql(Mandant, "INSERT INTO khkpreislistenartikel VALUES (1,1,'" & nr & "',0,0,100)")
        Sql(Mandant, "INSERT INTO jaldetowebshopartikel (Mandant,WebshopID,Artikelnummer,IstSichtbar,Preisuebertragung,Mengeneinheit) VALUES (1,1,'" & nr & "',-1,-1,'Stk')")
        ' Category node 3 is the category that the add tests expect first on the shop article.
        Sql(Mandant, "INSERT INTO jaldetowebshopartikelnode VALUES (1,1,'" & nr & "',3)")
        Return nr
    End Function

    ''' <summary>An article of the variant FG (Farbe x Größe): Rot/S 11 (preselected), Rot/M 12 and
    ''' Blau/S 13 active in the shop, Blau/M 14 not.</summary>
    Private Shared Function NewVariantArticle() As String
        ' Tax class 2 gives the variant article the 7 % rate, and the variant test expects shop
        ' tax id 4 for it.
        Dim nr = NewArticle(2)
        Sql(Mandant, "UPDATE khkartikel SET Variante='FG' WHERE Artikelnummer='" & nr & "'")
        For id = 11 To 14
            Sql(Mandant, "INSERT INTO khkartikelvarianten (Mandant,Artikelnummer,AuspraegungID) VALUES (1,'" & nr & "'," & id & ")")
            ' In VB, + binds tighter than &, so id + 10 is added before concatenation and the
            ' combinations 11 to 14 get prices 21 to 24 on list 1.
            Sql(Mandant, "INSERT INTO khkpreislistenartikel VALUES (1,1,'" & nr & "'," & id & ",0," & id + 10 & ")")
            ' Only 14 is inactive and only 11 is preselected; the variant test expects 11 to
            ' become the main detail nr_11 and 14 to arrive with active 0.
            Sql(Mandant, "INSERT INTO jaldetowebshopartikelvarianten (Mandant,WebshopID,Artikelnummer,AuspraegungID,Aktiv,Vorauswahl) VALUES (1,1,'" & nr & "'," & id & "," & If(id < 14, -1, 0) & "," & If(id = 11, -1, 0) & ")")
        Next
        Return nr
    End Function
    Private Function ShopwareID(nr As String) As Integer
        Return Lookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant=1 AND WebshopID=1 AND Artikelnummer='" & nr & "'")
    End Function

    Private Function ShopArticle(nr As String) As JObject
        Dim id = ShopwareID(nr)
        ' Returns Nothing when no shop article has the stored id, which the delete test uses to
        ' show that an article was removed.
        Return JArray.Parse(Admin("/admin/articles")).OfType(Of JObject).FirstOrDefault(Function(a) CInt(a("id")) = id)
    End Function

    Private Shared Function Media(id As JToken) As JObject
        ' Ids are compared as strings, so callers can pass either an integer or a token read from
        ' an article.
        Return JArray.Parse(Admin("/admin/media")).OfType(Of JObject).FirstOrDefault(Function(m) CStr(m("id")) = CStr(id))
    End Function

    Private Shared Function Prices(article As JObject, group As String) As String()
        ' Each price becomes "from-to:price". From and to keep the text the store holds, while the
        ' price is reformatted with two decimals in the current culture, so expectations such as
        ' "119,00" assume a comma as the decimal separator.
        Return article.SelectToken("mainDetail.prices").Where(Function(p) CStr(p("customerGroupKey")) = group).
            Select(Function(p) CStr(p("from")) & "-" & CStr(p("to")) & ":" & CDec(CStr(p("price"))).ToString("0.00")).ToArray()
    End Function

    ''' <summary>An image (jpg) and a download (pdf) of the article, files of the article's number
    ''' in the local folder and, when onServer, on the FTP server the shop reads them from.</summary>
    Private Shared Sub AddMediaRows(nr As String, onServer As Boolean)
        Directory.CreateDirectory("/tmp/shopware-articles")
        For Each ext In {".jpg", ".pdf"}
            File.WriteAllText("/tmp/shopware-articles/" & nr & ext, "Inhalt " & nr)
            ' With onServer False only the local copy exists, so the upload tests can tell that
            ' the job itself put the file on the server.
            If onServer Then File.Copy("/tmp/shopware-articles/" & nr & ext, Ftp & "media/" & nr & ext, True)
        Next
        Sql(Mandant, "INSERT INTO jaldetowebshopimages (Mandant,WebshopID,Artikelnummer,AuspraegungID,BildID,Bild,Titel,Position) VALUES (1,1,'" & nr & "',0,1,'\tmp\shopware-articles\" & nr & ".jpg','vorne',1)")
        Sql(Mandant, "INSERT INTO jaldetowebshopdownloads (Mandant,WebshopID,Artikelnummer,AuspraegungID,PDFID,PDF,Titel,Position) VALUES (1,1,'" & nr & "',0,1,'\tmp\shopware-articles\" & nr & ".pdf','Anleitung',1)")
    End Sub

    <Fact>
    Public Sub AddArticleCreatesThePlainArticleAndStoresItsId()
        Dim nr = NewArticle()

        Run("AddArticle", 1, nr)

        Dim a = ShopArticle(nr)
        Assert.NotNull(a)
        ' Each expected value traces back to NewArticle: name Tisch, tax id 1 for tax class 1, a
        ' main number equal to the article number, stock 5 from place 1, and category 3.
        Assert.Equal({"Tisch", "1", nr, "5", "3"}, {CStr(a("name")), CStr(a("taxId")), CStr(a.SelectToken("mainDetail.number")), CStr(a.SelectToken("mainDetail.inStock")), CStr(a("categories")(0)("id"))})
        Assert.Equal({"1-beliebig:119,00"}, Prices(a, "EK"))
        ' An empty FailArticle result shows that AddArticle recorded no failed article.
        Assert.Equal("", CStr(Run("FailArticle")))
    End Sub

    <Fact>
    Public Sub ArticleTakesTheCategoriesOfItsOwnWebshop()
        Dim nr = NewArticle()
        ' Category 4 belongs to web shop 1 and category 5 to web shop 2, so only 4 is expected,
        ' next to node category 3.
        Sql(Mandant, "INSERT INTO jaldetowebshopartikelkategorien VALUES (1,1,'" & nr & "',4,'Stühle'),(1,2,'" & nr & "',5,'Bänke')")

        Run("AddArticle", 1, nr)

        Assert.Equal({3, 4}, ShopArticle(nr)("categories").Select(Function(c) CInt(c("id"))))
    End Sub

    <Fact>
    Public Sub HostMakesSeveralCallsOnOneObject()
        ' This number is never inserted into the database, so AddArticle has no article to send.
        Dim nr = "NIX" & Guid.NewGuid().ToString("N").Substring(0, 6), output As New StringWriter, before = Console.Out
        Using dialogs As New Dialogs
            ' These answers are queued for the boxes that the failing AddArticle opens: OK first,
            ' then No.
            dialogs.Answers.Enqueue(DialogResult.OK)
            dialogs.Answers.Enqueue(DialogResult.No)
            Console.SetOut(output)
            Try
                ' "--" separates the calls the host makes on the same connector object, so
                ' FailArticle can report the number that AddArticle failed on; that number is
                ' expected to be the only console output.
                Host.Main({"articles", "1", Connector, "AddArticle", "1", nr, "--", "FailArticle"})
            Finally
                ' Restoring the console even when Host.Main throws keeps a failure from leaving
                ' the console redirected for later tests.
                Console.SetOut(before)
            End Try
        End Using

        Assert.Equal(nr, output.ToString().Trim())
    End Sub

    <Fact>
    Public Sub VariantArticleGetsConfiguratorAndVariantNumbers()
        Dim nr = NewVariantArticle()

        Run("AddArticle", 1, nr)

        Dim a = ShopArticle(nr)
        ' Option names are sorted before they are joined, so the check does not depend on the
        ' order in which they arrive.
        Assert.Equal({"Farbe:Blau,Rot", "Größe:M,S"}, a.SelectToken("configuratorSet.groups").Select(Function(g) CStr(g("name")) & ":" & String.Join(",", g("options").Select(Function(o) CStr(o("name"))).OrderBy(Function(o) o))))
        ' The preselected combination 11 (Rot/S) becomes the main detail, with the combination id
        ' appended to the article number.
        Assert.Equal(nr & "_11", CStr(a.SelectToken("mainDetail.number")))
        Assert.Equal("Farbe: Rot, Größe: S", CStr(a.SelectToken("mainDetail.additionaltext")))
        ' Details are keyed by number, and "active" is expected as 1 or 0 for the Aktiv values -1
        ' or 0; a duplicate number would make ToDictionary throw.
        Dim details = a("details").ToDictionary(Function(d) CStr(d("number")), Function(d) CStr(d("active")) & " " & CStr(d("configuratorOptions")(0)("option")) & "/" & CStr(d("configuratorOptions")(1)("option")))
        Assert.Equal("1 Rot/M", details(nr & "_12"))
        Assert.Equal("1 Blau/S", details(nr & "_13"))
        Assert.Equal("0 Blau/M", details(nr & "_14"))
        Assert.Equal("4", CStr(a("taxId")))
    End Sub

    <Fact>
    Public Sub ArticleCarriesTranslationsLinksAccessoriesSimilarArticlesAndProperties()
        Dim nr = NewArticle()
        Sql(Mandant, "INSERT INTO khkgruppen VALUES (0,2,'E','Englisch')")
        ' Language E (Englisch, group 2) is tied to shop 2, so the translation must arrive with
        ' shopId 2.
        Sql(Mandant, "INSERT INTO jaldetowebshopsprachen VALUES (1,'Englisch',2)")
        Sql(Mandant, "INSERT INTO khkartikelbezeichnung VALUES (1,'" & nr & "','E','Table','oak')")
        Sql(Mandant, "INSERT INTO jaldetowebshopartikellinks VALUES (1,1,'" & nr & "','Hersteller','http://tisch.example')")
        Sql(Mandant, "INSERT INTO jaldetowebshopartikelzubehoer VALUES (1,1,'" & nr & "',501,'Z1')")
        Sql(Mandant, "INSERT INTO jaldetowebshopartikelaehnlicheartikel VALUES (1,1,'" & nr & "',502,'Z2')")
        ' Property set 7 matches the option value row below; the test expects it as filterGroupId
        ' 7 together with the value Material=Holz.
        Sql(Mandant, "UPDATE jaldetowebshopartikel SET ArtikeleigenschaftSetID=7 WHERE Artikelnummer='" & nr & "'")
        Sql(Mandant, "INSERT INTO jaldetowebshopartikeleigenschaftenoptionsvalues VALUES (1,7,1,'" & nr & "','Material',1,'Holz')")

        Run("AddArticle", 1, nr)

        Dim a = ShopArticle(nr)
        Assert.Equal("2 Table", CStr(a("translations")(0)("shopId")) & " " & CStr(a("translations")(0)("name")))
        Assert.Equal("http://tisch.example", CStr(a("links")(0)("link")))
        Assert.Equal({"501", "502", "7", "Material=Holz"}, {CStr(a("related")(0)("id")), CStr(a("similar")(0)("id")), CStr(a("filterGroupId")), CStr(a("propertyValues")(0)("option")("name")) & "=" & CStr(a("propertyValues")(0)("value"))})
    End Sub

    <Fact>
    Public Sub AccessoriesComeFromTheErpOnlyWithTheCrossSellingPermission()
        Dim withPermission = NewArticle(), without = NewArticle()
        For Each nr In {withPermission, without}
            ' Each article gets an ERP accessory Z<number> whose web shop row carries shop id 601,
            ' and also a web shop accessory with shop id 602.
            Sql(Mandant, "INSERT INTO khkartikelzubehoer VALUES (1,'" & nr & "','Z" & nr & "')")
            Sql(Mandant, "INSERT INTO jaldetowebshopartikel (Mandant,WebshopID,Artikelnummer,ShopwareID) VALUES (1,1,'Z" & nr & "',601)")
            Sql(Mandant, "INSERT INTO jaldetowebshopartikelzubehoer VALUES (1,1,'" & nr & "',602,'X')")
        Next
        ' With this property at "-2", the cross-selling flag chooses the source: 1 takes the ERP
        ' accessory (601) and 0 takes the web shop accessory (602).
        SetProperty(71102, "-2")
        Try
            ShopwareConnector.bCrossSelling = 1
            Run("AddArticle", 1, withPermission)
            ShopwareConnector.bCrossSelling = 0
            Run("AddArticle", 1, without)
        Finally
            ' Restores the "0" that Prepare stored.
            SetProperty(71102, "0")
        End Try

        Assert.Equal("601", CStr(ShopArticle(withPermission)("related")(0)("id")))
        Assert.Equal("602", CStr(ShopArticle(without)("related")(0)("id")))
    End Sub

    <Fact>
    Public Sub AddArticleGoesOverTheRestApiWhenTheSettingChoosesIt()
        Dim nr = NewArticle()
        ' With 71103 at "-1" the article is still expected in the shop, with a positive ShopwareID
        ' stored in the database.
        SetProperty(71103, "-1")
        Try
            Run("AddArticle", 1, nr)
        Finally
            SetProperty(71103, "0")
        End Try

        Assert.True(ShopwareID(nr) > 0)
        Assert.Equal("Tisch", CStr(ShopArticle(nr)("name")))
    End Sub

    <Fact>
    Public Sub MissingImageFileFailsTheArticleAndClearsItsLocalRows()
        Dim nr = NewArticle()
        ' The image path points to a folder the tests never create, so the file is missing.
        Sql(Mandant, "INSERT INTO jaldetowebshopimages (Mandant,WebshopID,Artikelnummer,AuspraegungID,BildID,Bild,Position) VALUES (1,1,'" & nr & "',0,1,'\tmp\fehlt\" & nr & ".jpg',1)")
        SetProperty(71088, "-1")
        Try
            ' The message joins the failure line and the reason with two line breaks.
            Assert.Equal({"Der Artikel " & nr & " konnte nicht angelegt werden!" & vbCrLf & vbCrLf & "Das Bild ist auf dem Server nicht vorhanden!"}, Boxes({}, "AddArticle", 1, nr))
        Finally
            SetProperty(71088, "-5")
        End Try

        ' FailArticle now reports this number, and the rows that AddArticle wrote for it in the
        ' three tables are removed again.
        Assert.Equal(nr, CStr(Run("FailArticle")))
        For Each table In {"jaldetoWebshopArtikel", "jaldetoWebshopArtikelNode", "jaldetoWebshopImages"}
            Assert.Equal(0, Lookup.RowCount(table, "Artikelnummer='" & nr & "'"))
        Next
    End Sub

    <Fact>
    Public Sub PriceGroupsConvertNetAndGrossAndKeepTheTiers()
        Dim nr = NewArticle()
        ' These rows add a second tier on list 1 (from quantity 10 at 90) and a price of 238 on
        ' list 2.
        Sql(Mandant, "INSERT INTO khkpreislistenartikel VALUES (1,1,'" & nr & "',0,10,90),(1,2,'" & nr & "',0,0,238)")

        Run("AddArticle", 1, nr)

        Dim a = ShopArticle(nr)
        ' EK splits into tiers 1-9 at 100 * 1.19 = 119,00 and from 10 at 90 * 1.19 = 107,10; H is
        ' the net group reading gross list 2, so it gets 238 / 1.19 = 200,00.
        Assert.Equal({"1-9,0000:119,00", "10-beliebig:107,10"}, Prices(a, "EK"))
        Assert.Equal({"1-beliebig:200,00"}, Prices(a, "H"))
    End Sub

    <Fact>
    Public Sub TaxIdFollowsTheRateValidTodayInTheTaxTable()
        Dim reduced = NewArticle(2), notYetValid = NewArticle(3)

        Run("AddArticle", 1, reduced)
        Run("AddArticle", 1, notYetValid)

        ' Tax class 2 leads to code 3, giving 100 * 1.07 = 107,00 and shop tax id 4.
        Assert.Equal({"4", "107,00"}, {CStr(ShopArticle(reduced)("taxId")), Prices(ShopArticle(reduced), "EK")(0).Split(":"c)(1)})
        ' Code 4's 16 % is not valid yet, so the article is expected to fall back to code 2's 19
        ' %, giving 119,00 and tax id 1.
        Assert.Equal({"1", "119,00"}, {CStr(ShopArticle(notYetValid)("taxId")), Prices(ShopArticle(notYetValid), "EK")(0).Split(":"c)(1)})
    End Sub

    <Fact>
    Public Sub UpdateArticleChangesTheShopArticle()
        Dim nr = NewArticle()
        Run("AddArticle", 1, nr)
        Sql(Mandant, "UPDATE khkartikel SET Bezeichnung1='Esstisch' WHERE Artikelnummer='" & nr & "'")
        ' The new price of 200 on the article's price rows gives 200 * 1.19 = 238,00 for EK.
        Sql(Mandant, "UPDATE khkpreislistenartikel SET Einzelpreis=200 WHERE Artikelnummer='" & nr & "'")

        Run("UpdateArticle", 1, nr)

        Dim a = ShopArticle(nr)
        Assert.Equal("Esstisch", CStr(a("name")))
        Assert.Equal({"1-beliebig:238,00"}, Prices(a, "EK"))
    End Sub

    <Fact>
    Public Sub UpdateArticleForTheDocumentCallbackWritesItsErrorToTheFile()
        Dim nr = NewArticle()
        ' No shop article has this id, so gateway mode 15 answers "Article by id 999999 not
        ' found".
        Sql(Mandant, "UPDATE jaldetowebshopartikel SET ShopwareID=999999 WHERE Artikelnummer='" & nr & "'")
        ' The error file lies in the folder stored under property 71067 and is named after the
        ' article number.
        Dim file = CStr(Mandant.PropertyManager.GetValue(71067)) & "Fehler_Artikel" & nr & ".txt"

        ' Run fails on any message box, so the final True is expected to send the error into the
        ' file instead.
        Run("UpdateArticle", 1, nr, False, False, False, True)

        Assert.Contains("Article by id 999999 not found", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub GetArticleReportsArticlesWhoseShopNumberDiffers()
        Dim plain = NewArticle(), variants = NewVariantArticle()
        Run("AddArticle", 1, plain)
        Run("AddArticle", 1, variants)
        ' The working directory is switched to a temporary folder with a subfolder literally named
        ' "C:", where the report is expected as C:/Artikelnummer.txt relative to that directory.
        Dim folder = Path.Combine(Path.GetTempPath(), "getarticle-" & plain)
        Directory.CreateDirectory(Path.Combine(folder, "C:"))
        Dim before = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            Run("GetArticle", plain)
            Run("GetArticle", variants)
        Finally
            Environment.CurrentDirectory = before
        End Try

        ' Only the variant article is listed, because its shop main number is nr_11 while the
        ' plain article's shop number equals its own.
        Assert.Equal({"Artikelnummer: " & variants}, File.ReadAllLines(Path.Combine(folder, "C:", "Artikelnummer.txt")))
    End Sub

    <Fact>
    Public Sub DeleteArticleByIdRemovesTheArticleWithOrWithoutItsMedia()
        Dim withMedia = NewArticle(), withoutMedia = NewArticle()
        Dim mediaIds As New List(Of Integer)
        For Each nr In {withMedia, withoutMedia}
            Run("AddArticle", 1, nr)
            ' The admin call returns the new media id as the first element of data, and the image
            ' row below links that media to the article.
            mediaIds.Add(CInt(JObject.Parse(Admin("/admin/media", "{""name"":""" & nr & """,""extension"":""jpg""}"))("data")(0)))
            Sql(Mandant, "INSERT INTO jaldetowebshopimages (Mandant,WebshopID,Artikelnummer,BildID,Position,MediaID) VALUES (1,1,'" & nr & "',1,1," & mediaIds.Last() & ")")
        Next
        Dim ids = {ShopwareID(withMedia), ShopwareID(withoutMedia)}

        ' True also removes the article's media while False leaves it, which the last two asserts
        ' check.
        Run("DeleteArticleByID", ids(0), True, 1)
        Run("DeleteArticleByID", ids(1), False, 1)

        Assert.Null(ShopArticle(withMedia))
        Assert.Null(ShopArticle(withoutMedia))
        Assert.Null(Media(mediaIds(0)))
        Assert.NotNull(Media(mediaIds(1)))
    End Sub

    <Fact>
    Public Sub DeleteVarianteRemovesOneVariantAndDeleteVariantenAllOthers()
        Dim nr = NewVariantArticle()
        Run("AddArticle", 1, nr)

        ' Gateway mode 101 deletes a variant by its number; it refuses the main variant nr_11.
        Assert.True(CBool(Run("DeleteVariante", nr & "_12", 1)))
        ' nr_12 is gone and 13 and 14 remain, sorted so that the order of the details does not
        ' matter.
        Assert.Equal({nr & "_13", nr & "_14"}, ShopArticle(nr)("details").Select(Function(d) CStr(d("number"))).OrderBy(Function(n) n))

        Run("DeleteVarianten", nr, 1)
        Assert.Empty(ShopArticle(nr)("details"))
    End Sub

    <Fact>
    Public Sub UpdateUserAttrCopiesMappedUserFieldsIntoTheWebArticle()
        Dim nr = NewArticle()
        Sql(Mandant, "UPDATE khkartikel SET USER_WebshopName='Esstisch Eiche', USER_jaldetoWebshopLieferzeit='2T' WHERE Artikelnummer='" & nr & "'")
        ' The user field is tied to group 900, whose entry 2T is named "2 Tage", and the job is
        ' expected to write that name rather than the code.
        Sql(Mandant, "INSERT INTO usysclassfields VALUES ('KHKArtikel','USER_jaldetoWebshopLieferzeit','Lieferzeiten',2)")
        Sql(Mandant, "INSERT INTO usysuserdefinedgroups VALUES (900,'Lieferzeiten')")
        Sql(Mandant, "INSERT INTO khkgruppen VALUES (1,900,'2T','2 Tage')")
        ' The numbers 1 and 3 in these mapping rows match Freitextfeld1 and Attr3 in the assert
        ' below.
        Sql(Mandant, "INSERT INTO jaldetowebshopuserfelder VALUES (2,1,'USER_WebshopName'),(2,3,'USER_jaldetoWebshopLieferzeit')")
        Try
            Run("UpdateUSERAttr", nr, 1)
        Finally
            ' All mapping rows are deleted afterwards, so later jobs in the shared Mandant copy no
            ' user fields.
            Sql(Mandant, "DELETE FROM jaldetowebshopuserfelder")
        End Try

        ' || concatenates in the database's SQL, so both copied fields are read in one lookup.
        Assert.Equal("Esstisch Eiche|2 Tage", Lookup.GetString("Freitextfeld1 || '|' || Attr3", "jaldetoWebshopArtikel", "Artikelnummer='" & nr & "'"))
    End Sub

    <Fact>
    Public Sub UpdateImagesRegistersTheImageAttachesItAndAsksForThumbnails()
        Dim nr = NewArticle()
        Run("AddArticle", 1, nr)
        AddMediaRows(nr, True)

        Assert.Equal({"Die Bilder wurden aktualisiert!"}, Boxes({}, "UpdateImages", 1, nr))

        Dim image = ShopArticle(nr)("images").Single()
        ' Only gateway mode 93 sets thumbnails to 1, so its value shows that the job asked for
        ' thumbnails after attaching the image.
        Assert.Equal({"vorne", "1", "1"}, {CStr(image("description")), CStr(image("main")), CStr(image("thumbnails"))})
        Assert.Equal(Lookup.GetInt32("MediaID", "jaldetoWebshopImages", "Artikelnummer='" & nr & "'"), CInt(image("mediaId")))
        ' The registered media points at the file that the FTP server holds under media/.
        Assert.EndsWith("/media/" & nr & ".jpg", CStr(Media(image("mediaId"))("path")))
    End Sub

    <Fact>
    Public Sub UpdateDownloadsAttachesTheFileAsMedia()
        Dim nr = NewArticle()
        Run("AddArticle", 1, nr)
        AddMediaRows(nr, True)

        Assert.Equal({"Die Downloads wurden aktualisiert!"}, Boxes({}, "UpdateDownloads", 1, nr))

        Dim download = ShopArticle(nr)("downloads").Single()
        Assert.Equal({"Anleitung", "media/pdf/" & nr & ".pdf"}, {CStr(download("name")), CStr(download("file"))})
        Assert.Equal(Lookup.GetInt32("MediaID", "jaldetoWebshopDownloads", "Artikelnummer='" & nr & "'"), CInt(download("mediaId")))
    End Sub

    <Fact>
    Public Sub UpdateMediaSendsImagesAndDownloadsAndTheDeleteJobsRemoveThem()
        Dim nr = NewArticle()
        Run("AddArticle", 1, nr)
        AddMediaRows(nr, True)

        Assert.Equal({"Medien wurden aktualisiert!"}, Boxes({}, "UpdateMedia", 1, nr))
        Dim a = ShopArticle(nr)
        Dim imageMedia = a("images").Single()("mediaId"), downloadMedia = a("downloads").Single()("mediaId")

        ' Gateway mode 99 empties the image list and removes its media; the downloads stay until
        ' mode 98 runs.
        Run("DeleteImagesfromArticle", ShopwareID(nr))
        Assert.Empty(ShopArticle(nr)("images"))
        Assert.Single(ShopArticle(nr)("downloads"))
        Run("DeleteDownloadsfromArticle", ShopwareID(nr))
        Assert.Empty(ShopArticle(nr)("downloads"))
        ' Both media entries are gone, so each delete job removed the media as well as the links.
        Assert.Null(Media(imageMedia))
        Assert.Null(Media(downloadMedia))
    End Sub

    <Fact>
    Public Sub MedienUploadPutsTheArticlesFilesOnTheFtpServer()
        Dim nr = NewArticle()
        ' With onServer False, the files can reach the FTP folder only through MedienUploadNET.
        AddMediaRows(nr, False)

        Run("MedienUploadNET", nr, 1, True)

        Assert.Equal("Inhalt " & nr, File.ReadAllText(Ftp & "media/" & nr & ".jpg"))
        Assert.Equal("Inhalt " & nr, File.ReadAllText(Ftp & "media/" & nr & ".pdf"))
    End Sub

    <Fact>
    Public Sub BildAndDownloadUploadOnlyWhenTheirSettingsAskForThem()
        Dim nr = NewArticle()
        AddMediaRows(nr, False)
        Dim image = "/tmp/shopware-articles/" & nr & ".jpg", pdf = "/tmp/shopware-articles/" & nr & ".pdf"
        ' With both switches at "0", neither upload may put a file on the server.
        SetProperty(71307, "0")
        SetProperty(71309, "0")
        Try
            Run("BildUpload", nr & ".jpg", image)
            Run("DownloadUpload", nr & ".pdf", pdf)
            Assert.False(File.Exists(Ftp & "media/" & nr & ".jpg"))
            Assert.False(File.Exists(Ftp & "media/" & nr & ".pdf"))
        Finally
            ' Sets them back to "-1", the value Prepare stores, before the second pair of uploads.
            SetProperty(71307, "-1")
            SetProperty(71309, "-1")
        End Try

        Run("BildUpload", nr & ".jpg", image)
        Run("DownloadUpload", nr & ".pdf", pdf)

        Assert.True(File.Exists(Ftp & "media/" & nr & ".jpg"))
        Assert.True(File.Exists(Ftp & "media/" & nr & ".pdf"))
    End Sub

    <Fact>
    Public Sub ApiUploadPutsTheGatewayScriptIntoItsFolder()
        ' A random file name keeps the check from passing on a file left in api/ by an earlier
        ' run.
        Dim name = "meltedor_api_" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".php"
        Dim local = Path.Combine(Path.GetTempPath(), name)
        File.WriteAllText(local, "<?php // gateway")

        Assert.Equal({"Die API-Datei wurde erfolgreich übertragen!"}, Boxes({}, "APIUpload", name, local))

        Assert.Equal("<?php // gateway", File.ReadAllText(Ftp & "api/" & name))
    End Sub

    <Fact>
    Public Sub PdfUploadsSendTheInvoicesAndTheMultiUploadDeletesThemLocallyOnYes()
        ' A fresh folder for each run means the later check that the folder is empty covers only
        ' these two files.
        Dim folder = "/tmp/shopware-invoices-" & Guid.NewGuid().ToString("N").Substring(0, 6) & "/"
        Directory.CreateDirectory(folder)
        Dim names = {Path.GetFileName(folder.TrimEnd("/"c)) & "-1.pdf", Path.GetFileName(folder.TrimEnd("/"c)) & "-2.pdf"}
        For Each n In names
            File.WriteAllText(folder & n, "%PDF " & n)
        Next
        Dim before = CStr(Mandant.PropertyManager.GetValue(71105))
        ' The uploads read from this local folder, and the Finally puts back the value read
        ' before.
        SetProperty(71105, folder)
        Try
            ' The single upload sends only the named file, so the second file stays local until
            ' the multi upload.
            Assert.True(CBool(Run("PDFRechnungUpload", names(0))))
            Assert.True(File.Exists(Ftp & "invoices/" & names(0)))
            Assert.False(File.Exists(Ftp & "invoices/" & names(1)))

            ' The two answers go to the two boxes in order: OK closes the success note and Yes
            ' agrees to delete the local files.
            Assert.Equal({"Die Übertragung der Datei(en) war erfolgreich!", "Möchten Sie die Dokumente lokal löschen?"}, Boxes({DialogResult.OK, DialogResult.Yes}, "PDFMultiUpload"))
        Finally
            SetProperty(71105, before)
        End Try

        Assert.Equal("%PDF " & names(1), File.ReadAllText(Ftp & "invoices/" & names(1)))
        ' Yes emptied the local folder, including the file that the single upload had already
        ' sent.
        Assert.Empty(Directory.GetFiles(folder))

        ' A failed upload is not reported as a success, and its local file stays.
        File.WriteAllText(folder & names(0), "%PDF")
        SetProperty(71105, folder)
        ' This target folder is expected not to exist on the server, which makes the upload fail.
        SetProperty(71106, "/invoices/fehlt/")
        Try
            ' Only the error box opens, so the queued Yes is never used and no delete question is
            ' asked.
            Assert.StartsWith("Fehler bei Upload der Datei " & names(0), Assert.Single(Boxes({DialogResult.OK, DialogResult.Yes}, "PDFMultiUpload")))
        Finally
            SetProperty(71105, before)
            SetProperty(71106, "/invoices/")
        End Try
        Assert.True(File.Exists(folder & names(0)))
    End Sub
End Class
