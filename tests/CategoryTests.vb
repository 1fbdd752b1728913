Imports Newtonsoft.Json.Linq
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine

''' <summary>Category jobs of the connector, called as the host calls them. Each test hangs its shop
''' under a root category of its own in the gateway's store and removes that subtree afterwards.</summary>
Public Class CategoryTests
    Implements IDisposable
    Private Shared ReadOnly Mandant As Mandant = FreshMandant("categories")
    Private Shared ReadOnly Rnd As New Random
    Private ReadOnly Lookup As New GenericDataLookup(Mandant.MainDevice)
    ''' <summary>
    ''' R is a multiple of 100 between 100000 and 1999900. If Next returns 1234, R is 123400. Tests
    ''' use only R+1 to R+50, so two instances with different draws never share a KatID.
    ''' </summary>
    Private ReadOnly R As Integer = Rnd.Next(1000, 20000) * 100
    Private ReadOnly Boxes As New Dialogs

    Public Sub New()
        ShopCategory(R, 1, "Shop " & R)
        ' Each construction empties the local category tables, the link tables and the counter
        ' table. It restarts the category counter at 0 and sets every shop row's KatID to R, which
        ' makes R the root the connector builds under.
        Sql(Mandant, "DELETE FROM jaldetoWebshopKategorien; DELETE FROM jaldetoWebshopArtikelKategorien; DELETE FROM KHKTan;" &
             "INSERT INTO KHKTan(Mandant,Tabelle,Tan) VALUES(1,'jaldetoWebshopKategorien',0); UPDATE jaldetoWebshop SET KatID=" & R)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Boxes.Dispose()
        ' Boxes is disposed before the cleanup request. Every category a test creates sits
        ' somewhere under R, so naming R alone clears them. The response text is ignored.
        Call New Net.WebClient().DownloadString(Gateway & "/gateway.php?URL=shop&apikey=testkey&mode=3&id=categories/" & R)
    End Sub

    Private Shared Function Run(method As String, ParamArray args As Object()) As Object
        Return Host.Invoke(Mandant, "Meltedor.ShopwareConnector.ShopwareConnector", method, args)
    End Function

    Private Shared Sub ShopCategory(id As Integer, parentId As Integer, name As String, Optional position As Integer = 0)
        Admin("/admin/categories", New JObject From {{"id", id}, {"parentId", parentId}, {"name", name}, {"position", position}, {"active", 1}}.ToString())
    End Sub

    ''' <summary>
    ''' Reads the whole category list on each call. It returns Nothing when no entry has the id,
    ''' which is how the tests check that a category is absent from the shop.
    ''' </summary>
    Private Shared Function InShop(id As Integer) As JObject
        Return JArray.Parse(Admin("/admin/categories")).OfType(Of JObject).FirstOrDefault(Function(c) CInt(c("id")) = id)
    End Function

    ''' <summary>
    ''' Each row string gives KatID, VaterKatID, name and Position. The method wraps it with Mandant
    ''' 1, WebshopID 1 and Active -1, so "R+1,NULL,'Werkzeug',1" becomes
    ''' (1,1,R+1,NULL,'Werkzeug',1,-1), and all rows go into one INSERT.
    ''' </summary>
    Private Sub LocalCategories(ParamArray rows As String())
        Sql(Mandant, "INSERT INTO jaldetoWebshopKategorien(Mandant,WebshopID,KatID,VaterKatID,KategorienName,Position,Active) VALUES " &
             String.Join(",", rows.Select(Function(r) "(1,1," & r & ",-1)")))
    End Sub

    <Fact>
    Public Sub CategoryIsAddedChangedAndRemovedUnderItsKatID()
        LocalCategories($"{R + 1},NULL,'Werkzeug',1", $"{R + 2},{R + 1},'Hammer',2")
        Sql(Mandant, $"INSERT INTO jaldetoWebshopArtikelKategorien VALUES (1,1,'A1',{R + 2},'Hammer'),(1,1,'A2',{R + 1},'Werkzeug')")

        ' Both calls pass R as the second argument, yet the assertion expects Hammer under R+1.
        ' The shop parent comes from VaterKatID, and only a NULL one falls back to R. Werkzeug
        ' goes first, so Hammer's parent is already in the shop.
        Run("AddCategory", R + 1, R, 1)
        Run("AddCategory", R + 2, R, 1)
        Assert.Equal({R, R + 1}, {CInt(InShop(R + 1)("parentId")), CInt(InShop(R + 2)("parentId"))})

        ' The key=value format (71088 = -1) takes a row whose template and meta fields are empty.
        LocalCategories($"{R + 3},NULL,'Zange',3")
        Sql(Mandant, $"UPDATE jaldetoWebshopKategorien SET Template=NULL, MetaDescription=NULL, MetaKeywords=NULL, cmsHeadline=NULL WHERE KatID={R + 3}; UPDATE KHKMandanten SET Wert='-1' WHERE Eigenschaft=71088")
        ' Finally writes '-5' back even when AddCategory throws, so the other tests of the class
        ' run with that value again.
        Try
            Run("AddCategory", R + 3, R, 1)
        Finally
            Sql(Mandant, "UPDATE KHKMandanten SET Wert='-5' WHERE Eigenschaft=71088")
        End Try
        Assert.Equal(R, CInt(InShop(R + 3)("parentId")))

        ' The umlaut and the ampersand must reach the shop unaltered, and Active=0 must arrive as
        ' active 0.
        Sql(Mandant, $"UPDATE jaldetoWebshopKategorien SET KategorienName='Hämmer & Co', Active=0 WHERE KatID={R + 2}")
        Run("UpdateCategory", R + 2, R)
        Assert.Equal("Hämmer & Co|0", InShop(R + 2)("name").ToString() & "|" & InShop(R + 2)("active").ToString())

        ' Deleting Hammer shows no dialog, removes it from the shop and drops only its own article
        ' link, so A2's link to Werkzeug is all that remains.
        Run("DeleteCategory", R + 2)
        Assert.Empty(Boxes.Seen)
        Assert.Null(InShop(R + 2))
        Assert.Equal("A2", Lookup.GetString("string_agg(Artikelnummer, ',')", "jaldetoWebshopArtikelKategorien", "Mandant=1"))
    End Sub

    <Fact>
    Public Sub RejectedCategoryLosesItsLocalRow()
        LocalCategories($"{R + 1},{R + 50},'Waise',1")

        Run("AddCategory", R + 1, R, 1)
        ' After a failed add, the local row is deleted as well, as the count of 0 below shows.
        Assert.Equal({"Die Kategorie wurde nicht hinzugefügt!"}, Boxes.Seen)

        Assert.Null(InShop(R + 1))
        Assert.Equal(0, Lookup.GetInt32("COUNT(*)", "jaldetoWebshopKategorien", "Mandant=1"))
    End Sub

    <Fact>
    Public Sub EmptyCredentialsSendNothing()
        LocalCategories($"{R + 1},NULL,'Werkzeug',1")
        ' Each of the two properties is blanked on its own while the other keeps its value. Either
        ' one being empty is enough for the credentials message.
        For Each prop In {71089, 71090}
            Dim value = Lookup.GetString("Wert", "KHKMandanten", "Eigenschaft=" & prop)
            Sql(Mandant, "UPDATE KHKMandanten SET Wert='' WHERE Eigenschaft=" & prop)
            Try
                Run("AddCategory", R + 1, R, 1)
            Finally
                Sql(Mandant, $"UPDATE KHKMandanten SET Wert='{value}' WHERE Eigenschaft={prop}")
            End Try
        Next

        Assert.Equal(Enumerable.Repeat("Es sind keine gültigen Anmeldedaten hinterlegt!", 2), Boxes.Seen)
        Assert.Null(InShop(R + 1))
        ' Unlike a rejected add, a call stopped by empty credentials leaves the local row in
        ' place.
        Assert.Equal(1, Lookup.GetInt32("COUNT(*)", "jaldetoWebshopKategorien", "Mandant=1"))
    End Sub

    <Fact>
    Public Sub DeleteOfAnUnknownCategoryKeepsTheLinks()
        Sql(Mandant, $"INSERT INTO jaldetoWebshopArtikelKategorien VALUES (1,1,'A1',{R + 9},'Fehlt')")

        Run("DeleteCategory", R + 9)
        ' A failed delete leaves the article link in place.
        Assert.Equal({"Die Kategorie wurde nicht gelöscht!"}, Boxes.Seen)

        Assert.Equal(1, Lookup.GetInt32("COUNT(*)", "jaldetoWebshopArtikelKategorien", "Mandant=1"))
    End Sub

    <Fact>
    Public Sub FirstUploadPushesEveryCategoryOfTheShop()
        LocalCategories($"{R + 1},NULL,'Garten',1", $"{R + 2},{R + 1},'Spaten',1", $"{R + 3},NULL,'Haus',2")

        ' The queued Yes is the reply to the question that the assertion below expects as the
        ' first dialog.
        Boxes.Answers.Enqueue(Windows.Forms.DialogResult.Yes)
        Run("AddDataFirstTime", 1)
        Assert.Equal({"Sollen die Kategorien auch angelegt werden?", "Die Kategorien wurden aktualisiert!"}, Boxes.Seen)

        Assert.Equal({R, R + 1, R}, {R + 1, R + 2, R + 3}.Select(Function(id) CInt(InShop(id)("parentId"))))
    End Sub

    <Fact>
    Public Sub SubshopGetsACopyOfTheTreeUnderNewKatIDs()
        LocalCategories($"{R + 1},NULL,'Garten',1", $"{R + 2},{R + 1},'Spaten',2")
        ShopCategory(R + 10, R, "Subshop")
        ' Another shop of the Mandant already holds a higher KatID; another Mandant has its own counter.
        Sql(Mandant, $"INSERT INTO jaldetoWebshopKategorien(Mandant,WebshopID,KatID,KategorienName) VALUES (1,3,{R + 5},'Andere'); INSERT INTO KHKTan(Mandant,Tabelle,Tan) VALUES(2,'jaldetoWebshopKategorien',{R + 50})")

        Run("AddSubshopCategories", 1, R + 10, 2)
        Assert.Empty(Boxes.Seen)

        ' New KatIDs continue after the Mandant's highest KatID, which is R+5 from shop 3, and not
        ' after the counter's 0 or Mandant 2's R+50. So Garten becomes R+6 and Spaten R+7, and
        ' OldKatID keeps the source ids.
        Assert.Equal($"{R + 6}:{R + 1}:Garten,{R + 7}:{R + 2}:Spaten", Lookup.GetString("string_agg(KatID || ':' || OldKatID || ':' || KategorienName, ',' ORDER BY KatID)", "jaldetoWebshopKategorien", "WebshopID=2"))
        ' Parents are remapped to the new ids: Spaten's copy hangs under Garten's copy R+6, and
        ' Garten's copy hangs under R+10.
        Assert.Equal({R + 10, R + 6}, {CInt(InShop(R + 6)("parentId")), CInt(InShop(R + 7)("parentId"))})
        Assert.Equal({"1", "1"}, {R + 6, R + 7}.Select(Function(id) InShop(id)("active").ToString()))
        ' Mandant 1's counter ends at R+7, the last id issued, while Mandant 2's counter stays at
        ' R+50.
        Assert.Equal({R + 7, R + 50}, {Lookup.GetInt32("Tan", "KHKTan", "Mandant=1 AND Tabelle='jaldetoWebshopKategorien'"), Lookup.GetInt32("Tan", "KHKTan", "Mandant=2 AND Tabelle='jaldetoWebshopKategorien'")})
    End Sub

    <Fact>
    Public Sub GetCategoryUpdatesKnownRowsAndInsertsNewOnes()
        ShopCategory(R + 1, R, "Garten", 3)
        ShopCategory(R + 2, R + 1, "Spaten", 4)
        LocalCategories($"{R + 1},NULL,'Alt',1")

        Run("GetCategory")
        Assert.Empty(Boxes.Seen)

        Assert.Equal("Garten", Lookup.GetString("KategorienName", "jaldetoWebshopKategorien", "KatID=" & R + 1))
        ' The row new to the table takes WebshopID 1, the shop's parent, name and position, and
        ' Active -1.
        Assert.Equal($"1|{R + 1}|Spaten|4|-1", Lookup.GetString("WebshopID || '|' || VaterKatID || '|' || KategorienName || '|' || Position || '|' || Active", "jaldetoWebshopKategorien", "KatID=" & R + 2))
        Assert.Equal(0, Lookup.GetInt32("COUNT(*)", "jaldetoWebshopKategorien", "KatID=" & R))
        ' Afterwards the counter equals the highest KatID, here R+2.
        Assert.Equal(Lookup.GetInt32("MAX(KatID)", "jaldetoWebshopKategorien", "Mandant=1"), Lookup.GetInt32("Tan", "KHKTan", "Tabelle='jaldetoWebshopKategorien'"))
    End Sub

    <Fact>
    Public Sub CategoryPositionsComeFromTheShop()
        ShopCategory(R + 1, R, "Garten", 7)
        LocalCategories($"{R + 1},NULL,'Garten',1")
        ' ImportPosition is set on every row beforehand, so the 0 read at the end shows the import
        ' cleared it.
        Sql(Mandant, "UPDATE jaldetoWebshopKategorien SET ImportPosition=-1")

        Run("ImportCategoryPositions", 1)
        Assert.Empty(Boxes.Seen)

        Assert.Equal("7|0", Lookup.GetString("Position || '|' || ImportPosition", "jaldetoWebshopKategorien", "KatID=" & R + 1))
    End Sub
End Class
