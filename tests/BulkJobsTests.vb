' Connector jobs called as the host calls them: bulk article, price and stock updates, imports
' from the shop and the settings XML. Each test has its own fresh Mandant; shop articles get numbers of
' their own, since the gateway stand-in's store is shared.
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine

Public Class BulkJobsTests
    ''' <summary>
    ''' Shared across all instances; xUnit builds one instance per test, and Interlocked.Increment
    ''' gives each a distinct suffix, e.g. bulk_jobs_1 then bulk_jobs_2, even if instances are built
    ''' concurrently.
    ''' </summary>
    Private Shared Runs As Integer
    ' A database per test: Npgsql keeps the type ids of a database name for the whole process.
    Private ReadOnly Mandant As Mandant = FreshMandant("bulk_jobs_" & Threading.Interlocked.Increment(Runs))
    ''' <summary>
    ''' The trailing slash lets tests build paths by plain concatenation, as LogDir &amp; "ids.xml"
    ''' does.
    ''' </summary>
    Private ReadOnly LogDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "bulk-jobs") & "/"
    ''' <summary>
    ''' Six upper-case hex characters cut from a new GUID, e.g. one beginning 3f9a1c gives "3F9A1C";
    ''' it is appended to shop article numbers.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()

    Public Sub New()
        ' The folder name is fixed, so every test of the class uses the same one; wiping it first
        ' keeps files from an earlier test out of the single-file and content checks below.
        If IO.Directory.Exists(LogDir) Then IO.Directory.Delete(LogDir, True)
        IO.Directory.CreateDirectory(LogDir)
        ' Stores LogDir under setting 71067; the tests later find the jobs' log and list files in
        ' that folder.
        Setting(71067, LogDir)
    End Sub

    Private Sub Sql(statement As String, ParamArray values As Object())
        Dim command = Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(statement)
        For i = 0 To values.Length - 1
            command.AppendInParameter("p" & i, values(i).GetType(), values(i))
        Next
        command.ExecuteNonQuery()
    End Sub

    Private Function Value(field As String, table As String, where As String) As String
        ' Field may be any SQL expression, not only a column, as the STRING_AGG and concatenation
        ' checks below rely on.
        Return New GenericDataLookup(Mandant.MainDevice).GetString(field, table, where)
    End Function

    Private Sub Setting(id As Integer, wert As String)
        ' Upserts a setting for Mandant 1, year 0: a second call with the same id replaces Wert
        ' through ON CONFLICT, so the last call wins.
        Sql("INSERT INTO KHKMandanten(Mandant,Jahr,Eigenschaft,Wert) VALUES(1,0,@p0,@p1) ON CONFLICT (Mandant,Jahr,Eigenschaft) DO UPDATE SET Wert=EXCLUDED.Wert", id, wert)
    End Sub

    ''' <summary>An ERP article (base variant with its stock) linked to shop article shopId in category katId.</summary>
    Private Sub Article(number As String, stock As Decimal, Optional shopId As Integer = -1, Optional katId As Integer = 3)
        ' Bezeichnung1 gets the article number too; the stock sits on the base variant with
        ' AuspraegungID 0.
        Sql("INSERT INTO KHKArtikel(Mandant,Artikelnummer,Bezeichnung1) VALUES(1,@p0,@p0)", number)
        Sql("INSERT INTO KHKArtikelVarianten(Mandant,Artikelnummer,AuspraegungID,Lagerbestand) VALUES(1,@p0,0,@p1)", number, stock)
        ' Without shopId only the ERP rows exist, as for parts and variant children; 0 and
        ' Integer.MaxValue are still linked, and the tests use 0 for an article the job cannot
        ' resolve and Integer.MaxValue for one whose update fails.
        If shopId < 0 Then Return
        ' IstSichtbar -1 is the visible state, as the "-1|0" check in the stock test shows.
        Sql("INSERT INTO jaldetoWebshopArtikel(Mandant,WebshopID,Artikelnummer,ShopwareID,IstSichtbar) VALUES(1,1,@p0,@p1,-1)", number, shopId)
        Sql("INSERT INTO jaldetoWebshopArtikelNode(Mandant,WebshopID,Artikelnummer,KatID) VALUES(1,1,@p0,@p1)", number, katId)
    End Sub

    Private Shared Function ShopArticle(json As String) As Integer
        ' The created ID is read as data[0] of the reply, e.g. {"data":[17]} gives 17.
        Return CInt(JObject.Parse(Admin("/admin/articles", json))("data")(0))
    End Function

    Private Shared Function InShop(id As Integer) As JObject
        ' Single throws when no article or several carry this id, so an article missing from the
        ' shop fails the test here.
        Return JArray.Parse(Admin("/admin/articles")).OfType(Of JObject).Single(Function(a) CInt(a("id")) = id)
    End Function

    ''' <summary>Runs a job as the host does; its message boxes get the answers given (else OK). Gives their texts.</summary>
    Private Function Job(method As String, args As Object(), ParamArray answers As DialogResult()) As List(Of String)
        Using dialogs As New Dialogs
            ' Queued in order: the first box the job shows takes the first answer.
            For Each answer In answers
                dialogs.Answers.Enqueue(answer)
            Next
            ' Runs the named connector method with this test's Mandant; Seen is returned before
            ' disposal ends the capture.
            Host.Invoke(Mandant, "Meltedor.ShopwareConnector.ShopwareConnector", method, args)
            Return dialogs.Seen
        End Using
    End Function

    <Fact>
    Public Sub UpdateArticlesResendsChangedArticlesAndReportsFailures()
        ' Two shop articles are created; U3 gets Integer.MaxValue, an ID no created shop article
        ' has, so its update fails.
        Dim changed = ShopArticle("{""mainDetail"":{""number"":""U1""}}"), kept = ShopArticle("{""mainDetail"":{""number"":""U2""}}")
        Article("U1", 1, changed)
        Article("U2", 1, kept)
        Article("U3", 1, Integer.MaxValue)
        ' U1 and U3 are flagged changed; U2 is not, so the job must leave its shop article
        ' untouched.
        Sql("UPDATE jaldetoWebshopArtikel SET Updated=-1 WHERE Artikelnummer<>'U2'")

        Dim seen = Job("UpdateArticles", {1, False, True}, DialogResult.No)

        Assert.StartsWith("Bei der Aktualisierung der Artikel sind Fehler aufgetreten!", Assert.Single(seen))
        ' A resent article gains mainDetail.active in the shop, while the untouched one still
        ' lacks it, as it was created without it.
        Assert.NotNull(InShop(changed)("mainDetail")("active"))
        Assert.Null(InShop(kept)("mainDetail")("active"))
        ' The failed article keeps its changed flag for the next run.
        Assert.Equal("U3", Value("STRING_AGG(Artikelnummer, ',')", "jaldetoWebshopArtikel", "Updated<>0"))

        ' An article without a shop ID ends the run; the dialog closes.
        Article("U4", 1, 0)
        ' Only U4 is flagged now, with shop ID 0; its message must be the only box shown.
        Sql("UPDATE jaldetoWebshopArtikel SET Updated=CASE WHEN Artikelnummer='U4' THEN -1 ELSE 0 END")
        Assert.Equal({"Der Artikel U4 konnte nicht ermittelt werden!"}, Job("UpdateArticles", {1, False, True}))
    End Sub

    <Fact>
    Public Sub ProgressDialogsCloseWithoutCredentials()
        ' With setting 71090 emptied, each job listed must show exactly the credential message and
        ' nothing after it.
        Setting(71090, "")
        For Each c In New Object()() {New Object() {"UpdateArticles", 1, False, True}, New Object() {"UpdateArticlesByKatId", 1, 3, False}, New Object() {"UpdatePrices", 1, 0},
                                      New Object() {"UpdateInstock", 1, 1, False}, New Object() {"GetCategory"}, New Object() {"ImportSupplier"}, New Object() {"ImportUnits"},
                                      New Object() {"ImportArticles", 1}, New Object() {"ImportProperties", 1}, New Object() {"ImportCrossSelling", 1}, New Object() {"ImportCategoryPositions", 1}}
            ' c(0) is the method name and the rest become its arguments, e.g. {"UpdatePrices", 1,
            ' 0} calls UpdatePrices with 1 and 0.
            Assert.Equal({"Es sind keine gültigen Anmeldedaten hinterlegt!"}, Job(CStr(c(0)), c.Skip(1).ToArray()))
        Next
    End Sub

    <Fact>
    Public Sub UpdateArticlesByKatIdWalksTheCategoryTree()
        ' Category 10 sits under 3 and 11 under 10, so a run started at 10 covers 10 and 11 but
        ' not 3.
        Sql("INSERT INTO jaldetoWebshopKategorien(Mandant,WebshopID,KatID,VaterKatID) VALUES(1,1,10,3),(1,1,11,10)")
        Dim ids = {"K1", "K2", "K3"}.Select(Function(n) ShopArticle("{""mainDetail"":{""number"":""" & n & """}}")).ToArray()
        Article("K1", 1, ids(0), 10)
        Article("K2", 1, ids(1), 11)
        Article("K3", 1, ids(2), 3)
        ' K4 in category 11 has shop ID 0; unlike UpdateArticles, this run reports it and goes on
        ' to the success box.
        Article("K4", 1, 0, 11)

        Assert.Equal({"Der Artikel K4 konnte nicht ermittelt werden!", "Die Artikel wurden aktualisiert!"}, Job("UpdateArticlesByKatId", {1, 10, False}))

        ' K1 (category 10) and K2 (category 11) were sent; K3 in category 3 was not.
        Assert.Equal({True, True, False}, ids.Select(Function(id) InShop(id)("mainDetail")("active") IsNot Nothing))

        ' A failure in a subcategory is reported there; the run ends without a success message.
        Article("K5", 1, Integer.MaxValue, 11)
        ' Everything but K3 is flagged: K4 again gives its box, and K5 in category 11 fails, so
        ' the failure box is answered No.
        Sql("UPDATE jaldetoWebshopArtikel SET Updated=-1 WHERE Artikelnummer<>'K3'")
        Dim seen = Job("UpdateArticlesByKatId", {1, 10, False}, DialogResult.No)
        Assert.Equal(2, seen.Count)
        Assert.StartsWith("Bei der Aktualisierung der Artikel sind Fehler aufgetreten!", seen(1))
        ' Only K5 keeps its flag; K1, K2 and even the unresolved K4 were cleared.
        Assert.Equal("K5", Value("STRING_AGG(Artikelnummer, ',')", "jaldetoWebshopArtikel", "Updated<>0"))
    End Sub

    <Fact>
    Public Sub UpdatePricesSendsMainAndVariantPricesOfATree()
        Setting(71125, "0")
        Sql("INSERT INTO jaldetoWebshopKategorien(Mandant,WebshopID,KatID,VaterKatID) VALUES(1,1,10,3),(1,1,11,10)")
        ' Customer group EK uses price list 1, marked gross by IstBruttopreis -1; the shop
        ' receives the stored 19.99 unchanged.
        Sql("INSERT INTO jaldetoWebshopKundengruppen(Mandant,Kuerzel,PreislistenID,BruttoNetto) VALUES(1,'EK',1,'Brutto')")
        Sql("INSERT INTO KHKPreislisten(Mandant,ID,IstBruttopreis) VALUES(1,1,-1)")
        Dim main = ShopArticle("{""mainDetail"":{""number"":""P1""}}"), other = ShopArticle("{""mainDetail"":{""number"":""P2""}}")
        ' P3 carries one variant detail, P3-R; the price for that detail comes from P3-R's own
        ' list entry, 7.5.
        Dim parent = ShopArticle("{""mainDetail"":{""number"":""P3""},""details"":[{""number"":""P3-R""}]}")
        ' P1 in 11 lies under 10 and is sent; P2 in 3 lies outside the tree, so its shop article
        ' gets no prices.
        Article("P1", 1, main, 11)
        Article("P2", 1, other, 3)
        Article("P3", 1, parent, 10)
        Article("P3-R", 1)
        Sql("INSERT INTO jaldetoWebshopArtikelVariantenChildren(Mandant,WebshopID,VaterArtikelnummer,Artikelnummer,Aktiv) VALUES(1,1,'P3','P3-R',-1)")
        Sql("INSERT INTO KHKPreislistenArtikel(Mandant,ListeID,Artikelnummer,Einzelpreis) VALUES(1,1,'P1',19.99),(1,1,'P2',5),(1,1,'P3-R',7.5)")
        ' Price transfer is on for every linked article, so only the category tree limits which
        ' prices go out.
        Sql("UPDATE jaldetoWebshopArtikel SET Preisuebertragung=-1")

        Assert.Equal({"Die Preise wurden aktualisiert!"}, Job("UpdatePrices", {1, 10}))

        ' The price may come back with a comma; it is turned into a point and parsed invariantly,
        ' e.g. "19,99" gives 19.99.
        Dim price = Function(detail As JToken) Decimal.Parse(CStr(detail("prices").Single()("price")).Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
        Assert.Equal(19.99D, price(InShop(main)("mainDetail")))
        Assert.Equal(7.5D, price(InShop(parent)("details").Single()))
        Assert.Null(InShop(other)("mainDetail")("prices"))
    End Sub

    <Fact>
    Public Sub UpdateInstockSendsStockAndStampsTheUpload()
        ' With Lagerauswahl '0' the sent stock is the base variant's 7; the places test below
        ' shows a different source without this update.
        Sql("UPDATE jaldetoWebshop SET Lagerauswahl='0'")
        Dim id = ShopArticle("{""mainDetail"":{""number"":""S1"",""inStock"":0}}")
        Article("S1", 7, id)

        Assert.Equal({"Die Lagerbestände wurden aktualisiert!"}, Job("UpdateInstock", {1, 1, False}))

        Assert.Equal(7, CInt(InShop(id)("mainDetail")("inStock")))
        ' Only the date part of Uploaddatum on webshop 1 is compared, so the time of the run does
        ' not matter.
        Assert.Equal(Date.Today, CDate(Value("Uploaddatum", "jaldetoWebshop", "WebshopID=1")).Date)

        ' An article without a shop ID ends the run with its message; the dialog closes.
        Article("S0", 1, 0)
        Assert.Equal({"Der Artikel S0 konnte nicht ermittelt werden!"}, Job("UpdateInstock", {1, 1, False}))
    End Sub

    <Fact>
    Public Sub ArticleWithoutStockIsSetInactive()
        ' With these settings stock decides visibility: S1 with 2 is made active in the shop and
        ' S2 with 0 inactive.
        Setting(71135, "0")
        Setting(71138, "-1")
        Sql("UPDATE jaldetoWebshop SET Lagerauswahl='0'")
        Dim full = ShopArticle("{""active"":0,""mainDetail"":{""number"":""S1""}}"), empty = ShopArticle("{""active"":1,""mainDetail"":{""number"":""S2""}}")
        Article("S1", 2, full)
        Article("S2", 0, empty)

        Job("UpdateInstock", {1, 1, False})

        Assert.Equal({1, 0}, {full, empty}.Select(Function(id) CInt(InShop(id)("active"))))
        ' The ERP links follow the shop, ordered by number: -1 (visible) for S1, 0 for S2.
        Assert.Equal("-1|0", Value("STRING_AGG(IstSichtbar::text, '|' ORDER BY Artikelnummer)", "jaldetoWebshopArtikel", "1=1"))
    End Sub

    <Fact>
    Public Sub StockComesFromTheChosenPlacesOnly()
        Setting(71135, "0")
        Setting(71138, "0")
        ' Places 1 and 2 hold 4 and 6 of S1, together 10, the same as the base variant; the sent 4
        ' shows place 1 alone is counted.
        Sql("INSERT INTO KHKLagerorte(Mandant,Lagerkennung) VALUES(1,'L')")
        Sql("INSERT INTO KHKLagerplaetze(Mandant,PlatzID,Lagerkennung) VALUES(1,1,'L'),(1,2,'L')")
        Sql("INSERT INTO KHKLagerplatzbestaende(Mandant,PlatzID,Artikelnummer,Bestand,Lagerkennung) VALUES(1,1,'S1',4,'L'),(1,2,'S1',6,'L')")
        Dim id = ShopArticle("{""mainDetail"":{""number"":""S1""}}")
        Article("S1", 10, id)

        Job("UpdateInstock", {1, 1, False})

        Assert.Equal(4, CInt(InShop(id)("mainDetail")("inStock")))
    End Sub

    <Fact>
    Public Sub BillOfMaterialsSendsTheSetsItsPartsMake()
        Setting(71135, "0")
        Setting(71138, "0")
        Sql("UPDATE jaldetoWebshop SET Lagerauswahl='0'")
        Dim id = ShopArticle("{""mainDetail"":{""number"":""SET""}}")
        ' SET holds no stock itself; only SET is linked to the shop, so the flag set below affects
        ' it alone.
        Article("SET", 0, id)
        Article("C1", 10)
        Article("C2", 3)
        Sql("UPDATE jaldetoWebshopArtikel SET StueckBestandU=-1")
        ' One set needs 2 of C1 (10 on hand) and 1 of C2 (3 on hand): min(10/2, 3/1) = min(5, 3) =
        ' 3 sets.
        Sql("INSERT INTO KHKArtikelStueckliste(Mandant,Stueckliste,Element,Menge) VALUES(1,'SET','C1',2),(1,'SET','C2',1)")

        Job("UpdateInstock", {1, 1, False})

        Assert.Equal(3, CInt(InShop(id)("mainDetail")("inStock")))
    End Sub

    <Fact>
    Public Sub UpdateInstockDCMPushesOneVariant()
        Setting(71130, "1")
        Setting(71135, "0")
        Setting(71138, "-1")
        ' The shop detail V_5 is the one the job must update for variant 5; it starts inactive.
        Dim id = ShopArticle("{""mainDetail"":{""number"":""V""},""details"":[{""number"":""V_5"",""active"":0}]}")
        Article("V", 0, id)
        Sql("UPDATE jaldetoWebshopArtikel SET IstSichtbar=0")
        ' Variant 5 holds 12 overall, but places 1 and 2 hold 3 and 9; the shop receives 3, the
        ' amount on place 1.
        Sql("INSERT INTO KHKArtikelVarianten(Mandant,Artikelnummer,AuspraegungID,Lagerbestand) VALUES(1,'V',5,12)")
        Sql("INSERT INTO KHKLagerplatzbestaende(Mandant,PlatzID,Artikelnummer,AuspraegungID,Bestand) VALUES(1,1,'V',5,3),(1,2,'V',5,9)")

        ' Number and variant are passed directly; a successful run shows no box at all.
        Assert.Empty(Job("UpdateInstockDCM", {1, "V", 5, True}))

        Dim detail = InShop(id)("details").Single()
        Assert.Equal({3, 1}, {CInt(detail("inStock")), CInt(detail("active"))})
        ' With stock present the ERP link turns visible again, from 0 to -1.
        Assert.Equal("-1", Value("IstSichtbar", "jaldetoWebshopArtikel", "Artikelnummer='V'"))

        ' A shop that cannot be reached is reported to the caller.
        Setting(71089, "http://127.0.0.1:1/gateway.php")
        ' Port 1 on the loopback address refuses the connection; the error must surface as an
        ' exception rather than a message box.
        Assert.ThrowsAny(Of Exception)(Sub() Job("UpdateInstockDCM", {1, "V", 5, True}))
    End Sub

    <Fact>
    Public Sub JaldetoTestLogsTheStockTheShopDiffersIn()
        ' Shop article 263 has stock 5 while the ERP has no article 00200050, so the log shows
        ' stock 0 on the ERP side against 5 in the shop.
        ShopArticle("{""id"":263,""mainDetail"":{""number"":""00200050"",""inStock"":5}}")

        Assert.Equal("Test Shopware", Host.Invoke(Mandant, "Meltedor.ShopwareConnector.ShopwareConnector", "jaldetoTest", {}))

        ' Exactly one stock log file may be written to LogDir.
        Dim log = IO.File.ReadAllText(Assert.Single(IO.Directory.GetFiles(LogDir, "ShopwareLagerprotokoll*.log")))
        Assert.Contains("| 00200050 | Lagerbestand-Sage: 0 | Lagerbestand-Shop: 5", log)
    End Sub

    <Fact>
    Public Sub ImportArticlesLinksShopArticlesKnownToTheERP()
        ' Both numbers carry Tag; only number gets an ERP article, so unknown must end up in the
        ' list of articles missing in the ERP.
        Dim number = "I" & Tag, unknown = "N" & Tag
        ' Builds "attr1":"a1", ... ,"attr20":"a20" for twenty attributes.
        Dim attributes = String.Join(",", Enumerable.Range(1, 20).Select(Function(n) """attr" & n & """:""a" & n & """"))
        Dim id = ShopArticle("{""name"":""Shopname"",""description"":""kurz"",""descriptionLong"":""<b>lang</b>"",""active"":1,""added"":""2024-05-06"",""keywords"":"""",""highlight"":0,""lastStock"":0," &
            """mainDetail"":{""number"":""" & number & """,""shippingFree"":0,""attribute"":{" & attributes & "}},""categories"":[{""id"":3}],""links"":[{""name"":""Hersteller"",""link"":""http://maker.example""}],""details"":[]}")
        ShopArticle("{""mainDetail"":{""number"":""" & unknown & """},""categories"":[],""links"":[],""details"":[]}")
        Article(number, 0)
        Sql("INSERT INTO jaldetoWebshopKategorien(Mandant,WebshopID,KatID,VaterKatID,KategorienName) VALUES(1,1,3,0,'Start')")

        ' Two boxes are answered, Yes then No; the last box seen reports the count.
        Dim seen = Job("ImportArticles", {1}, DialogResult.Yes, DialogResult.No)

        Assert.StartsWith("1 Artikel wurde(n) importiert!", seen.Last())
        ' Checks the linked row in one value: shop ID, short description, attr1 in Freitextfeld1,
        ' attr20 in Attr20, an empty HTML description and category node 3.
        Assert.Equal(id & "|kurz|a1|a20||3", Value("ShopwareID || '|' || Kurzbeschreibung || '|' || Freitextfeld1 || '|' || Attr20 || '|' || isnull(ArtikelbeschreibungHTML,'') || '|' || (SELECT KatID FROM jaldetoWebshopArtikelNode)", "jaldetoWebshopArtikel", "Artikelnummer='" & number & "'"))
        Assert.Equal("http://maker.example", Value("Link", "jaldetoWebshopArtikelLinks", "Artikelnummer='" & number & "'"))
        Assert.Equal("Shopname", Value("USER_WebshopName", "KHKArtikel", "Artikelnummer='" & number & "'"))
        ' The pattern allows other lines between the heading and the unknown number.
        Assert.Matches("nicht in Office Line angelegte Artikel:(\r?\n.*)*" & unknown, IO.File.ReadAllText(LogDir & "Artikel.txt"))
    End Sub

    <Fact>
    Public Sub ImportCrossSellingReplacesSimilarAndAccessories()
        Dim other = ShopArticle("{""mainDetail"":{""number"":""X2" & Tag & """}}")
        ' X1 names X2 as similar and as related; the existing 'ALT' row must be gone after the
        ' import.
        Dim id = ShopArticle("{""mainDetail"":{""number"":""X1" & Tag & """},""similar"":[{""id"":" & other & "}],""related"":[{""id"":" & other & "}]}")
        Article("X1" & Tag, 0, id)
        Article("X2" & Tag, 0, other)
        Sql("INSERT INTO jaldetoWebshopArtikelAehnlicheArtikel(Mandant,WebshopID,Artikelnummer,ShopwareID,Artikel) VALUES(1,1,@p0,1,'ALT')", "X1" & Tag)

        ' A successful import shows no box.
        Assert.Empty(Job("ImportCrossSelling", {1}))

        For Each table In {"jaldetoWebshopArtikelAehnlicheArtikel", "jaldetoWebshopArtikelZubehoer"}
            ' Both tables end with the single row pointing to X2, by shop ID and number.
            Assert.Equal(other & "|X2" & Tag, Value("STRING_AGG(ShopwareID || '|' || Artikel, ',')", table, "Artikelnummer='X1" & Tag & "'"))
        Next
    End Sub

    <Fact>
    Public Sub XMLArticleIDImportLinksArticlesFromTheFile()
        ' A and B are linked with shop ID 0 until the file assigns 501 and 502.
        Article("A", 0, 0)
        Article("B", 0, 0)
        Dim file = LogDir & "ids.xml"
        ' A lists 502 as related and as similar; B has empty lists.
        IO.File.WriteAllText(file, "<shopware><articles>" &
            "<article><mainDetail><articleId>501</articleId><number>A</number></mainDetail><related><related><id>502</id></related></related><similar><similar><id>502</id></similar></similar></article>" &
            "<article><mainDetail><articleId>502</articleId><number>B</number></mainDetail><related/><similar/></article></articles></shopware>")

        Assert.Equal({"ArticleIDs erfolgreich importiert/aktualisiert!"}, Job("XMLArticleIDImport", {file}))

        Assert.Equal("501,502", Value("STRING_AGG(ShopwareID::text, ',' ORDER BY Artikelnummer)", "jaldetoWebshopArtikel", "1=1"))
        For Each table In {"jaldetoWebshopArtikelZubehoer", "jaldetoWebshopArtikelAehnlicheArtikel"}
            ' Each cross table holds one row, linking A to B through shop ID 502.
            Assert.Equal("A|502|B", Value("Artikelnummer || '|' || ShopwareID || '|' || Artikel", table, "1=1"))
        Next

        ' A file that does not exist yields the error box, not an exception.
        Assert.Equal({"Es ist ein Fehler beim Importieren der ArticleIDs aufgetreten!"}, Job("XMLArticleIDImport", {LogDir & "fehlt.xml"}))
    End Sub

    <Fact>
    Public Sub SettingsExportAndImportRestoreTheBase()
        Sql("INSERT INTO jaldetoWebshopHersteller(Mandant,HerstellerID,Name,Kto,Matchcode,Link) VALUES(1,7,'ACME','70001','ACME','http://acme.example')")
        Sql("INSERT INTO jaldetoWebshopZahlungsabgleich VALUES('Vorkasse','VK','DHL','frei','1200')")
        Dim file = LogDir & "grundlagen.xml", backup = LogDir & "backup.xml"

        ' Exporting into a folder that does not exist yields one box; "fehlt" is also part of that
        ' path.
        Assert.Contains("fehlt", Assert.Single(Job("ImportExport", {2, LogDir & "fehlt/grundlagen.xml", ""})))
        Assert.Equal({"Der Export war erfolgreich"}, Job("ImportExport", {2, file, ""}))
        ' A file exported under another Mandant fills the current one.
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("MandantHersteller=""1""", "MandantHersteller=""2"""), Text.Encoding.Unicode)
        ' Setting 71088, the manufacturer and the payment rows are all changed, so the import has
        ' to restore each of them.
        Sql("UPDATE KHKMandanten SET Wert='-3' WHERE Eigenschaft=71088")
        Sql("DELETE FROM jaldetoWebshopHersteller")
        Sql("INSERT INTO jaldetoWebshopZahlungsabgleich VALUES('Rechnung','RE','UPS','frei','1400')")
        ' Mode 1 imports file and writes the state before the import to backup.
        Assert.Equal({"Der Import war erfolgreich!"}, Job("ImportExport", {1, file, backup}))

        ' Expected: 71088 back at -5, ACME back under Mandant 1, and only Vorkasse, so the
        ' Rechnung row added after the export is gone.
        Assert.Equal("-5|1 ACME|Vorkasse", Value("Wert || '|' || (SELECT Mandant || ' ' || Name FROM jaldetoWebshopHersteller) || '|' || (SELECT STRING_AGG(ZahlungsartWebshop, ',') FROM jaldetoWebshopZahlungsabgleich)", "KHKMandanten", "Eigenschaft=71088"))
        ' The backup still holds Rechnung, so it was written before the import replaced the table.
        Assert.Contains("ZahlungsartWebshop=""Rechnung""", IO.File.ReadAllText(backup))
    End Sub
End Class
