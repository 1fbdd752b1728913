Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Tools

''' <summary>
''' Progress dialog that takes the shop's property groups into
''' jaldetoWebshopArtikelEigenschaftenSets (as in the shop, imShop=-1) and, for every article of
''' the webshop that is linked to the shop, its group and option values into
''' jaldetoWebshopArtikel.ArtikeleigenschaftSetID and jaldetoWebshopArtikelEigenschaftenOptionsValues.
''' </summary>
Public Class frmImportProperties
    ''' <summary>
    ''' i counts the articles handled so far and feeds the label. Timer_Tick starts the import only
    ''' while i is 0.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' Set once by the constructor. It limits which articles are read and which article rows are
    ''' written or deleted.
    ''' </summary>
    Dim WebshopID As Integer

    Public Sub New(ByVal PWebshopID As Integer)
        Me.InitializeComponent()
        WebshopID = PWebshopID
    End Sub

    Private Sub frmImportProperties_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped before the import, so the import starts only once. The import then
    ''' holds the UI thread until the form closes.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If i = 0 Then
            Timer.Stop()
            IImportProperties()
        End If
    End Sub

    Private Sub IImportProperties()
        Dim oWebClient As New System.Net.WebClient
        Dim oSerializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim sUrlCredentials As String = GetCredentials()
        ' Without credentials nothing is read or written, and the form closes.
        If sUrlCredentials = "" Then Me.Close() : Exit Sub

        Try
            ' For each group the UPDATE changes an existing ID and the INSERT adds the ID only if
            ' it is absent, so the batch works as an upsert keyed by ID. Sets that the shop no
            ' longer lists keep their row and their imShop value.
            For Each dictGroup As Dictionary(Of String, Object) In GetShopData(sUrlCredentials, "propertyGroups")
                ExecuteSQL("UPDATE jaldetoWebshopArtikelEigenschaftenSets SET name=@p1, position=@p2, comparable=@p3, sortmode=@p4, imShop=-1 WHERE ID=@p0;" _
                    & " INSERT INTO jaldetoWebshopArtikelEigenschaftenSets(ID,name,position,comparable,sortmode,imShop) SELECT @p0,@p1,@p2,@p3,@p4,-1" _
                    & " WHERE NOT EXISTS (SELECT ID FROM jaldetoWebshopArtikelEigenschaftenSets WHERE ID=@p0)",
                    ConversionHelper.ToInt32(dictGroup("id")), ConversionHelper.ToString(dictGroup("name")), ConversionHelper.ToInt32(JsonItem(dictGroup, "position")),
                    ConversionHelper.ToDBBoolean(JsonItem(dictGroup, "comparable")), ConversionHelper.ToInt32(JsonItem(dictGroup, "sortmode")))
            Next

            ' Only articles of this Mandant and webshop that are already linked (ShopwareID > 0)
            ' are read. The whole list is read before any download, so the reader is closed before
            ' ExecuteSQL runs.
            Dim oCommand As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT Artikelnummer, ShopwareID FROM jaldetoWebshopArtikel WHERE Mandant=@p0 AND WebshopID=@p1 AND ShopwareID>0")
            oCommand.AppendInParameter("p0", GetType(Integer), _mandant.Id)
            oCommand.AppendInParameter("p1", GetType(Integer), WebshopID)
            Dim aArticles As New List(Of String())
            Using oReader As IGenericReader = oCommand.ExecuteReader()
                Do While oReader.Read()
                    aArticles.Add({oReader.GetString("Artikelnummer"), oReader.GetString("ShopwareID")})
                Loop
            End Using
            ' With no articles Maximum becomes 1 rather than 0.
            ProgressBar.Maximum = Math.Max(aArticles.Count, 1)
            ProgressBar.Step = 1
            For Each aArticle As String() In aArticles
                ' i is raised before the label is set, so the first article shows "[1 / n]".
                i += 1
                lblAnzahl.Text = "[" & i & " / " & aArticles.Count & "]"
                lblAnzahl.Visible = True
                Dim sArtikelnummer As String = aArticle(0)
                ' mode=51 with the ShopwareID returns the article, and only its "data" part is
                ' kept. A failed download or parse jumps to the outer catch, which ends the loop
                ' for all remaining articles. Rows written up to then stay.
                Dim dictArticle As Dictionary(Of String, Object) = oSerializer.Deserialize(Of Dictionary(Of String, Object))(oWebClient.DownloadString(sUrlCredentials & "&mode=51&id=" & aArticle(1)))("data")
                Dim iSetID As Integer = ConversionHelper.ToInt32(JsonItem(dictArticle, "filterGroupId"))

                ' The set ID is written whatever its value, including 0.
                ExecuteSQL("UPDATE jaldetoWebshopArtikel SET ArtikeleigenschaftSetID=@p0 WHERE Mandant=@p1 AND WebshopID=@p2 AND Artikelnummer=@p3", iSetID, _mandant.Id, WebshopID, sArtikelnummer)
                ' The old option values are always deleted first, so each run replaces them. An
                ' article without a positive set ID is left with none.
                ExecuteSQL("DELETE FROM jaldetoWebshopArtikelEigenschaftenOptionsValues WHERE Mandant=@p0 AND WebshopID=@p1 AND Artikelnummer=@p2", _mandant.Id, WebshopID, sArtikelnummer)
                If iSetID > 0 AndAlso JsonItem(dictArticle, "propertyValues") IsNot Nothing Then
                    For Each dictValue As Dictionary(Of String, Object) In dictArticle("propertyValues")
                        ' Each value stores its option's name, that option's filterable flag and
                        ' the value itself under the article's set ID.
                        ExecuteSQL("INSERT INTO jaldetoWebshopArtikelEigenschaftenOptionsValues(Mandant,SetID,WebshopID,Artikelnummer,options,filterable,value) VALUES(@p0,@p1,@p2,@p3,@p4,@p5,@p6)",
                            _mandant.Id, iSetID, WebshopID, sArtikelnummer, ConversionHelper.ToString(dictValue("option")("name")),
                            ConversionHelper.ToInt32(JsonItem(dictValue("option"), "filterable")), ConversionHelper.ToString(dictValue("value")))
                    Next
                End If

                ProgressBar.PerformStep()
                Me.Refresh()
            Next
        Catch ex As Exception
            ' One message covers the whole import, and the form still closes afterwards.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler Import")
        End Try

        Me.Close()
    End Sub

End Class
