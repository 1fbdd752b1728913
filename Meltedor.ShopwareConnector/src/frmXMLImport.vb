' Imports article IDs from a shop XML export into the client's webshop tables. The constructor
' keeps the file path, Load starts a timer, and the first tick runs XMLArticleIDImport once. That
' method reads shopware/articles/article and walks the list three times. First it stores each
' article's shop ID against its article number; then it records related and similar articles,
' resolving each linked shop ID back to an article number and webshop through the IDs stored
' before. SqlText escapes the text values placed into the SQL strings, and any failure ends the
' run with one error message.
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data

Public Class frmXMLImport
    ''' <summary>
    ''' Progress counter shared with Timer_Tick, where it serves as the start guard.
    ''' </summary>
    Dim i As Integer
    Dim XMLFile As String
    Dim WebshopID As Integer

    Public Sub New(PXMLFile As String)
        InitializeComponent()
        XMLFile = PXMLFile
    End Sub

    Private Sub frmXMLImport_Load(sender As Object, e As EventArgs) Handles Me.Load
        Timer.Start()
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL string literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing becomes an empty literal.
    ''' </summary>
    Private Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    Public Sub XMLArticleIDImport()

        Dim connection As IGenericConnection = CType(_mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)
        Dim xmlDoc As New Xml.XmlDocument
        Dim rootNode As Xml.XmlNode
        Dim ArticlesNode As Xml.XmlNode
        Dim ArticleNode As Xml.XmlNode
        Dim varArticles As Xml.XmlNodeList
        Dim subvarArticles As Xml.XmlNodeList
        Dim subvarArticlesNode As Xml.XmlNode
        Dim RelatedNode As Xml.XmlNode
        Dim SimilarNode As Xml.XmlNode
        Dim strVerknuepfterArtikel As String
        Dim intArtikelID As Integer
        Dim strArtikelnummer As String
        Dim strUpdate As String
        Dim strArtikel As String
        Dim intWebshopID As Integer

        i = 0
        Try
            ' A missing, locked or malformed file lands in the Catch like any other import error.
            xmlDoc.Load(XMLFile)
            rootNode = xmlDoc.SelectSingleNode("shopware")
            ' A missing shopware root or articles element raises an error here, which goes to the
            ' Catch.
            ArticlesNode = rootNode.Item("articles")
            varArticles = ArticlesNode.SelectNodes("article")

            ProgressBar.Step = 1
            ProgressBar.Maximum = varArticles.Count
            lblAnzahl.Text = "[" & i & " / " & varArticles.Count & "]"
            lblAnzahl.Visible = True

            'Abschnitt: UPDATE ShopwareID
            For Each ArticleNode In varArticles
                ' The text is converted implicitly to Integer, so a non-numeric articleId ends the
                ' import through the Catch.
                intArtikelID = ArticleNode.Item("mainDetail").Item("articleId").InnerText
                strArtikelnummer = ArticleNode.Item("mainDetail").Item("number").InnerText
                ' The row is matched only by client and article number, so the same number in
                ' several webshops receives the same ShopwareID.
                strUpdate = "UPDATE jaldetoWebshopArtikel SET ShopwareID=" & intArtikelID & " WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(strArtikelnummer) & "'"
                CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strUpdate)
                ProgressBar.PerformStep()
                ProgressBar.Refresh()
                Me.Refresh()

                i += 1
                lblAnzahl.Text = "[" & i & " / " & varArticles.Count & "]"
            Next

            'Abschnitt: Anlage Zubehör --> insert jaldetoWebshopArtikelZubehoer
            i = 0
            ' Each pass resets the bar and counter so it shows its own progress over the same
            ' article count.
            ProgressBar.Value = 0
            lblAnzahl.Text = "[" & i & " / " & varArticles.Count & "]"

            For Each ArticleNode In varArticles
                RelatedNode = ArticleNode.SelectSingleNode("related")
                ' The related IDs are the inner related elements of the article's outer related
                ' element; an article without that outer element makes SelectNodes run on Nothing
                ' and ends the import.
                subvarArticles = RelatedNode.SelectNodes("related")
                For Each subvarArticlesNode In subvarArticles
                    intArtikelID = subvarArticlesNode.Item("id").InnerText
                    strArtikelnummer = ArticleNode.Item("mainDetail").Item("number").InnerText
                    ' The linked article is found by a ShopwareID written in the first pass, so
                    ' this pass must run after it.
                    strVerknuepfterArtikel = ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND ShopwareID=" & intArtikelID & ""))
                    intWebshopID = ConversionHelper.ToInt32(lookup.GetInt32("WebshopID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND ShopwareID=" & intArtikelID & ""))
                    Try
                        ' Worked example: article A1 with related id 17, where the row with
                        ' ShopwareID 17 is B2 in webshop 3, inserts (client, 3, 'A1', 17, 'B2');
                        ' the webshop comes from the linked article, not from A1.
                        strArtikel = "INSERT INTO jaldetoWebshopArtikelZubehoer([Mandant],[WebshopID],[Artikelnummer],[ShopwareID],[Artikel]) VALUES(" & _mandant.Id & "," & intWebshopID & ",'" & SqlText(strArtikelnummer) & "'," & intArtikelID & ",'" & SqlText(strVerknuepfterArtikel) & "')"
                        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strArtikel)
                    Catch ex As Exception
                        ' When the INSERT throws, the existing pair of A1 and B2 only has its
                        ' ShopwareID refreshed.
                        strArtikel = "UPDATE jaldetoWebshopArtikelZubehoer SET ShopwareID=" & intArtikelID & " WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(strArtikelnummer) & "' AND Artikel='" & SqlText(strVerknuepfterArtikel) & "'"
                        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strArtikel)
                    End Try
                Next
                ProgressBar.PerformStep()
                ProgressBar.Refresh()
                Me.Refresh()

                i += 1
                lblAnzahl.Text = "[" & i & " / " & varArticles.Count & "]"
            Next

            'Abschnitt: Anlage Ähnliche Artikel --> insert jaldetoWebshopArtikelaehnlicheArtikel
            i = 0
            ProgressBar.Value = 0
            lblAnzahl.Text = "[" & i & " / " & varArticles.Count & "]"

            For Each ArticleNode In varArticles
                SimilarNode = ArticleNode.SelectSingleNode("similar")
                ' Same handling as the related pass, but read from similar elements and written to
                ' the similar-articles table.
                subvarArticles = SimilarNode.SelectNodes("similar")
                For Each subvarArticlesNode In subvarArticles
                    intArtikelID = subvarArticlesNode.Item("id").InnerText
                    strArtikelnummer = ArticleNode.Item("mainDetail").Item("number").InnerText
                    strVerknuepfterArtikel = ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND ShopwareID=" & intArtikelID & ""))
                    intWebshopID = ConversionHelper.ToInt32(lookup.GetInt32("WebshopID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND ShopwareID=" & intArtikelID & ""))
                    Try
                        strArtikel = "INSERT INTO jaldetoWebshopArtikelaehnlicheArtikel([Mandant],[WebshopID],[Artikelnummer],[ShopwareID],[Artikel]) VALUES(" & _mandant.Id & "," & intWebshopID & ",'" & SqlText(strArtikelnummer) & "'," & intArtikelID & ",'" & SqlText(strVerknuepfterArtikel) & "')"
                        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strArtikel)
                    Catch ex As Exception
                        strArtikel = "UPDATE jaldetoWebshopArtikelaehnlicheArtikel SET ShopwareID=" & intArtikelID & " WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(strArtikelnummer) & "' AND Artikel='" & SqlText(strVerknuepfterArtikel) & "'"
                        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strArtikel)
                    End Try
                Next

                ProgressBar.PerformStep()
                ProgressBar.Refresh()
                Me.Refresh()

                i += 1
                lblAnzahl.Text = "[" & i & " / " & varArticles.Count & "]"
            Next

        Catch ex As Exception
            MsgBox("Es ist ein Fehler beim Importieren der ArticleIDs aufgetreten!", MsgBoxStyle.Critical, "ArticleID Import")
            Me.Close()

            Exit Sub
        End Try

        MsgBox("ArticleIDs erfolgreich importiert/aktualisiert!", MsgBoxStyle.Information, "ArticleIDs")

        Me.Close()
    End Sub
    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        ' i is still 0 on the first tick; stopping the timer before the import keeps ticks during
        ' message boxes from starting it again.
        If i = 0 Then
            Timer.Stop()
            XMLArticleIDImport()
        End If
    End Sub
End Class
