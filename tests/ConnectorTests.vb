Imports Meltedor.ShopwareConnector
Imports Newtonsoft.Json.Linq
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine

Public Class ConnectorTests
    Private Shared ReadOnly Mandant As Mandant = FreshMandant("connector")
    Private ReadOnly Lookup As New GenericDataLookup(Mandant.MainDevice)

    Private Shared Function ShopItem(collection As String, name As String) As JObject
        Return JArray.Parse(Admin("/admin/" & collection)).OfType(Of JObject).Last(Function(o) CStr(o("name")) = name)
    End Function

    <Fact>
    Public Sub HostCreatesSupplierInShopAndTable()
        Dim name = "Nordwerk " & Guid.NewGuid().ToString("N").Substring(0, 6)

        Host.Invoke(Mandant, "Meltedor.ShopwareConnector.ShopwareConnector", "CreateSupplier", {name, "http://nordwerk.example"})

        Dim id = CInt(ShopItem("suppliers", name)("id"))
        Assert.Equal(name, Lookup.GetString("Name", "jaldetoWebshopHersteller", "Mandant=1 AND HerstellerID=" & id))
    End Sub

    <Fact>
    Public Sub ImportSuppliersUpdatesKnownAndAddsNew()
        Dim known = CInt(JObject.Parse(Admin("/admin/manufacturers", "{""name"":""Südwerk"",""link"":""http://sued.example""}"))("data")(0))
        Dim added = CInt(JObject.Parse(Admin("/admin/manufacturers", "{""name"":""Westwerk"",""link"":""""}"))("data")(0))
        Mandant.MainDevice.GenericConnection.ExecuteNonQuery("INSERT INTO jaldetoWebshopHersteller(HerstellerID,Name,Mandant,Kto,Matchcode,Link) VALUES(" & known & ",'Alt',1,'70001','ALT','')")
        Dim connector As New ShopwareConnector
        connector.InitMandantNET(Mandant)

        Using dialogs As New Dialogs
            connector.ImportSupplier()
            Assert.Empty(dialogs.Seen)
        End Using

        Assert.Equal("Südwerk|70001|http://sued.example", Lookup.GetString("Name || '|' || Kto || '|' || Link", "jaldetoWebshopHersteller", "HerstellerID=" & known))
        Assert.Equal("Westwerk", Lookup.GetString("Matchcode", "jaldetoWebshopHersteller", "HerstellerID=" & added))
    End Sub
End Class
