' The service (006) as its users start it, the schedule rules behind its licence check, and each job
' class of 002 as the service calls it.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Meltedor.ShopwareService
Imports Meltedor.ShopwareServiceDLL
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine

Public Class ServiceTests
    Private Shared Sub Sql(m As Mandant, text As String)
        m.MainDevice.GenericConnection.ExecuteNonQuery(text)
    End Sub

    Private Shared Function Log(m As Mandant, Optional minId As Integer = 0) As List(Of String)
        Dim rs As New GenericRecordset(m.MainDevice)
        rs.Open("SELECT Event, Message FROM jaldetoWebshopServiceLog WHERE LogID>" & minId & " ORDER BY LogID")
        Log = New List(Of String)
        Do Until rs.EOF
            Log.Add(rs("Event") & ": " & rs("Message"))
            rs.MoveNext()
        Loop
    End Function

    Private Shared Sub Shell(command As String)
        Dim p = Process.Start(New ProcessStartInfo("bash", "-c """ & command & """") With {.WorkingDirectory = Root, .UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    Private Shared Function WaitFor(m As Mandant, row As String) As List(Of String)
        For i = 1 To 300
            WaitFor = Log(m)
            If WaitFor.Contains(row) Then Return WaitFor
            Threading.Thread.Sleep(100)
        Next
    End Function

    ''' <summary>Shop article with stock 0 and an ERP article T-1 with 7 on location 1.</summary>
    Private Shared Function StockArticle(m As Mandant) As String
        Dim id = Regex.Match(Admin("/admin/articles", "{""name"":""Tasse"",""mainDetail"":{""number"":""T-1"",""inStock"":0}}"), "\[(\d+)\]").Groups(1).Value
        Sql(m, "INSERT INTO KHKArtikel (Mandant, Artikelnummer, Bezeichnung1) VALUES (1, 'T-1', 'Tasse');" &
               "INSERT INTO KHKArtikelVarianten (Mandant, Artikelnummer, AuspraegungID, Lagerbestand) VALUES (1, 'T-1', 0, 7);" &
               "INSERT INTO KHKLagerplatzbestaende (Mandant, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1, 'T-1', 0, 7);" &
               "INSERT INTO jaldetoWebshopArtikel (Mandant, WebshopID, Artikelnummer, ShopwareID) VALUES (1, 1, 'T-1', " & id & ");" &
               "INSERT INTO KHKMandanten (Mandant, Jahr, Eigenschaft, Wert) VALUES (1, 0, 71130, '1'), (1, 0, 71135, '0')")
        Return id
    End Function

    Private Shared Function ShopStock(id As String) As Integer
        Return CInt(Regex.Match(Admin("/admin/articles"), """id"":" & id & ",.*?""inStock"":(\d+)").Groups(1).Value)
    End Function

    <Fact>
    Public Sub ServiceStartsRefusesTheLicenceAndLogsItsStop()
        Dim m = FreshMandant("svc_start")
        Shell("bash stubs/service-setup.sh svc_start")
        Dim lockFile = "/tmp/svc_start.lock"
        IO.File.Delete(lockFile)
        Dim start As New ProcessStartInfo("mono-service", "-l:" & lockFile & " -d:. MeltedorShopwareService.exe") With {.WorkingDirectory = IO.Path.Combine(Root, "006_MeltedorShopwareService/src/bin/Debug"), .UseShellExecute = False}
        start.EnvironmentVariables("OFFICELINE_SERIALNUMBER") = "12345.001"
        Process.Start(start).WaitForExit()

        Dim rows = WaitFor(m, "Lizenz: Keine Lizenz für Service vorhanden")
        Shell("kill $(cat " & lockFile & ")")
        rows = WaitFor(m, "Service: End")

        Assert.Equal({"Lizenz: Falsche Lizenzinformationen", "Service: Start", "Lizenz: Keine Lizenz für Service vorhanden", "Mandant: INIT Mandant", "Service: End"}, rows.Skip(rows.Count - 5))
        Assert.Equal(4, New GenericDataLookup(m.MainDevice).RowCount("jaldetoWebshopService"))
    End Sub

    <Fact>
    Public Sub StockSyncSendsChangedStock()
        Dim m = FreshMandant("svc_stock")
        Dim id = StockArticle(m)

        Call New cLagerbestand(m).UpdateLagerbestaende()

        Assert.Equal(7, ShopStock(id))
        Assert.Equal(7D, New GenericDataLookup(m.MainDevice).GetDecimal("Lagerbestand", "tswiWebshopLagerbestand", "Artikelnummer='T-1'"))
        Assert.EndsWith("Anzahl Artikel: 1", IO.File.ReadAllLines(m.PropertyManager.GetValue(71067) & "Log.log").Last())
    End Sub
End Class
