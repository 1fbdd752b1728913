Imports Meltedor.Shopware.DCM
Imports Newtonsoft.Json.Linq
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Shared.Customizing
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports Connector = Meltedor.ShopwareConnector.ShopwareConnector

''' <summary>The DCM callback as the host raises it after a save: a shop with article A100 (variant
''' A100_3) and order 701 (detail 7011 for A100_3, 7012 for the shipping), and the permission flags a
''' licence would give; the licence check itself still refuses.</summary>
Public Class DcmTests
    Implements IDisposable
    ''' <summary>
    ''' The Mandant is built once per class. The constructor resets the per-test tables but keeps
    ''' the rows seeded here.
    ''' </summary>
    Private Shared ReadOnly Mandant As Mandant = Prepared()
    Private ReadOnly Lookup As New GenericDataLookup(Mandant.MainDevice)
    Private Const Refused As String = "Falsche Lizenzinformationen!"

    Private Shared Function Prepared() As Mandant
        Dim m = FreshMandant("dcm")
        For Each statement In {"INSERT INTO KHKArtikel(Mandant,Artikelnummer) VALUES (1,'A100')",
                               "INSERT INTO KHKArtikelVarianten(Mandant,Artikelnummer,AuspraegungID,Lagerbestand) VALUES (1,'A100',3,12)",
                               "INSERT INTO jaldetoWebshopArtikel(Mandant,WebshopID,Artikelnummer,ShopwareID) VALUES (1,1,'A100',501)",
                               "INSERT INTO jaldetoWebshopBelege(Mandant,ID,OrderID,payment_description) VALUES (1,30001,701,'Vorkasse')",
                               "INSERT INTO jaldetoWebshopBelegePositionen(Mandant,ID,DetailID,Bestellnummer,AuspraegungID) VALUES (1,30001,7011,'A100',3),(1,30001,7012,'SHIPPING',0)",
                               "INSERT INTO KHKEKBelegarten(Kennzeichen,Disposition) VALUES ('EBE',-1),('EAN',0)",
                               "INSERT INTO KHKVKBelegarten(Kennzeichen,GGBestellt,GGGeliefert,GGBerechnet,GGBerechnetWirkung,Disposition,FibuUebergabe) VALUES ('VSR',0,-1,-1,1,-1,-1),('VVA',-1,0,0,0,0,0)",
                               "INSERT INTO KHKKontokorrent(Mandant,Kto,Adresse) VALUES (1,'D10000',5)",
                               "INSERT INTO KHKSteuertabelle(Steuercode,Steuersatz) VALUES (3,19)",
                               "INSERT INTO jaldetoWebshopZahlungsabgleich(ZahlungsartWebshop,Sachkonto) VALUES ('Vorkasse','1200')"}
            ' Statements go straight to m's connection because the shared Mandant field is still
            ' Nothing while Prepared runs.
            m.MainDevice.GenericConnection.ExecuteNonQuery(statement)
        Next
        Return m
    End Function

    ''' <summary>Each test starts without documents, stock postings and bookings, with the shop's article
    ''' and order fresh and the DCM settings: stock per variant, forecast stock, order state sync.</summary>
    Public Sub New()
        ' Posting the article and order again after the reset gives every test stock 0 and details
        ' with no shipped value or status, so assertions see only what the raised event sent.
        Admin("/admin/reset", "{}")
        Admin("/admin/articles", "{'id':501,'mainDetail':{'number':'A100','inStock':0},'details':[{'id':502,'number':'A100_3','inStock':0}]}")
        Admin("/admin/orders", "{'id':701,'number':'30001','details':[{'id':7011,'articleNumber':'A100_3'},{'id':7012,'articleNumber':'SHIPPING'}]}")
        For Each table In {"KHKEKBelege", "KHKEKBelegePositionen", "KHKVKBelege", "KHKVKBelegePositionen", "KHKVKVorgaengePositionen", "KHKVKBelegePositionenSerienNr",
                           "KHKLagerplatzbestaende", "KHKLagerplatzbuchungen", "KHKBuchungsjournal", "KHKBuchungssitzungen"}
            Sql(Mandant, "DELETE FROM " & table)
        Next
        ' The settings the tests change are deleted first, so one test's Settings call cannot
        ' carry into the next. Then the three common ones are set.
        Sql(Mandant, "DELETE FROM KHKMandanten WHERE Eigenschaft IN (71092,71096,71097,71101,71130,71135,71360,71365) OR Eigenschaft BETWEEN 73010 AND 73016")
        Settings(Mandant, 71096, "-2", 71135, "-1", 71097, "-1")
        ' These are shared fields of the connector. Dispose puts them back to 0 so other tests
        ' start from that state.
        Connector.bLager = 1
        Connector.bBestellstatus = 1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connector.bLager = 0
        Connector.bBestellstatus = 0
    End Sub

    ''' <summary>
    ''' Raises the event through the host and requires the handler to return True and to show
    ''' exactly dialogTexts in that order. It then returns the store's state. Each licence check the
    ''' path reaches adds one Refused.
    ''' </summary>
    Private Function Raise(eventName As String, key As Integer, ParamArray dialogTexts() As String) As JObject
        Using dialogs As New Dialogs
            Assert.True(Host.Dcm(Mandant, eventName, key))
            Assert.Equal(dialogTexts, dialogs.Seen)
        End Using
        Return JObject.Parse(Admin("/admin/store"))
    End Function

    ''' <summary>
    ''' The path is the string in property 71067 followed directly by the file name, with no
    ''' separator added.
    ''' </summary>
    Private Function LogText(file As String) As String
        Return IO.File.ReadAllText(CStr(Mandant.PropertyManager.GetValue(71067)) & file)
    End Function

    <Fact>
    Public Sub PurchaseDocumentSendsTheStockOfItsVariant()
        Sql(Mandant, "INSERT INTO KHKEKBelege(Mandant,BelID,Belegkennzeichen) VALUES (1,1,'EBE')")
        Sql(Mandant, "INSERT INTO KHKEKBelegePositionen(Mandant,BelID,Position,Positionstyp,Artikelnummer,AuspraegungID,Menge) VALUES (1,1,1,1,'A100',3,5)")

        Dim store = Raise("EKBelegSave", 1, Refused)

        ' The variant detail gets 12, the stored variant stock, not 12 plus the 5 on the document
        ' line.
        Assert.Equal(12, CInt(store.SelectToken("articles[0].details[0].inStock")))
        Assert.Contains("Belegnummer: EBE-000001", LogText("DCM_EK.txt"))
    End Sub

    <Fact>
    Public Sub DebugModeShowsTheStepsAsDialogs()
        ' With 71092 at -1 the handler shows its steps as dialogs, which appear in order before
        ' the refusal.
        Settings(Mandant, 71092, "-1")
        Sql(Mandant, "INSERT INTO KHKEKBelege(Mandant,BelID,Belegkennzeichen) VALUES (1,1,'EBE')")

        Raise("EKBelegSave", 1, "Entry Shopware DCM", "Entry UpdateInstock Shopware DCM", "UpdateInstock Try Shopware DCM", Refused)
    End Sub

    <Fact>
    Public Sub SalesDocumentSendsDeliveryAndStockAndBooksThePayment()
        ' 71101 names the document column that holds the tracking code, so TRK-1 is read from
        ' USER_Trackingcode.
        Settings(Mandant, 71101, "USER_Trackingcode", 71365, "-1", 71360, "-1", 73016, "3")
        Sql(Mandant, "INSERT INTO KHKVKBelege(Mandant,BelID,Belegkennzeichen,Kto,Belegdatum,Periode,Wkz,Bruttobetrag,USER_jaldetoWebshopBestellID,USER_Trackingcode,Zahlungskond) VALUES (1,1,'VSR','D10000','2024-05-24',2024,'EUR',119,30001,'TRK-1','V14')")
        Sql(Mandant, "INSERT INTO KHKVKVorgaengePositionen(Mandant,VorPosID,Artikelnummer,AuspraegungID,GGBestellt,GGGeliefert) VALUES (1,11,'A100',3,2,2)")
        Sql(Mandant, "INSERT INTO KHKVKBelegePositionen(Mandant,BelPosID,BelID,VorPosID,Position,Positionstyp,Artikelnummer,AuspraegungID,Menge,Steuercode) VALUES (1,10,1,11,1,1,'A100',3,2,3)")
        Sql(Mandant, "INSERT INTO KHKVKBelegePositionenSerienNr VALUES (1,10,'S1'),(1,10,'S2')")

        ' This path reaches four licence checks, each showing Refused.
        Dim store = Raise("VKBelegSave", 1, Refused, Refused, Refused, Refused)

        Dim order = store.SelectToken("orders[0]")
        ' The order gets status 7 and the tracking code. Detail 7011 gets shipped 1 and its two
        ' serial numbers joined by a semicolon in attribute6.
        Assert.Equal("7|TRK-1|1|S1;S2", String.Join("|", order("orderStatusId"), order("trackingCode"), order("details")(0)("shipped"), order("details")(0)("attribute")("attribute6")))
        Assert.Null(order("details")(1)("shipped"))
        Assert.Equal(12, CInt(store.SelectToken("articles[0].details[0].inStock")))
        ' The booking puts D10000 with address 5 on KontoSoll and 1200 on KontoHaben, the account
        ' matched to the order's payment description Vorkasse. The amount is -119.0000, the
        ' negated gross amount, and the document number is VSR-000001.
        Assert.Equal("D10000|5|1200|-119.0000|Ausgleich Shopware | Vorkasse|VSR-000001", Lookup.GetString("KontoSoll || '|' || AdressHandle || '|' || KontoHaben || '|' || BuchungsBetrag || '|' || BuchungsText || '|' || BelegNummer", "KHKBuchungsjournal"))
    End Sub

    <Fact>
    Public Sub CancelledSalesDocumentSetsState4()
        Sql(Mandant, "INSERT INTO KHKVKBelege(Mandant,BelID,Belegkennzeichen,USER_jaldetoWebshopBestellID,USER_jaldetoWebshopStatusStorno) VALUES (1,1,'VVA',30001,-1)")

        Dim store = Raise("VKBelegSave", 1, Refused, Refused)

        Assert.Equal(4, CInt(store.SelectToken("orders[0].orderStatusId")))

        ' Saved through the proxy, the document takes the same path.
        Admin("/admin/orders", "{'id':701,'number':'30001'}")
        ' The store order was reposted without a state just before this, so the 4 read at the end
        ' comes from this second path, which raises the entry with the proxy's after-save context
        ' for the loaded document.
        Dim beleg As New Beleg(Mandant, Sagede.OfficeLine.Wawi.Tools.Erfassungsart.fWDisposition)
        beleg.Load(1)
        Using dialogs As New Dialogs
            Assert.True(New DCM().Entry(New Sagede.OfficeLine.Wawi.BelegProxyEngine.DcmContextBelegProxyAfterSave(Mandant, DcmDefinitionManager.DcmListId.VKBelegSave, beleg)))
            Assert.Equal({Refused, Refused}, dialogs.Seen)
        End Using
        Assert.Equal(4, CInt(JObject.Parse(Admin("/admin/store")).SelectToken("orders[0].orderStatusId")))
    End Sub

    <Fact>
    Public Sub StockPostingSendsTheStockOfTheChosenPlaces()
        ' Place 5 is chosen, and 71135 is switched to 0 for this test only.
        Settings(Mandant, 71130, "5")
        Sql(Mandant, "UPDATE KHKMandanten SET Wert='0' WHERE Eigenschaft=71135")
        Sql(Mandant, "INSERT INTO KHKLagerplatzbestaende(Mandant,PlatzID,Artikelnummer,AuspraegungID,Bestand) VALUES (1,5,'A100',3,7),(1,6,'A100',3,4)")
        Sql(Mandant, "INSERT INTO KHKLagerplatzbuchungen(Mandant,BuchungsHandle,PlatzID,Artikelnummer,AuspraegungID,Menge) VALUES (1,9,5,'A100',3,7)")

        Dim store = Raise("LagerbuchungSaveDirect", 9, Refused)

        ' Only place 5 counts: the result is 7, not 11 for both places or the variant's 12.
        Assert.Equal(7, CInt(store.SelectToken("articles[0].details[0].inStock")))
        Assert.Contains("Lagerplatzbuchung: 9", LogText("DCM_Lager.txt"))
    End Sub

    <Fact>
    Public Sub GetStateMapsTheHighestPropertyHoldingTheValue()
        ' Value 3 is held by 73012 and 73016, VST by 73013, and 1 by 73010 in year 2024.
        Settings(Mandant, 73012, "3", 73016, "3", 73013, "VST")
        Sql(Mandant, "INSERT INTO KHKMandanten(Mandant,Jahr,Eigenschaft,Wert) VALUES (1,2024,73010,'1')")
        Sql(Mandant, "INSERT INTO KHKEKBelege(Mandant,BelID,Belegkennzeichen) VALUES (1,1,'EAN')")
        Dim beleg As New Beleg(Mandant, Sagede.OfficeLine.Wawi.Tools.Erfassungsart.fWDisposition) With {.Einkauf = True}
        beleg.Load(1)
        Dim callback As New DCM
        ' Entry runs on a purchase document of this Mandant before GetState is called. Its result
        ' is not checked.
        callback.Entry(New DcmContextBeleg(Mandant, DcmDefinitionManager.DcmListId.EKBelegSave, beleg))

        ' "3" maps through the higher of its two properties, 73016, to StateKomplettAusgeliefert.
        ' "VST" gives StateStorniert and "1" gives StateOhne.
        Assert.Equal({DCM.State.StateKomplettAusgeliefert, DCM.State.StateStorniert, DCM.State.StateOhne}, {callback.GetState("3"), callback.GetState("VST"), callback.GetState("1")})
    End Sub

    <Fact>
    Public Sub UpdateStringsJoinTheDetailsUnderTheirKeys()
        Dim callback As New DCM
        ' With an empty prefix the first call gives a bare object, and each later call appends a
        ' comma and the entry keyed by its index. Here 41 gets shipped 1 and 42 gets shipped 0.
        Dim shipped = callback.GetUpdateString(callback.GetUpdateString("", 41, True, 0, 1), 42, False, 1, 1)
        ' With index and count both 2, entry 43 is written with its id only.
        Assert.Equal("{""id"":41,""shipped"":1},""1"":{""id"":42,""shipped"":0},""2"":{""id"":43}", callback.GetUpdateString(shipped, 43, True, 2, 2))
        ' The serial variant puts the text into attribute6, and an empty text leaves entry 12 with
        ' its id only.
        Assert.Equal("{""id"":11,""attribute"":{""attribute6"":""A1;B2""}},""1"":{""id"":12}", callback.GetUpdateStringSerienNr(callback.GetUpdateStringSerienNr("", 11, "A1;B2", 0, 1), 12, "", 1, 2))
    End Sub
End Class
