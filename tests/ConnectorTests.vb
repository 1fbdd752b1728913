Imports Meltedor.ShopwareConnector
Imports Newtonsoft.Json.Linq
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine

''' <summary>
''' The tests drive the connector either through the host by type name or as a directly built
''' object. They seed the gateway's store through Admin and read the results back from the Mandant's
''' tables, which are not cleared between tests.
''' </summary>
Public Class ConnectorTests
    Private Shared ReadOnly Mandant As Mandant = FreshMandant("connector")
    Private ReadOnly Lookup As New GenericDataLookup(Mandant.MainDevice)

    ''' <summary>
    ''' Posts json to the admin collection and returns the first entry of the response's data array,
    ''' which is the id the store gave the new item.
    ''' </summary>
    Private Shared Function Seed(collection As String, json As String) As Integer
        Return CInt(JObject.Parse(Admin("/admin/" & collection, json))("data")(0))
    End Function

    ''' <summary>
    ''' Each call builds a new connector and binds it to the test Mandant with InitMandantNET before
    ''' returning it.
    ''' </summary>
    Private Shared Function Connector() As ShopwareConnector
        Dim c As New ShopwareConnector
        c.InitMandantNET(Mandant)
        Return c
    End Function

    ''' <summary>
    ''' Lists the whole collection and takes the last item with that name. Last throws when nothing
    ''' matches, which fails the test.
    ''' </summary>
    Private Shared Function ShopItem(collection As String, name As String) As JObject
        Return JArray.Parse(Admin("/admin/" & collection)).OfType(Of JObject).Last(Function(o) CStr(o("name")) = name)
    End Function

    <Fact>
    Public Sub HostCreatesSupplierInShopAndTable()
        ' A six-character random suffix keeps the name unique, because the supplier is looked up
        ' by name afterwards.
        Dim name = "Nordwerk " & Guid.NewGuid().ToString("N").Substring(0, 6)

        Host.Invoke(Mandant, "Meltedor.ShopwareConnector.ShopwareConnector", "CreateSupplier", {name, "http://nordwerk.example"})

        Dim id = CInt(ShopItem("suppliers", name)("id"))
        Assert.Equal(name, Lookup.GetString("Name", "jaldetoWebshopHersteller", "Mandant=1 AND HerstellerID=" & id))
    End Sub

    <Fact>
    Public Sub ImportSuppliersUpdatesKnownAndAddsNew()
        Dim known = Seed("manufacturers", "{""name"":""Südwerk"",""link"":""http://sued.example""}")
        Dim added = Seed("manufacturers", "{""name"":""Westwerk""}")
        ' Only the first supplier has a local row, with name Alt, account 70001, matchcode ALT and
        ' an empty link.
        Sql(Mandant, "INSERT INTO jaldetoWebshopHersteller(HerstellerID,Name,Mandant,Kto,Matchcode,Link) VALUES(" & known & ",'Alt',1,'70001','ALT','')")

        Using dialogs As New Dialogs
            Connector().ImportSupplier()
            Assert.Empty(dialogs.Seen)
        End Using

        ' Name and link are taken from the shop, while the local account 70001 is kept.
        Assert.Equal("Südwerk|70001|http://sued.example", Lookup.GetString("Name || '|' || Kto || '|' || Link", "jaldetoWebshopHersteller", "HerstellerID=" & known))
        ' The supplier without a local row is inserted with its name as matchcode.
        Assert.Equal("Westwerk", Lookup.GetString("Matchcode", "jaldetoWebshopHersteller", "HerstellerID=" & added))
    End Sub

    <Fact>
    Public Sub ImportPropertiesTakesGroupsAndArticleValues()
        Dim groupId = Seed("propertyGroups", "{""name"":""Material"",""position"":""2"",""comparable"":""1"",""sortmode"":""3""}")
        Dim articleId = Seed("articles", "{""name"":""Tisch"",""mainDetail"":{""number"":""T-1""},""filterGroupId"":""" & groupId & """,""propertyValues"":[{""option"":{""name"":""Holz"",""filterable"":""1""},""value"":""Eiche""}]}")
        Sql(Mandant, "INSERT INTO jaldetoWebshopArtikel(Mandant,WebshopID,Artikelnummer,ShopwareID) VALUES(1,1,'T-1'," & articleId & ")")

        Using dialogs As New Dialogs
            Connector().ImportProperties(1)
            Assert.Empty(dialogs.Seen)
        End Using

        ' The shop's "1" flag is stored as -1, position and sortmode keep their numbers, and
        ' imShop is set to -1.
        Assert.Equal("Material|2|-1|3|-1", Lookup.GetString("name || '|' || position || '|' || comparable || '|' || sortmode || '|' || imShop", "jaldetoWebshopArtikelEigenschaftenSets", "ID=" & groupId))
        Assert.Equal(groupId, Lookup.GetInt32("ArtikeleigenschaftSetID", "jaldetoWebshopArtikel", "Artikelnummer='T-1'"))
        Assert.Equal("Holz|1|Eiche", Lookup.GetString("options || '|' || filterable || '|' || value", "jaldetoWebshopArtikelEigenschaftenOptionsValues", "SetID=" & groupId & " AND Artikelnummer='T-1'"))
    End Sub

    <Fact>
    Public Sub UpdateInstockSendsStockAndStampsUpload()
        Dim articleId = Seed("articles", "{""name"":""Lampe"",""mainDetail"":{""number"":""L-1"",""inStock"":0}}")
        Sql(Mandant, "INSERT INTO KHKArtikel(Mandant,Artikelnummer) VALUES(1,'L-1'); INSERT INTO KHKArtikelVarianten(Mandant,Artikelnummer,AuspraegungID,Lagerbestand) VALUES(1,'L-1',0,12);" &
             "INSERT INTO KHKLagerplatzbestaende(Mandant,PlatzID,Artikelnummer,Bestand) VALUES(1,1,'L-1',7);" &
             "INSERT INTO jaldetoWebshopArtikel(Mandant,WebshopID,Artikelnummer,ShopwareID) VALUES(1,1,'L-1'," & articleId & ")")

        Using dialogs As New Dialogs
            ' The variant stock is 12 and storage place 1 holds 7. With these arguments the shop
            ' receives 7, the place stock.
            Connector().UpdateInstock(1, 1, False)
            Assert.Equal({"Die Lagerbestände wurden aktualisiert!"}, dialogs.Seen)
        End Using

        Assert.Equal(7, CInt(ShopItem("articles", "Lampe")("mainDetail")("inStock")))
        ' Uploaddatum of shop 1 is stamped with today's date.
        Assert.Equal(Date.Today, Lookup.GetDateTime("Uploaddatum", "jaldetoWebshop", "WebshopID=1").Date)
    End Sub

    <Fact>
    Public Sub ServiceSettingsSavesTheEditedRows()
        Sql(Mandant, "INSERT INTO jaldetoWebshopService VALUES (1,'Lagerbestände','07:00 Uhr','20:00 Uhr',10,3,0),(2,'UpdateArtikel','22:00 Uhr',NULL,NULL,3,-1)")
        ' The callback runs once on a pool thread one second after the timer starts, while
        ' ServiceSettings is running. It finds the single open settings form, and BeginInvoke
        ' moves the grid edits and the click onto the form's own thread.
        Dim edit As Threading.TimerCallback = Sub(state)
                                                  Dim f = Windows.Forms.Application.OpenForms.OfType(Of frmServiceSettings).Single()
                                                  f.BeginInvoke(Sub()
                                                                    Dim rows = CType(f.Controls.OfType(Of Windows.Forms.DataGridView).Single().DataSource, Data.DataTable).Rows
                                                                    rows(0)("TimerMinuten") = 15
                                                                    rows(1)("Aktiv") = False
                                                                    ' Clicking the form's only button saves the rows and
                                                                    ' brings up the confirmation asserted below.
                                                                    f.Controls.OfType(Of Windows.Forms.Button).Single().PerformClick()
                                                                End Sub)
                                              End Sub

        Using dialogs As New Dialogs, timer As New Threading.Timer(edit, Nothing, 1000, Threading.Timeout.Infinite)
            Connector().ServiceSettings()
            Assert.Equal({"Die Diensteinstellungen wurden gespeichert!"}, dialogs.Seen)
        End Using

        ' Row one now holds 15 minutes with Aktiv 0. Row two has an empty TimerMinuten and Aktiv
        ' 0, which came from False.
        Assert.Equal("15|0;|0", Lookup.GetString("string_agg(coalesce(TimerMinuten::text,'') || '|' || Aktiv, ';' ORDER BY Index)", "jaldetoWebshopService"))
    End Sub
End Class
