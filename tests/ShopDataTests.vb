Imports Newtonsoft.Json.Linq
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Meltedor.ShopwareConnector

''' <summary>Connector jobs for suppliers, units, property groups, customer groups, customers, the
''' shop cache, log files, the licence and mail, called as the host calls them.</summary>
Public Class ShopDataTests
    Implements IDisposable
    ''' <summary>
    ''' Shared, so the database is built once for the class; every test below writes into the same
    ''' Mandant, and rows from one test stay visible to the next, which is why each test uses its
    ''' own ids and Kto values.
    ''' </summary>
    Private Shared ReadOnly Mandant As Mandant = FreshMandant("shopdata")
    Private ReadOnly Lookup As New GenericDataLookup(Mandant.MainDevice)
    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own Dialogs; it closes the boxes
    ''' the connector opens and records their text, and Seen then holds only this test's boxes.
    ''' </summary>
    Private ReadOnly Boxes As New Dialogs

    ''' <summary>
    ''' Stops this test's box watcher so it no longer records or answers boxes opened by later
    ''' tests.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Boxes.Dispose()
    End Sub

    ''' <summary>
    ''' Calls the named connector method through the same Host.Invoke entry for every test, always
    ''' against this class's Mandant.
    ''' </summary>
    Private Shared Function Run(method As String, ParamArray args As Object()) As Object
        Return Host.Invoke(Mandant, "Meltedor.ShopwareConnector.ShopwareConnector", method, args)
    End Function

    ''' <summary>
    ''' Posts the JSON to the gateway's admin collection and reads the new id as the first entry of
    ''' the reply's "data" array; a reply of {"data":[42]} gives 42.
    ''' </summary>
    Private Shared Function Seed(collection As String, json As String) As Integer
        Return CInt(JObject.Parse(Admin("/admin/" & collection, json))("data")(0))
    End Function

    ''' <summary>
    ''' Reads the whole collection and gives the object whose id matches, or Nothing when none does;
    ''' the delete assertions rely on that Nothing.
    ''' </summary>
    Private Shared Function InShop(collection As String, id As Integer) As JObject
        Return JArray.Parse(Admin("/admin/" & collection)).OfType(Of JObject).FirstOrDefault(Function(o) CInt(o("id")) = id)
    End Function

    <Fact>
    Public Sub SupplierIsChangedAndRemovedInShopAndTable()
        ' The supplier is created in the shop first, and the table row is keyed by the shop's id,
        ' so update and delete reach both places with one number.
        Dim id = Seed("suppliers", "{""name"":""Nordwerk"",""link"":""""}")
        Sql(Mandant, $"INSERT INTO jaldetoWebshopHersteller(HerstellerID,Name,Mandant,Matchcode) VALUES({id},'Nordwerk',1,'NORD')")

        ' The arguments are name, link and shop id; the ampersand and umlaut check that the name
        ' reaches the shop unchanged.
        Run("UpdateSupplier", "Nordwerk & Söhne", "http://nord.example", id)
        Assert.Equal("Nordwerk & Söhne|http://nord.example", InShop("suppliers", id)("name").ToString() & "|" & InShop("suppliers", id)("link").ToString())

        Run("DeleteSupplier", id)
        Assert.Null(InShop("suppliers", id))
        Assert.Equal(0, Lookup.GetInt32("COUNT(*)", "jaldetoWebshopHersteller", "HerstellerID=" & id))
    End Sub

    <Fact>
    Public Sub DeleteOfAnUnknownSupplierKeepsTheRowAndShowsTheReply()
        ' Id 999999 exists only in the table, never in the shop, so the shop's delete is refused.
        Sql(Mandant, "INSERT INTO jaldetoWebshopHersteller(HerstellerID,Name,Mandant) VALUES(999999,'Fehlt',1)")

        Run("DeleteSupplier", 999999)
        ' Exactly one box is expected, carrying the failure page; the next assertion shows the
        ' local row is not removed after a refused delete.
        Assert.StartsWith("<h1>No Success</h1>", Assert.Single(Boxes.Seen))

        Assert.Equal(1, Lookup.GetInt32("COUNT(*)", "jaldetoWebshopHersteller", "HerstellerID=999999"))
    End Sub

    <Fact>
    Public Sub ImportUnitsTakesTheShopsUnits()
        ' "known" already has a table row with its own EinheitID 7, Mengeneinheit 'ST' and an
        ' outdated name; "added" has no row yet.
        Dim known = Seed("units", "{""name"":""Stück"",""unit"":""Stk""}")
        Dim added = Seed("units", "{""name"":""Liter"",""unit"":""l""}")
        Sql(Mandant, $"INSERT INTO jaldetoWebshopEinheiten(EinheitID,Mengeneinheit,UnitID,UnitBez,SprachID) VALUES(7,'ST',{known},'alt',1)")

        Run("ImportUnits")
        Assert.Empty(Boxes.Seen)

        ' For a unit already mapped, only the name is refreshed from the shop, while EinheitID and
        ' Mengeneinheit keep their local values; || is the database's string concatenation.
        Assert.Equal("7|ST|Stück", Lookup.GetString("EinheitID || '|' || Mengeneinheit || '|' || UnitBez", "jaldetoWebshopEinheiten", "UnitID=" & known))
        ' A unit new to the table takes the shop id as EinheitID and the shop's short unit as
        ' Mengeneinheit, so Liter becomes "{id}|l|Liter".
        Assert.Equal($"{added}|l|Liter", Lookup.GetString("EinheitID || '|' || Mengeneinheit || '|' || UnitBez", "jaldetoWebshopEinheiten", "UnitID=" & added))
    End Sub

    <Fact>
    Public Sub PropertyGroupsFollowTheSetTable()
        ' The row starts with ID -1 and imShop 0, meaning it is not yet in the shop.
        Sql(Mandant, "INSERT INTO jaldetoWebshopArtikelEigenschaftenSets(ID,name,position,comparable,sortmode,imShop) VALUES(-1,'Farbe',1,-1,0,0)")
        Run("Create_EigenschaftenSets")
        ' After creation the row carries imShop -1 and the shop's property group id as its ID,
        ' which is what the shop lookup uses.
        Dim id = Lookup.GetInt32("ID", "jaldetoWebshopArtikelEigenschaftenSets", "name='Farbe' AND imShop=-1")
        Assert.Equal("Farbe", InShop("propertyGroups", id)("name").ToString())

        ' The set is renamed and moved, and one option value is attached to it, so the delete
        ' below can be seen removing the set's options as well.
        Sql(Mandant, $"UPDATE jaldetoWebshopArtikelEigenschaftenSets SET name='Farben', position=4 WHERE ID={id}; INSERT INTO jaldetoWebshopArtikelEigenschaftenOptionsValues VALUES(1,{id},1,'A1','Rot',1,'rot')")
        Run("Update_EigenschaftenSets")
        Assert.Equal("Farben|4", InShop("propertyGroups", id)("name").ToString() & "|" & InShop("propertyGroups", id)("position").ToString())

        Run("Delete_EigenschaftenSets", id)
        Assert.Null(InShop("propertyGroups", id))
        ' Deleting a set also clears its option values from the local table, not only the shop
        ' entry.
        Assert.Equal(0, Lookup.GetInt32("COUNT(*)", "jaldetoWebshopArtikelEigenschaftenOptionsValues", "SetID=" & id))
    End Sub

    <Fact>
    Public Sub CustomerGroupsFollowTheGroupTable()
        Sql(Mandant, "INSERT INTO jaldetoWebshopKundengruppen(Mandant,Kuerzel,KundengruppeShop,PreislistenID,BruttoNetto,Rabatt) VALUES(1,'H','Händler',2,'Netto',2.5)")
        Run("CreateKundengruppe", "H")
        Dim id = Lookup.GetInt32("CustomerGroupID", "jaldetoWebshopKundengruppen", "Kuerzel='H'")
        ' Formatting.None with the quotes trimmed gives each JSON value's raw text, so numbers and
        ' strings compare alike; 'Netto' arrives as tax 0, next to mode 1 and discount 2.5.
        Assert.Equal("H|Händler|0|1|2.5", String.Join("|", {"key", "name", "tax", "mode", "discount"}.Select(Function(k) InShop("customerGroups", id)(k).ToString(Newtonsoft.Json.Formatting.None).Trim(""""c))))

        Sql(Mandant, "UPDATE jaldetoWebshopKundengruppen SET KundengruppeShop='Großhandel', BruttoNetto='Brutto' WHERE Kuerzel='H'")
        ' Update reads the group by its Kuerzel and writes to the given shop id; switching to
        ' 'Brutto' turns tax to 1.
        Run("UpdateKundengruppe", "H", id)
        Assert.Equal("Großhandel|1", InShop("customerGroups", id)("name").ToString() & "|" & InShop("customerGroups", id)("tax").ToString())

        Run("DeleteKundengruppe", id)
        Assert.Null(InShop("customerGroups", id))
    End Sub

    ''' <summary>
    ''' Inserts a fixed set of Mandant settings, an address in AT, an account flagged as webshop
    ''' customer and a Kunden row with customerid 0. ON CONFLICT lets a second customer in the class
    ''' reuse the settings, and an email of Nothing is written as SQL NULL.
    ''' </summary>
    Private Sub WebshopCustomer(adresse As Integer, kto As String, email As String)
        Sql(Mandant, "INSERT INTO KHKMandanten(Mandant,Jahr,Eigenschaft,Wert) SELECT 1,0,p,v FROM (VALUES (71336,'-1'),(71337,'-1'),(71338,'-1'),(71339,'-1'),(71340,'-1'),(71334,'-1')) s(p,v) ON CONFLICT DO NOTHING;" &
             $"INSERT INTO KHKAdressen(Mandant,Adresse,Anrede,Name1,LieferStrasse,LieferPLZ,LieferOrt,LieferLand,Telefon,EMail) VALUES(1,{adresse},'Herr','Max Muster','Hauptstr. 5','12345','Berlin','AT','030 123',{If(email Is Nothing, "NULL", $"'{email}'")});" &
             $"INSERT INTO KHKKontokorrent(Mandant,Kto,Adresse,USER_jaldetoWebshopKunde) VALUES(1,'{kto}',{adresse},-1);" &
             $"INSERT INTO jaldetoWebshopKunden(ID,Mandant,Kto,customerid,Zahlungsart,KDGruppe) VALUES({adresse},1,'{kto}',0,0,'H')")
        ' The shop's country list is what the AT delivery country is resolved against; the
        ' customer test expects AT as id 23.
        Admin("/admin/countries", "[{""id"":2,""iso"":""DE""},{""id"":23,""iso"":""AT""}]")
    End Sub

    <Fact>
    Public Sub FlaggedCustomerIsCreatedThenUpdatedAndReadBack()
        WebshopCustomer(500, "D10000", "max@example.org")

        ' The arguments are address, Kto and payment id; the first call creates the shop customer
        ' and stores its id in customerid.
        Run("Kunden", 500, "D10000", 3)
        Dim id = Lookup.GetInt32("customerid", "jaldetoWebshopKunden", "Kto='D10000'")
        ' SelectToken follows dotted paths into the nested billing object; country 23 comes from
        ' the list WebshopCustomer posted.
        Assert.Equal("max@example.org|H|3|Berlin|23", String.Join("|", {"email", "groupKey", "paymentId", "billing.city", "billing.country"}.Select(Function(k) InShop("customers", id).SelectToken(k).ToString())))

        Sql(Mandant, "UPDATE KHKAdressen SET LieferOrt='Hamburg' WHERE Adresse=500")
        ' customerid is now set, so this call updates the same shop customer instead of creating
        ' another.
        Run("Kunden", 500, "D10000", 3)
        Assert.Equal("Hamburg", InShop("customers", id).SelectToken("shipping.city").ToString())

        ' A company as delivery address is sent with its own contact.
        Sql(Mandant, "INSERT INTO KHKAdressen(Mandant,Adresse,Anrede,Name1,LieferStrasse,LieferPLZ,LieferOrt,LieferLand) VALUES(1,510,'Firma','Lager GmbH','Werkstr. 1','14467','Potsdam','DE');" &
             "INSERT INTO KHKAdressenverweise(Mandant,Adresse,Verweis,Kategorie) VALUES(1,510,'D10000.0001',41);" &
             "INSERT INTO KHKAnsprechpartner(Mandant,Adresse,Anrede,Vorname,Nachname) VALUES(1,500,'Herr','Max','Muster'),(1,510,'Frau','Lena','Lager')")
        ' Once address 510 is linked to the account by that reference, shipping is built from that
        ' company address and its own contact person rather than from the customer's address.
        Run("Kunden", 500, "D10000", 3)
        Assert.Equal("ms|Lena|Lager|Potsdam", String.Join("|", {"salutation", "firstName", "lastName", "city"}.Select(Function(k) InShop("customers", id)("shipping")(k).ToString())))
        Assert.Equal(3, Lookup.GetInt32("Zahlungsart", "jaldetoWebshopKunden", "Kto='D10000'"))
        ' ReadCustomer maps a shop id back to the Kto; an unknown id gives "" (last assertion).
        Assert.Equal("D10000", Run("ReadCustomer", id))
        Assert.Empty(Boxes.Seen)

        Dim other = Seed("customers", "{""email"":""x@example.org"",""billing"":{""number"":""D7""},""attribute"":{""attr3"":""Stammkunde""}}")
        ' Reads attribute 3 of a customer that exists only in the shop.
        Assert.Equal("Stammkunde", Run("ReadCustomerAttr", other, 3))
        Assert.Equal("", Run("ReadCustomer", 99999999))
    End Sub

    <Fact>
    Public Sub CustomerWithoutEmailIsRefused()
        WebshopCustomer(501, "D10001", Nothing)

        Run("Kunden", 501, "D10001", 0)
        ' Two boxes in this order: the field check, then the failure page; customerid stays 0
        ' because no shop customer is made.
        Assert.Equal({"email darf nicht leer sein!", "<h1>No Success</h1><p>A customer needs an email address</p>"}, Boxes.Seen)

        Assert.Equal(0, Lookup.GetInt32("customerid", "jaldetoWebshopKunden", "Kto='D10001'"))
    End Sub

    <Fact>
    Public Sub ShopCacheIsCleared()
        ' Taken a second early so a timestamp written within the same second still counts as
        ' later.
        Dim before = Date.Now.AddSeconds(-1)

        Run("Delete_Cache")
        Assert.Equal({"Shop-Cache wurde erfolgreich geleert!"}, Boxes.Seen)

        Assert.True(CDate(JObject.Parse(Admin("/admin/store"))("settings")("cacheCleared")) >= before)
    End Sub

    <Fact>
    Public Sub LogTextLandsInTheLogFolder()
        ' A unique folder per run ending in "/", since the file paths below are built by appending
        ' the name directly.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "shopdata-log-" & Guid.NewGuid().ToString("N")) & "/"
        IO.Directory.CreateDirectory(folder)
        ' Points the Mandant's log folder setting at the new folder.
        Sql(Mandant, $"UPDATE KHKMandanten SET Wert='{folder}' WHERE Eigenschaft=71067")

        Run("StartTextinFile", "Protokoll.txt")
        Run("TextinFile", "Artikel A1 übertragen", "Protokoll.txt")
        Run("EndeFehlerprotokoll")

        ' Start writes a header and a dashed rule, each text is followed by another rule, and
        ' lines end in \n only.
        Assert.Matches("^Start: .*\n-+\nArtikel A1 übertragen\n-+\n$", IO.File.ReadAllText(folder & "Protokoll.txt"))
        ' The error log goes to its own fixed file name in the same folder.
        Assert.StartsWith("Ende: ", IO.File.ReadAllText(folder & "Fehler_ShopUpload.txt"))
    End Sub

    <Fact>
    Public Sub LicenceChecksRefuseWithoutTheLicenceService()
        ' The shared flags are set first so the test can show that the failed licence calls leave
        ' them as they were.
        ShopwareConnector.bLager = 1
        ShopwareConnector.bBestellstatus = 0

        Run("Berechtigungen", "123456789", "5.2.1")
        Run("Lizenz_abrufen", "123456789", "5.2.1")
        Assert.Equal({"Falsche Lizenzinformationen!", "Es ist ein Fehler beim Lizenzabruf aufgetreten!"}, Boxes.Seen)
        ' Without a licence answer, the check ends in an InvalidCastException rather than a box.
        Assert.Throws(Of InvalidCastException)(Sub() Run("Lizenz_pruefen", "123456789", "5.2.1"))
        Assert.Equal("", Run("ServerDate"))

        Assert.Equal({1, 0}, {ShopwareConnector.bLager, ShopwareConnector.bBestellstatus})
        ' No licence group description is stored after the failed calls.
        Assert.Equal("", Lookup.GetString("Bezeichnung", "KHKGruppen", "Typ=50100 AND Gruppe='Lizenz'"))
    End Sub

    <Fact>
    Public Sub MailLinkFindsNoOpenerUnderMono()
        ' SendMail hands a mail link to the system to open; under Mono no program is found, and
        ' the Win32Exception leaves the call.
        Dim ex = Assert.Throws(Of ComponentModel.Win32Exception)(Sub() Run("SendMail", "info@example.org", "Anfrage", "Hallo"))
        Assert.Equal("Cannot find the specified file", ex.Message)
    End Sub
End Class
