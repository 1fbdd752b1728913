' The service (Meltedor.ShopwareService) as its users start it, the schedule rules behind its licence check, and each job
' class of Meltedor.ShopwareServiceDLL as the service calls it.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Meltedor.ShopwareService
Imports Meltedor.ShopwareServiceDLL
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine

Public Class ServiceTests
    Private Const Serial = "12345.001"

    ''' <summary>
    ''' Runs plain SQL without parameters on the Mandant's main connection. Support.Sql is used
    ''' where parameters are needed.
    ''' </summary>
    Private Shared Sub Sql(m As Mandant, text As String)
        m.MainDevice.GenericConnection.ExecuteNonQuery(text)
    End Sub

    ''' <summary>
    ''' Returns each service log row as "Event: Message" in LogID order. The tests compare against
    ''' these strings.
    ''' </summary>
    Private Shared Function Log(m As Mandant) As List(Of String)
        Dim rs As New GenericRecordset(m.MainDevice)
        rs.Open("SELECT Event, Message FROM jaldetoWebshopServiceLog ORDER BY LogID")
        Log = New List(Of String)
        Do Until rs.EOF
            Log.Add(rs("Event") & ": " & rs("Message"))
            rs.MoveNext()
        Loop
    End Function

    Private Shared Sub Shell(command As String)
        ' The command is wrapped in double quotes for bash -c and run from Root, so it must
        ' contain no unescaped double quote. A non-zero exit code fails the test.
        Dim p = Process.Start(New ProcessStartInfo("bash", "-c """ & command & """") With {.WorkingDirectory = Root, .UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    ''' <summary>
    ''' Polls the log up to 600 times at 100 ms, about 60 seconds. It returns as soon as a row
    ''' starts with the prefix. Otherwise it returns the last log, so the following assertion shows
    ''' what was written.
    ''' </summary>
    Private Shared Function WaitFor(m As Mandant, row As String) As List(Of String)
        For i = 1 To 600
            WaitFor = Log(m)
            If WaitFor.Any(Function(r) r.StartsWith(row)) Then Return WaitFor
            Threading.Thread.Sleep(100)
        Next
        Return Log(m)
    End Function

    ''' <summary>Shop article with stock 0 and an ERP article T-1 with 7 on location 1.</summary>
    Private Shared Function StockArticle(m As Mandant) As String
        ' The shop article is created with stock 0. Its id is taken from the first bracketed
        ' number in the response and stored as ShopwareID. The ERP side gets stock 7 both on the
        ' variant and on location 1.
        Dim id = Regex.Match(Admin("/admin/articles", "{""name"":""Tasse"",""mainDetail"":{""number"":""T-1"",""inStock"":0},""details"":[]}"), "\[(\d+)\]").Groups(1).Value
        Sql(m, "INSERT INTO KHKArtikel (Mandant, Artikelnummer, Bezeichnung1) VALUES (1, 'T-1', 'Tasse');" &
               "INSERT INTO KHKArtikelVarianten (Mandant, Artikelnummer, AuspraegungID, Lagerbestand) VALUES (1, 'T-1', 0, 7);" &
               "INSERT INTO KHKLagerplatzbestaende (Mandant, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1, 'T-1', 0, 7);" &
               "INSERT INTO jaldetoWebshopArtikel (Mandant, WebshopID, Artikelnummer, ShopwareID) VALUES (1, 1, 'T-1', " & id & ");" &
               "INSERT INTO KHKMandanten (Mandant, Jahr, Eigenschaft, Wert) VALUES (1, 0, 71130, '1')")
        Return id
    End Function

    Private Shared Function ShopStock(id As String) As Integer
        ' Single throws when the id matches no article or several.
        Return Newtonsoft.Json.Linq.JArray.Parse(Admin("/admin/articles")).Single(Function(a) CStr(a("id")) = id)("mainDetail")("inStock")
    End Function

    ''' <summary>One timer pass of a service job (a private Sub of the service) as the timer runs it,
    ''' with the licence flags set by the test: the licence server refuses here.</summary>
    Private Shared Sub Pass(database As String, job As String)
        Dim service = GetType(MeltedorShopwareService), flags = BindingFlags.NonPublic Or BindingFlags.Static
        ' The serial number is present only while the session is created and is removed right
        ' after. It does not stay set for other tests.
        Environment.SetEnvironmentVariable("OFFICELINE_SERIALNUMBER", Serial)
        Dim session As New cMandant(database, Environment.UserName, "", 1)
        Environment.SetEnvironmentVariable("OFFICELINE_SERIALNUMBER", Nothing)
        Dim licence As New cLizenz(session.Mandant)
        ' Sets the licence's private flags directly, so the job runs even though the licence
        ' server refuses.
        For Each flag In {"bLizenzService", "bLizenzLagerbestand", "bLizenzArtikel", "bLizenzBestellungen"}
            GetType(cLizenz).GetField(flag, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(licence, True)
        Next
        service.GetField("oMandant", flags).SetValue(Nothing, session)
        service.GetField("oLizenz", flags).SetValue(Nothing, licence)
        For Each name In {"TimerLager", "TimerArtikel", "TimerBestellungen"}
            ' Inert timers with infinite due time and period and an empty callback replace the
            ' service's timers. The job can use them without scheduling another pass.
            service.GetField(name, flags).SetValue(Nothing, New Threading.Timer(Sub(state) Return, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite))
        Next
        ' Calls the job method directly, once, with False as its only argument.
        service.GetMethod(job, flags).Invoke(Nothing, {False})
    End Sub

    <Fact>
    Public Sub ServiceStartsRefusesTheLicenceAndLogsItsStop()
        Dim m = FreshMandant("svc_start")
        Shell("bash stubs/service-setup.sh svc_start")
        Dim lockFile = "/tmp/svc_start.lock"
        IO.File.Delete(lockFile)
        ' mono-service writes its process id to the lock file, which is deleted first so the kill
        ' below reads this run's id.
        Dim start As New ProcessStartInfo("mono-service", "-l:" & lockFile & " -d:. MeltedorShopwareService.exe") With {.WorkingDirectory = IO.Path.Combine(Root, "Meltedor.ShopwareService/src/bin/Debug"), .UseShellExecute = False}
        start.EnvironmentVariables("OFFICELINE_SERIALNUMBER") = Serial
        Process.Start(start).WaitForExit()

        ' Waits for the first timer row before stopping, so the stop is logged after start-up has
        ' finished.
        Dim rows = WaitFor(m, "Timer: ")
        Shell("kill $(cat " & lockFile & ")")
        rows = WaitFor(m, "Service: End")

        ' Only the last six log rows are compared, in order. Earlier rows from set-up do not
        ' affect the result.
        Assert.Equal({"Lizenz: Falsche Lizenzinformationen", "Service: Start", "Lizenz: Keine Lizenz für Service vorhanden", "Timer: Lager: 1 | Bestellungen: 1 | INIT: 1", "Mandant: INIT Mandant", "Service: End"}, rows.Skip(rows.Count - 6))
        Assert.Equal(4, New GenericDataLookup(m.MainDevice).RowCount("jaldetoWebshopService"))
    End Sub

    <Fact>
    Public Sub StockSyncSendsChangedStock()
        Dim m = FreshMandant("svc_stock")
        Dim id = StockArticle(m)

        ' The first pass sends the ERP stock of 7 to the shop article that holds 0.
        Call New cLagerbestand(m).UpdateLagerbestaende()

        Assert.Equal(7, ShopStock(id))
        Assert.Equal(7D, New GenericDataLookup(m.MainDevice).GetDecimal("Lagerbestand", "tswiWebshopLagerbestand", "Artikelnummer='T-1'"))
        ' The log folder value is joined by plain concatenation, so this expects property 71067 to
        ' end with a path separator.
        Assert.EndsWith("Anzahl Artikel: 1", IO.File.ReadAllLines(m.PropertyManager.GetValue(71067) & "Log.log").Last())

        ' Forecast stock counts an incoming order up to the shipment offset, also with no offset for the sale date.
        Support.Sql(m, "INSERT INTO KHKMandanten (Mandant, Jahr, Eigenschaft, Wert) VALUES (1, 0, 71135, '-1'), (1, 0, 71151, '7') ON CONFLICT (Mandant, Jahr, Eigenschaft) DO UPDATE SET Wert=EXCLUDED.Wert;" &
               "INSERT INTO KHKDispoArtikel (Mandant, Artikelnummer, AuspraegungID, Type, Liefertermin, Menge) VALUES (1, 'T-1', 0, 1, @p0, 5)", Date.Today.AddDays(3))
        Call New cLagerbestand(m).UpdateLagerbestaende()
        Assert.Equal(5, ShopStock(id))
    End Sub

    <Fact>
    Public Sub StockPassRunsOnlyInsideItsTimeWindow()
        Dim m = FreshMandant("svc_window")
        Dim id = StockArticle(m)
        ' A window from 00:00 to 00:00 leaves the job outside its time, and Aktiv -1 keeps the row
        ' enabled.
        Sql(m, "INSERT INTO jaldetoWebshopService (Index, Funktion, ZeitVon, ZeitBis, TimerMinuten, Ruhemodus, Aktiv) VALUES (1, 'Lagerbestände', '00:00 Uhr', '00:00 Uhr', 10, 0, -1)")

        Pass("svc_window", "Lagerbestaende")
        Assert.Equal(0, ShopStock(id))
        ' Outside the window the pass only logs the quiet mode and leaves the shop stock at 0.
        Assert.Contains("Lagerbestand: Ruhemodus außerhalb 00:00 Uhr - 00:00 Uhr", Log(m))

        ' Widening the window to 23:59 covers the current time, so the same pass now sends the
        ' stock of 7.
        Sql(m, "UPDATE jaldetoWebshopService SET ZeitBis='23:59 Uhr' WHERE Index=1")
        Pass("svc_window", "Lagerbestaende")
        Assert.Equal(7, ShopStock(id))
    End Sub

    ''' <summary>The service's timers write and read on one Mandant from several threads at once.</summary>
    <Fact>
    Public Sub CommandsOfSeveralThreadsOnOneMandantAllComplete()
        Dim m = FreshMandant("svc_threads")
        ' One session is shared by all four tasks. Each task writes 25 rows and reads the log
        ' after every write, for 100 rows in total.
        Dim session As New cMandant("svc_threads", Environment.UserName, "", 1)
        Dim workers = Enumerable.Range(1, 4).Select(Function(t) Threading.Tasks.Task.Run(
            Sub()
                For i = 1 To 25
                    session.InsertLog("Thread", t & "/" & i)
                    Log(session.Mandant)
                Next
            End Sub)).ToArray()

        Threading.Tasks.Task.WaitAll(workers)

        Assert.Equal(100, Log(m).Where(Function(r) r.StartsWith("Thread: ")).Count())
    End Sub

    <Fact>
    Public Sub ArticleUpdateRunsOncePerDay()
        Dim m = FreshMandant("svc_daily")
        ' Only the UpdateArtikel row is active: it starts at 00:00 with no end time or interval.
        ' The inactive stock row sits beside it.
        Sql(m, "INSERT INTO jaldetoWebshopService (Index, Funktion, ZeitVon, ZeitBis, TimerMinuten, Ruhemodus, Aktiv) VALUES (1, 'Lagerbestände', '07:00 Uhr', '20:00 Uhr', 10, 3, 0), (2, 'UpdateArtikel', '00:00 Uhr', NULL, NULL, 0, -1)")

        Pass("svc_daily", "UpdateArtikel")
        Pass("svc_daily", "UpdateArtikel")

        ' Two passes on the same day must log exactly one start.
        Assert.Single(Log(m), "UpdateArtikel: Start")
    End Sub

    <Fact>
    Public Sub ArticleJobsSendFlaggedArticlesAndClearTheirFlags()
        Dim m = FreshMandant("svc_articles")
        Admin("/admin/reset", "{}")
        ' Both articles are flagged for insert, A-1 on webshop 1 and A-2 on webshop 40000. Only
        ' A-1 has a category row.
        Sql(m, "INSERT INTO KHKArtikel (Mandant, Artikelnummer, Bezeichnung1, USER_jaldetoWebshopArtikelInsert) VALUES (1, 'A-1', 'Becher', -1), (1, 'A-2', 'Teller', -1);" &
               "INSERT INTO KHKArtikelVarianten (Mandant, Artikelnummer, AuspraegungID) VALUES (1, 'A-1', 0), (1, 'A-2', 0);" &
               "INSERT INTO jaldetoWebshopArtikel (Mandant, WebshopID, Artikelnummer) VALUES (1, 1, 'A-1'), (1, 40000, 'A-2');" &
               "INSERT INTO jaldetoWebshopArtikelNode (Mandant, WebshopID, Artikelnummer, KatID) VALUES (1, 1, 'A-1', 3)")

        Using New Dialogs
            ' The connector's licence update, refused here, writes the licence entry the article calls look for.
            Dim connector As New Meltedor.ShopwareConnector.ShopwareConnector
            connector.InitMandantNET(m)
            connector.Lizenz_abrufen("12345", "7.1.2")
            Call New cArtikel(m).InsertArtikel()
            ' After the insert, A-1 is renamed and flagged for update, so UpdateArtikel sends one
            ' article.
            Sql(m, "UPDATE KHKArtikel SET Bezeichnung1='Kaffeebecher', USER_jaldetoWebshopArtikelUpdate=-1 WHERE Artikelnummer='A-1'")
            Call New cArtikel(m).UpdateArtikel()
        End Using

        Assert.Matches("""name"":""Kaffeebecher"".*""number"":""A-1""", Admin("/admin/articles"))
        Assert.Equal(0, New GenericDataLookup(m.MainDevice).RowCount("KHKArtikel", "USER_jaldetoWebshopArtikelInsert<>0 OR USER_jaldetoWebshopArtikelUpdate<>0"))
        ' The log is expected to count 2 inserted articles and 1 updated one, and all flags are
        ' cleared afterwards.
        Assert.Equal({"InsertArtikel: Anzahl Artikel: 2", "UpdateArtikel: Anzahl Artikel: 1"}, Log(m))
    End Sub

    <Fact>
    Public Sub OrderImportReadsOpenOrders()
        Dim m = FreshMandant("svc_orders")
        Admin("/admin/reset", "{}")
        ' The fragment ends with a comma. Billing appends vatId and phone after it, and shipping
        ' trims the comma to close its object.
        Dim address = """company"":"""",""salutation"":""mr"",""firstName"":""Max"",""lastName"":""Muster"",""street"":""Hauptstr. 1"",""additionalAddressLine1"":"""",""additionalAddressLine2"":"""",""zipCode"":""12345"",""city"":""Berlin"",""country"":{""name"":""Deutschland""},""stateId"":0,"
        Admin("/admin/orders", "{""id"":501,""number"":""20001"",""orderTime"":""2026-12-01 10:00:00"",""currency"":""EUR"",""invoiceAmount"":11.9,""invoiceShipping"":0,""customerId"":7,""paymentId"":4,""transactionId"":"""",""trackingCode"":"""",""customerComment"":""""," &
              """billing"":{" & address & """vatId"":"""",""phone"":""""},""shipping"":{" & address.TrimEnd(","c) & "}," &
              """customer"":{""email"":""max@example.org"",""groupKey"":""EK"",""birthday"":""""},""payment"":{""description"":""Rechnung""},""paymentStatus"":{""name"":""offen""}," &
              """languageSubShop"":{""locale"":{""id"":1}},""shop"":{""name"":""Shop""},""attribute"":{""attribute1"":"""",""attribute2"":""""}," &
              """details"":[{""id"":9001,""mode"":0,""articleName"":""Tasse"",""articleNumber"":""T-1"",""price"":11.9,""quantity"":1,""attribute"":{""attribute1"":"""",""attribute2"":"""",""attribute3"":""""}}]}")

        Call New cBestellungen(m).BestellungenAbrufen()

        ' The order number 20001 is stored as ID and the shop id 501 as OrderID.
        Assert.Equal(1, New GenericDataLookup(m.MainDevice).RowCount("jaldetoWebshopBelege", "ID=20001 AND OrderID=501"))
        Assert.Equal(1, New GenericDataLookup(m.MainDevice).RowCount("jaldetoWebshopBelegePositionen", "ID=20001"))
    End Sub

    <Fact>
    Public Sub OrderUpdateSendsTheCancellationOfTheErpOrder()
        Dim m = FreshMandant("svc_updates")
        ' A minimal shop order with no details is enough for a status update.
        Admin("/admin/orders", "{""id"":601,""number"":""30001"",""details"":[]}")
        Sql(m, "INSERT INTO jaldetoWebshopBelege (Mandant, ID, OrderID, Erzeugt) VALUES (1, 30001, 601, 0);" &
               "INSERT INTO KHKVKBelegarten (Kennzeichen, Bezeichnung, Erfassungsart, GGBestellt) VALUES ('VVA', 'Auftrag', 4000, -1);" &
               "INSERT INTO KHKVKBelege (Mandant, BelID, Belegkennzeichen, USER_jaldetoWebshopBestellID, USER_jaldetoWebshopStatusStorno) VALUES (1, 1101, 'VVA', 30001, -1);" &
               "INSERT INTO jaldetoWebshopBelegeService (Mandant, BelID, OrderNo, Updated, Anlage) VALUES (1, 1101, 30001, 0, -1)")

        ' The cancelled document 1101 is queued, so the shop order is expected to get status 4 and
        ' the queue row to lose its flags.
        Call New cUpdateBestellungen(m).UpdateBestellungen()

        Assert.Equal("4", Newtonsoft.Json.Linq.JArray.Parse(Admin("/admin/orders")).Single(Function(o) CStr(o("id")) = "601")("orderStatusId").ToString())
        Assert.Equal(0, New GenericDataLookup(m.MainDevice).RowCount("jaldetoWebshopBelegeService", "Updated=-1 OR Anlage=-1"))
    End Sub
End Class
