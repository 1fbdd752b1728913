Imports Meltedor.ShopwareConnector
Imports Newtonsoft.Json.Linq
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine

Public Class OrderTests
    Private Const Connector As String = "Meltedor.ShopwareConnector.ShopwareConnector"
    ''' <summary>
    ''' Created once by Prepared and shared by every test in the class. The constructor clears its
    ''' order, document and setting rows, but the articles, accounts and document types seeded by
    ''' Prepared stay for all tests.
    ''' </summary>
    Private Shared ReadOnly Mandant As Mandant = Prepared()
    ''' <summary>
    ''' This instance field reads the shared Mandant, so that field must already be set when each
    ''' test instance is built.
    ''' </summary>
    Private ReadOnly Lookup As New GenericDataLookup(Mandant.MainDevice)

    ''' <summary>
    ''' Seeds the rows that no test deletes. It adds articles A100 and A200, accounts D10000 and
    ''' D20000, document types VVA and VSL, and a link from both articles to webshop 1. The
    ''' constructor's table list leaves these tables alone.
    ''' </summary>
    Private Shared Function Prepared() As Mandant
        Dim m = FreshMandant("orders")
        For Each statement In {"INSERT INTO KHKArtikel(Mandant,Artikelnummer,Bezeichnung1) VALUES (1,'A100','Tasse'),(1,'A200','Teller')",
                          "INSERT INTO KHKKontokorrent(Mandant,Kto) VALUES (1,'D10000'),(1,'D20000')",
                          "INSERT INTO KHKVKBelegarten VALUES ('VVA','Auftrag',4000,-1,0,0),('VSL','Lieferschein',4000,0,-1,0)",
                          "INSERT INTO jaldetoWebshopArtikel(Mandant,WebshopID,Artikelnummer) VALUES (1,1,'A100'),(1,1,'A200')"}
            m.MainDevice.GenericConnection.ExecuteNonQuery(statement)
        Next
        Return m
    End Function

    ' Each test starts with an empty shop and no orders, documents or order settings.
    Public Sub New()
        Admin("/admin/reset", "{}")
        jaldeto.Shopware80.ShopwareFunctions._Mandant = Nothing ' keeps the first Mandant of a process: one Office Line Mandant per process
        For Each table In {"jaldetoWebshopBelege", "jaldetoWebshopBelegePositionen", "jaldetoWebshopBelegeService", "jaldetoWebshopKunden", "jaldetoWebshopDummykunden",
                           "jaldetoWebshopPayPalPlus", "KHKVKBelege", "KHKVKBelegePositionen", "KHKVKVorgaengePositionen", "KHKVKBelegePositionenSerienNr"}
            Sql(Mandant, "DELETE FROM " & table)
        Next
        ' Each property number a test below passes to Settings is either in this list or in the
        ' 73010 to 73016 range. So no setting from one test carries into the next.
        Sql(Mandant, "DELETE FROM KHKMandanten WHERE Eigenschaft IN (71101,71121,71122,71136,71137,71360,71365,72200,72201,72202,72203,72204) OR Eigenschaft BETWEEN 73010 AND 73016")
    End Sub

    ''' <summary>
    ''' Sends the method name and arguments to Host.Invoke for the connector type named in
    ''' Connector, always on the shared Mandant. It returns whatever that call returns.
    ''' </summary>
    Private Shared Function Run(method As String, ParamArray args() As Object) As Object
        Return Host.Invoke(Mandant, Connector, method, args)
    End Function

    ''' <summary>Puts an open order into the shop: positions A100 x2 (detail id*10+1) and A200 x1 (id*10+2).</summary>
    Private Shared Function PutOrder(id As Integer, number As Integer, Optional company As String = "", Optional change As Action(Of JObject) = Nothing) As JObject
        ' The defaults add up: 2 x 19.95 + 15.10 = 55.00, plus 4.90 shipping, gives the
        ' invoiceAmount of 59.90. The billing zipCode has only four digits, and
        ' ReadOrdersImportsEveryOpenOrder expects it stored as 01067.
        Dim o = JObject.Parse("{'orderTime':'2024-05-24 10:15:00','currency':'EUR','invoiceAmount':'59.90','customerId':77,'paymentId':5,'transactionId':'','invoiceShipping':'4.90','trackingCode':'',
            'billing':{'company':'','salutation':'mr','firstName':'Max','lastName':'Muster','street':'Hauptstr. 1','zipCode':'1067','city':'Dresden','country':{'name':'Deutschland'},'additionalAddressLine1':'','additionalAddressLine2':'','vatId':'','phone':'','stateId':0,'countryId':2},
            'shipping':{'company':'','salutation':'ms','firstName':'Erika','lastName':'Muster','street':'Nebenstr. 2','zipCode':'01069','city':'Dresden','country':{'name':'Deutschland'},'additionalAddressLine1':'','additionalAddressLine2':'','stateId':0,'countryId':2},
            'customer':{'email':'max@example.org','groupKey':'EK','birthday':'1980-05-17'},'customerComment':'','payment':{'description':'Rechnung'},'languageSubShop':{'locale':{'id':1}},
            'shop':{'name':'Hauptshop'},'attribute':{'attribute1':'','attribute2':''},'dispatch':{'name':'DHL'},
            'details':[{'articleName':'Tasse','articleNumber':'A100','mode':0,'price':'19.95','quantity':2,'attribute':{'attribute1':'','attribute2':'','attribute3':''}},
                       {'articleName':'Teller','articleNumber':'A200','mode':0,'price':'15.10','quantity':1,'attribute':{'attribute1':'','attribute2':'','attribute3':''}}]}")
        o("id") = id
        o("number") = number
        o("billing")("company") = company
        ' Detail ids follow id*10+1 and id*10+2, so order 607 gets 6071 and 6072. The
        ' SetPosShipped and SetPosSerienNr payloads address those ids, and Imported writes the
        ' same ids as DetailID.
        o("details")(0)("id") = id * 10 + 1
        o("details")(1)("id") = id * 10 + 2
        ' The hook runs after all defaults are set and before the order is posted. It can
        ' therefore override any field, including id, number or a detail's article number.
        change?.Invoke(o)
        Admin("/admin/orders", o.ToString())
        Return o
    End Function

    ''' <summary>What the action appends to a file in the log folder (property 71067).</summary>
    Private Shared Function Appended(name As String, action As Action) As String
        Dim file = IO.Path.Combine(CStr(Mandant.PropertyManager.GetValue(71067)), name)
        ' Remembers the file's length before the action so only the newly written text is
        ' returned, and uses 0 if the file does not exist yet. If the action writes nothing and
        ' the file was missing, ReadAllText below throws.
        Dim before = If(IO.File.Exists(file), IO.File.ReadAllText(file).Length, 0)
        action()
        Return IO.File.ReadAllText(file).Substring(before)
    End Function

    Private Shared Function ShopOrder(id As Integer) As JObject
        ' Reads every order back from the shop and picks the one with this shop id. First throws
        ' if there is none, which fails the test.
        Return JArray.Parse(Admin("/admin/orders")).OfType(Of JObject).First(Function(o) CInt(o("id")) = id)
    End Function

    ''' <summary>The order as the import leaves it in the add-on's tables.</summary>
    Private Sub Imported(id As Integer, number As Integer)
        ' @p0 is the order number and @p1 the shop id. So ID holds the number (e.g. 30007) and
        ' OrderID holds the shop id (e.g. 607), matching what ReadOrders writes.
        Sql(Mandant, "INSERT INTO jaldetoWebshopBelege(Mandant,ID,OrderID,Erzeugt) VALUES (1,@p0,@p1,0)", number, id)
        ' The DetailID values repeat PutOrder's rule, e.g. 6071 and 6072 for id 607. This lets
        ' later position updates find the shop details.
        Sql(Mandant, "INSERT INTO jaldetoWebshopBelegePositionen(Mandant,ID,DetailID,Position,Bestellnummer,AuspraegungID) VALUES (1,@p0,@p1,1,'A100',0),(1,@p0,@p2,2,'A200',0)", number, id * 10 + 1, id * 10 + 2)
    End Sub

    ''' <summary>An ERP document of the order with positions A100 x2 and A200 x1 (fully delivered).</summary>
    Private Sub Document(belId As Integer, kennzeichen As String, number As Integer, Optional referenz As Integer = 0, Optional storno As Integer = 0)
        ' The tracking code is built from the document id, so document 1002 carries TRK-1002.
        ' UpdateOrdersSendsTheDeliveryOfTheErpDocuments expects that value in the shop.
        Sql(Mandant, "INSERT INTO KHKVKBelege(Mandant,BelID,Belegkennzeichen,Kto,USER_jaldetoWebshopBestellID,ReferenzBelID,USER_jaldetoWebshopStatusStorno,USER_Trackingcode) VALUES (1,@p0,@p1,'D10000',@p2,@p3,@p4,@p5)",
            belId, kennzeichen, number, referenz, storno, "TRK-" & belId)
        ' Process positions are keyed by number*10+1 and +2, e.g. 300121 for order 30012. ON
        ' CONFLICT DO NOTHING lets a second document of the same order, such as a delivery note
        ' referencing it, reuse those positions instead of failing.
        Sql(Mandant, "INSERT INTO KHKVKVorgaengePositionen(Mandant,VorPosID,Artikelnummer,GGBestellt,GGGeliefert) VALUES (1,@p0,'A100',2,2),(1,@p1,'A200',1,1) ON CONFLICT DO NOTHING", number * 10 + 1, number * 10 + 2)
        ' Document positions get BelPosID belId*10 for A100 and belId*10+1 for A200. @p4 fills the
        ' second row out of parameter order. For document 1002 this gives 10020, the position the
        ' serial numbers are attached to.
        Sql(Mandant, "INSERT INTO KHKVKBelegePositionen(Mandant,BelPosID,BelID,VorPosID,Position,Positionstyp,Artikelnummer,Menge) VALUES (1,@p0,@p1,@p2,1,1,'A100',2),(1,@p4,@p1,@p3,2,1,'A200',1)",
            belId * 10, belId, number * 10 + 1, number * 10 + 2, belId * 10 + 1)
    End Sub

    <Fact>
    Public Sub ReadOrdersImportsEveryOpenOrder()
        Settings(Mandant, 73010, "1", 71121, "-1", 71122, "D10000", 72200, "-1")
        ' Adds a PayPal Plus payment instruction to order 30001 only, so just that order should
        ' gain a jaldetoWebshopPayPalPlus row.
        PutOrder(601, 30001, change:=Sub(o) o("paypalPlusPaymentInstruction") = JObject.Parse("{'reference_number':'PP-1','instruction_type':'PAY_UPON_INVOICE','bank_name':'Bank','account_holder_name':'PayPal','international_bank_account_number':'DE12','bank_identifier_code':'BIC1','amount_value':'59.90','amount_currency':'EUR','payment_due_date':'2024-06-24'}"))
        PutOrder(602, 30002)

        Using New Dialogs
            Run("ReadOrders")
        End Using

        ' The expected text shows the import turning mr into Herr and ms into Frau, padding the
        ' four-digit zip to 01067, and taking payment_description from payment.description.
        Assert.Equal("Herr|Muster|01067|Frau Erika|Rechnung", Lookup.GetString("Anrede || '|' || Nachname || '|' || PLZ || '|' || lAnrede || ' ' || lVorname || '|' || payment_description", "jaldetoWebshopBelege", "ID=30001"))
        Assert.Equal("A100 2.0000|A200 1.0000", Lookup.GetString("string_agg(Bestellnummer || ' ' || Menge, '|' ORDER BY Position)", "jaldetoWebshopBelegePositionen", "ID=30001"))
        Assert.Equal(1, Lookup.RowCount("jaldetoWebshopBelege", "ID=30002"))
        Assert.Equal("D10000", Lookup.GetString("Kto", "jaldetoWebshopKunden", "customerid=77"))
        Assert.Equal("PP-1", Lookup.GetString("reference_number", "jaldetoWebshopPayPalPlus", "Ordernumber=30001"))
        ' Both orders are expected to move from the status 0 they were posted with to status 1
        ' once imported.
        Assert.Equal({1, 1}, {CInt(ShopOrder(601)("orderStatusId")), CInt(ShopOrder(602)("orderStatusId"))})
    End Sub

    <Fact>
    Public Sub ReadOrdersWithoutOpenOrdersSaysSo()
        Using dialogs As New Dialogs
            Run("ReadOrders")
            Assert.Equal({"Keine neuen Bestellungen!"}, dialogs.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub OrderWithAFieldOverItsLimitIsRefused()
        Settings(Mandant, 73010, "1")
        ' The company name is 51 characters, one over the 50 named in the expected message. The
        ' order must be refused as a whole.
        PutOrder(603, 30003, New String("F"c, 51))

        Using dialogs As New Dialogs
            Run("ReadOrders")
            Assert.Equal({"Bestellung 30003 konnte nicht importiert werden!" & vbNewLine & vbNewLine & "Das Feld Firma ist größer als 50 Zeichen."}, dialogs.Seen)
        End Using
        ' Nothing is written for the refused order: no order row and no position rows. Its shop
        ' status also stays at 0.
        Assert.Equal(0, Lookup.RowCount("jaldetoWebshopBelege") + Lookup.RowCount("jaldetoWebshopBelegePositionen"))
        Assert.Equal(0, CInt(ShopOrder(603)("orderStatusId")))
    End Sub

    <Fact>
    Public Sub ReadOrdersServiceCreatesTheErpOrder()
        Settings(Mandant, 73010, "1", 71136, "-1", 71137, "D10000")
        PutOrder(604, 30004)
        ' The connector is initialised on the shared Mandant before the service path runs, which
        ' writes to the log folder read by Appended.
        Call New ShopwareConnector().InitMandantNET(Mandant, False)

        Assert.Contains("Anzahl Vorbelege Bestellungen: 1", Appended("Log.log", Sub() Run("ReadOrdersService")))

        Assert.Equal("Max Muster", Lookup.GetString("Vorname || ' ' || Nachname", "jaldetoWebshopBelege", "ID=30004"))
        ' The service path creates an ERP document of type VWA on account D10000. That document
        ' carries the order number in USER_jaldetoWebshopBestellID.
        Dim belId = Lookup.GetInt32("BelID", "KHKVKBelege", "Belegkennzeichen='VWA' AND Kto='D10000' AND USER_jaldetoWebshopBestellID=30004")
        ' Quantities and prices are copied from the shop details: 2 x 19.95 for A100 and 1 x 15.10
        ' for A200.
        Assert.Equal("A100 2.0000 19.9500|A200 1.0000 15.1000", Lookup.GetString("string_agg(Artikelnummer || ' ' || Menge || ' ' || Einzelpreis, '|' ORDER BY Position)", "KHKVKBelegePositionen", "BelID=" & belId))
        Assert.Equal(1, CInt(ShopOrder(604)("orderStatusId")))
    End Sub

    <Fact>
    Public Sub ReadOrdersServiceGoesOnPastAnOrderThatFailsValidation()
        Settings(Mandant, 71136, "-1", 71137, "D10000")
        ' X999 is not among the seeded articles, so order 30013 cannot be validated. Order 30014
        ' is correct.
        PutOrder(613, 30013, change:=Sub(o) o("details")(1)("articleNumber") = "X999")
        PutOrder(614, 30014)
        Call New ShopwareConnector().InitMandantNET(Mandant, False)

        ' The service run is given 60 seconds on a separate task, so a loop that never ends fails
        ' the test instead of blocking the run.
        Assert.True(Task.Run(Sub() Run("ReadOrdersService")).Wait(60000), "ReadOrdersService did not end")

        ' Expected: no ERP document for the failing order, and one for the order after it.
        Assert.Equal({0, 1}, {Lookup.RowCount("KHKVKBelege", "USER_jaldetoWebshopBestellID=30013"), Lookup.RowCount("KHKVKBelege", "USER_jaldetoWebshopBestellID=30014")})
    End Sub

    <Fact>
    Public Sub HighestPropertyWithTheValueGivesTheState()
        ' Two properties hold the same value. The test expects status 5, so the higher property
        ' decides.
        Settings(Mandant, 73011, "1", 73014, "1")
        PutOrder(605, 30005)

        Run("ReadOrdersService")

        Assert.Equal(5, CInt(ShopOrder(605)("orderStatusId")))
    End Sub

    <Fact>
    Public Sub CustomerAlreadyMappedKeepsItsAssignment()
        Settings(Mandant, 71121, "-1", 71122, "D10000")
        ' Customer 77 is already mapped to D20000 and a dummy customer keyed Nord exists. The
        ' order's company Nordwerk GmbH must not change that mapping.
        Sql(Mandant, "INSERT INTO jaldetoWebshopDummykunden(Mandant,Zeichen,Kto) VALUES (1,'Nord','D20000')")
        Sql(Mandant, "INSERT INTO jaldetoWebshopKunden(ID,Mandant,Kto,customerid,Zahlungsart) VALUES (1,1,'D20000',77,5)")
        PutOrder(606, 30006, "Nordwerk GmbH")

        Run("ReadOrdersService")

        Assert.Equal(1, Lookup.RowCount("jaldetoWebshopBelege", "ID=30006"))
        ' string_agg would list every row for customer 77, so a second mapping would show up as
        ' D20000,D10000 or similar. Only the single existing one is accepted.
        Assert.Equal("D20000", Lookup.GetString("string_agg(Kto, ',')", "jaldetoWebshopKunden", "customerid=77"))
    End Sub

    <Fact>
    Public Sub StatusTrackingCodeAndPositionsGoToTheShop()
        PutOrder(607, 30007)
        Imported(607, 30007)

        ' UpdateOrderByID addresses the shop id (607), while the ByOrderNumber calls below address
        ' the order number (30007).
        Run("UpdateOrderByID", 607, 3)
        Assert.Equal(3, CInt(ShopOrder(607)("orderStatusId")))
        Run("UpdateOrderByOrderNumber", 30007, 5, True)
        Run("UpdateOrderTrackingCodeByOrderNumber", 30007, "TRK-1", True)
        ' Sets A100 (6071) as shipped and A200 (6072) as not shipped. The keys under details are
        ' arbitrary, and the ids select the positions.
        Run("SetPosShipped", "{""details"":{""detail"":{""id"":6071,""shipped"":1},""2"":{""id"":6072,""shipped"":0}}}", 607, True)
        Run("SetPosSerienNr", "{""details"":{""detail"":{""id"":6071,""attribute"":{""attribute6"":""S1;S2""}}}}", 607, True)

        Dim order = ShopOrder(607)
        ' The status is 5, not 3, because the later UpdateOrderByOrderNumber call overwrites the
        ' first one.
        Assert.Equal("5|TRK-1|1|0|S1;S2", String.Join("|", order("orderStatusId"), order("trackingCode"), order("details")(0)("shipped"), order("details")(1)("shipped"), order("details")(0)("attribute")("attribute6")))
    End Sub

    <Fact>
    Public Sub UpdateErrorWithDcmGoesToTheTextFile()
        Using dialogs As New Dialogs
            ' Order number 39999 exists neither in the shop nor in the tables. The error text must
            ' go to Fehler_ShopUpload.txt, with no dialog shown.
            Assert.Contains("Die Bestellung wurde nicht aktualisiert!", Appended("Fehler_ShopUpload.txt", Sub() Run("UpdateOrderByOrderNumber", 39999, 5, True)))
            Assert.Empty(dialogs.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub PaymentStatusGoesToTheShopAndComesBack()
        PutOrder(608, 30008)
        Imported(608, 30008)

        Using dialogs As New Dialogs
            ' Each status id sent is expected to come back with its own stored text: 12 gives
            ' Komplett bezahlt, 11 gives partially_paid after UpdatePaymentStatusByOrderID, and 17
            ' gives open after UpdateOpenOrdersPaymentStatus.
            Run("SetPaymentStatus", 12, 608, False)
            Assert.Equal("Komplett bezahlt", Lookup.GetString("paymentstatus", "jaldetoWebshopBelege", "ID=30008"))
            Run("SetPaymentClearedDate", #5/24/2024#, 608)
            Run("SetPaymentStatus", 11, 608, False)
            Assert.True(CBool(Run("UpdatePaymentStatusByOrderID", 608)))
            Assert.Equal("partially_paid", Lookup.GetString("paymentstatus", "jaldetoWebshopBelege", "ID=30008"))
            Run("SetPaymentStatus", 17, 608, False)
            Run("UpdateOpenOrdersPaymentStatus")
            ' Updating all open orders shows exactly one success message, with nothing per order.
            Assert.Equal({"Zahlungsstatus erfolgreich aktualisiert!"}, dialogs.Seen)
        End Using
        Assert.Equal("open", Lookup.GetString("paymentstatus", "jaldetoWebshopBelege", "ID=30008"))
        ' Both the cleared date set earlier and the last status, 17, must have reached the shop
        ' order.
        Assert.Equal("2024-05-24|17", ShopOrder(608)("clearedDate").ToString() & "|" & ShopOrder(608)("paymentStatusId").ToString())
    End Sub

    <Fact>
    Public Sub BillsafeBankDataIsStored()
        ' Points the Billsafe calls at the gateway's /billsafe endpoint with merchant M1 and
        ' licence L1. These match the transaction registered below.
        Settings(Mandant, 72201, Gateway & "/billsafe", 72202, "M1", 72203, "L1", 72204, "Signatur")
        Admin("/admin/billsafe", "{""transactionId"":4713,""merchant_id"":""M1"",""merchant_license"":""L1"",""recipient"":""Billsafe GmbH"",""iban"":""DE02120300000000202051"",""bic"":""BYLADEM1001"",""bankName"":""DKB"",""amount"":""59.90"",""reference"":""BS-4713""}")

        ' Asks for the bank data of transaction 4713 and stores it under order number 30009. The
        ' amount 59.90 comes back in the database as 59.9000.
        Run("SetBillsafe", 30009, 4713)

        Assert.Equal("Billsafe GmbH|DE02120300000000202051|BYLADEM1001|DKB|59.9000|BS-4713", Lookup.GetString("Empfaenger || '|' || IBAN || '|' || BIC || '|' || Bank || '|' || Betrag || '|' || Verwendungszweck", "jaldetoWebshopBillsafe", "WebshopBestellID=30009"))
    End Sub

    <Fact>
    Public Sub UpdateOrdersSendsTheDeliveryOfTheErpDocuments()
        Settings(Mandant, 71101, "USER_Trackingcode", 71360, "-1", 71365, "-1", 73016, "VSL")
        PutOrder(610, 30010)
        Imported(610, 30010)
        Document(1001, "VVA", 30010)
        ' The delivery note 1002 references order document 1001. Both share the process positions
        ' of order 30010, all delivered.
        Document(1002, "VSL", 30010, 1001)
        ' The serial numbers hang on position 10020, which is A100 of delivery note 1002. They are
        ' expected in the shop as S1;S2.
        Sql(Mandant, "INSERT INTO KHKVKBelegePositionenSerienNr VALUES (1,10020,'S1'),(1,10020,'S2')")
        ' A queue row with Updated 0 and Anlage -1 marks document 1002 for UpdateOrders to send.
        Sql(Mandant, "INSERT INTO jaldetoWebshopBelegeService(Mandant,BelID,OrderNo,Updated,Anlage) VALUES (1,1002,30010,0,-1)")

        Run("UpdateOrders")

        Dim order = ShopOrder(610)
        ' Expected: status 7, the delivery note's tracking code TRK-1002, both positions shipped,
        ' and the serial numbers joined with a semicolon.
        Assert.Equal("7|TRK-1002|1|1|S1;S2", String.Join("|", order("orderStatusId"), order("trackingCode"), order("details")(0)("shipped"), order("details")(1)("shipped"), order("details")(0)("attribute")("attribute6")))
        ' After sending, no queue row may still be flagged with Updated or Anlage.
        Assert.Equal(0, Lookup.RowCount("jaldetoWebshopBelegeService", "Updated=-1 OR Anlage=-1"))
    End Sub

    <Fact>
    Public Sub UpdateOrdersSendsAShortFirstLineAsPartialDelivery()
        Settings(Mandant, 71360, "-1", 73015, "6", 73016, "VSL")
        PutOrder(612, 30012)
        Imported(612, 30012)
        Document(1201, "VVA", 30012)
        Document(1202, "VSL", 30012, 1201)
        ' The delivery note now carries only 1 of the 2 A100 ordered.
        Sql(Mandant, "UPDATE KHKVKBelegePositionen SET Menge=1 WHERE BelID=1202 AND Artikelnummer='A100'")
        ' VorPosID 300121 is 30012*10+1, the A100 process position. Its delivered quantity drops
        ' to 1 of 2, making the first line short.
        Sql(Mandant, "UPDATE KHKVKVorgaengePositionen SET GGGeliefert=1 WHERE VorPosID=300121")
        Sql(Mandant, "INSERT INTO jaldetoWebshopBelegeService(Mandant,BelID,OrderNo,Updated,Anlage) VALUES (1,1202,30012,0,-1)")

        Run("UpdateBestellungen")

        Dim order = ShopOrder(612)
        ' Expected: status 6 from property 73015 for a partial delivery, A100 not shipped, and
        ' A200 shipped.
        Assert.Equal("6|0|1", String.Join("|", order("orderStatusId"), order("details")(0)("shipped"), order("details")(1)("shipped")))
    End Sub

    <Fact>
    Public Sub CancelledDocumentSendsStatus4()
        Settings(Mandant, 73011, "2")
        PutOrder(611, 30011)
        Imported(611, 30011)
        ' storno -1 marks order document 1101 as cancelled. It is queued below, and the shop is
        ' expected to get status 4.
        Document(1101, "VVA", 30011, storno:=-1)
        Sql(Mandant, "INSERT INTO jaldetoWebshopBelegeService(Mandant,BelID,OrderNo,Updated,Anlage) VALUES (1,1101,30011,0,-1)")

        Run("UpdateBestellungen")

        Assert.Equal(4, CInt(ShopOrder(611)("orderStatusId")))
    End Sub
End Class
