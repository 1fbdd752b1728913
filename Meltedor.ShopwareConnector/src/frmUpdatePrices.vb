' Sends the webshop prices held in the Office Line article tables to Shopware, one article at a
' time, and shows the progress on this form. Loading the form starts a timer. The first tick stops
' the timer and calls IUpdatePrices, so the update runs from the message loop after Load has
' returned. IUpdatePrices picks one of four queries. The choice depends on KatID and on a mandant
' property, and a category choice uses RekKats to gather that category and all its subcategories.
' Each qualifying row then becomes either a GET request carrying JSON or a call into
' UpdateArticles, and the form closes itself at the end.
Imports System.ComponentModel
Imports Sagede.Core.Tools
Public Class frmUpdatePrices

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Only Timer_Tick reads this field. IUpdatePrices declares its own local i, which hides this
    ''' field inside that method.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' The caller sets this before the form loads. Every query filters on it together with the
    ''' mandant.
    ''' </summary>
    Public WebshopID As Integer
    ''' <summary>
    ''' A value of 0 selects every article of the webshop. Any other value limits the run to that
    ''' category and its subcategories.
    ''' </summary>
    Public KatID As Integer
    ''' <summary>
    ''' Holds the chosen category followed by its descendants, as filled by RekKats.
    ''' </summary>
    Dim KatIDs() As Integer

    Private Sub frmUpdatePrices_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.Timer.Start()
    End Sub

    Public Sub IUpdatePrices()
        Dim WArticle As Sagede.OfficeLine.Data.IGenericRecordset
        Dim VarArticle As Sagede.OfficeLine.Data.IGenericRecordset
        Dim strSQL As String
        Dim ArtID As Integer
        Dim shopware As Net.WebClient = New Net.WebClient
        Dim url As String
        Dim result As String
        ' An empty credential string ends the run and closes the form before any request is made.
        ' Otherwise the string starts every request URL.
        Dim cred As String = Tools.GetCredentials
        If cred = "" Then
            Me.Close()
            Exit Sub
        End If
        Dim boolVariante As Boolean
        Dim i As Integer
        ' Without a category, all webshop articles are read. With a category, an extra join on
        ' jaldetoWebshopArtikelNode keeps only the articles linked to one of the collected
        ' category IDs.
        If KatID = 0 Then
            ' A property value of -1 means variants come from jaldetoWebshopArtikelVarianten and only
            ' main rows (AuspraegungID=0) are read. Any other value gives one row per child from
            ' jaldetoWebshopArtikelVariantenChildren.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                strSQL = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, " & _
                "KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, " & _
                "KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand " & _
                "FROM jaldetoWebshopArtikel INNER JOIN " & _
                     "KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant INNER JOIN " & _
                     "KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant " & _
                     "WHERE jaldetoWebshopArtikel.Mandant =" & _mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & WebshopID & " AND KHKArtikelVarianten.AuspraegungID=0"
            Else
                ' Artikelnummer here is the child's number, or the parent's number when the parent
                ' has no child. VariantenArtikelnummer comes from the child alone, and the loop
                ' uses it to tell child rows from plain articles.
                strSQL = "SELECT jaldetoWebshopArtikelVariantenChildren.Artikelnummer AS VariantenArtikelnummer,ISNULL(jaldetoWebshopArtikelVariantenChildren.Artikelnummer,jaldetoWebshopArtikel.Artikelnummer) AS Artikelnummer, jaldetoWebshopArtikel.Artikelnummer AS HauptArtikelnummer, jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, 0 AS AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, " & _
                         "KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, " & _
                         "KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand " & _
                         "FROM jaldetoWebshopArtikel LEFT OUTER JOIN " & _
                              "jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikel.Artikelnummer = jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer AND jaldetoWebshopArtikel.Mandant = jaldetoWebshopArtikelVariantenChildren.Mandant LEFT OUTER JOIN " & _
                              "KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant LEFT OUTER JOIN " & _
                              "KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant " & _
                         "WHERE(jaldetoWebshopArtikel.Mandant =" & _mandant.Id & " And jaldetoWebshopArtikel.WebshopID =" & WebshopID & _
                               " And (KHKArtikelVarianten.AuspraegungID = 0 Or KHKArtikelVarianten.AuspraegungID Is NULL))"
            End If
        Else
            ' ReDim Preserve with upper bound 0 keeps a single element, so a list left by an
            ' earlier run is cut back before the chosen category is put first.
            ReDim Preserve KatIDs(0)
            KatIDs(0) = KatID

            ' Example: category 5 has children 7 and 9, and 7 has child 12. Starting from {5}, the
            ' result is {5,7,12,9}.
            KatIDs = RekKats(KatID, KatIDs)

            ' Builds the SQL IN list, so {5,7,12,9} becomes "(5,7,12,9)".
            Dim Kats As String = "("
            For i = 0 To KatIDs.Length - 1
                If i = 0 Then
                    Kats = Kats & CStr(KatIDs(i))
                Else
                    Kats = Kats & "," & CStr(KatIDs(i))
                End If
            Next
            Kats = Kats & ")"
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                ' An article linked to several categories in the list yields one row per link, and
                ' the loop processes each of those rows.
                strSQL = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, " & _
                "KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, " & _
                "KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand " & _
                "FROM jaldetoWebshopArtikel INNER JOIN " & _
                     "KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant INNER JOIN " & _
                     "KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant INNER JOIN " & _
                     "jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer AND jaldetoWebshopArtikelNode.KatID in " & Kats & _
                     " WHERE jaldetoWebshopArtikel.Mandant =" & _mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & WebshopID & " AND KHKArtikelVarianten.AuspraegungID=0"
            Else
                strSQL = "SELECT jaldetoWebshopArtikelVariantenChildren.Artikelnummer AS VariantenArtikelnummer,ISNULL(jaldetoWebshopArtikelVariantenChildren.Artikelnummer,jaldetoWebshopArtikel.Artikelnummer) AS Artikelnummer, jaldetoWebshopArtikel.Artikelnummer AS HauptArtikelnummer, jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, 0 AS AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, " & _
                    "KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, " & _
                    "KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand " & _
                    "FROM jaldetoWebshopArtikel LEFT OUTER JOIN " & _
                         "jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikel.Artikelnummer = jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer AND jaldetoWebshopArtikel.Mandant = jaldetoWebshopArtikelVariantenChildren.Mandant LEFT OUTER JOIN " & _
                         "KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant LEFT OUTER JOIN " & _
                         "KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant INNER JOIN " & _
                         "jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer AND jaldetoWebshopArtikelNode.KatID in " & Kats & _
                        " WHERE(jaldetoWebshopArtikel.Mandant =" & _mandant.Id & " And jaldetoWebshopArtikel.WebshopID =" & WebshopID & _
                              " And (KHKArtikelVarianten.AuspraegungID = 0 Or KHKArtikelVarianten.AuspraegungID Is NULL))"
            End If

        End If

        WArticle = New Sagede.OfficeLine.Data.GenericRecordset(_mandant.MainDevice)
        WArticle.Open(strSQL, False)
        Try
            Me.ProgressBar.Step = 1
            ' PerformStep runs for every row, including skipped ones, so the bar ends full at
            ' RecordCount.
            Me.ProgressBar.Maximum = WArticle.RecordCount

            ' Counts rows from 1 for the label, for example "[3 / 40]".
            i = 1
            While Not WArticle.EOF
                ' A row is sent only when Preisuebertragung converts to True and IstSichtbar
                ' equals -1, which is the Visual Basic value of True.
                Dim pricetoupdate As Boolean = ConversionHelper.ToBoolean(WArticle("Preisuebertragung"))
                boolVariante = False
                Me.lblAnzahl.Text = "[" & i & " / " & WArticle.RecordCount & "]"
                Me.lblAnzahl.Visible = True
                If pricetoupdate = True Then
                    If WArticle("IstSichtbar") = -1 Then
                        ArtID = ConversionHelper.ToInt32(WArticle("ShopwareID"))
                        ' A ShopwareID of 0 cannot address an article in the URL, so the row is
                        ' reported in a message box and skipped. The message box also pumps window
                        ' messages while it is open.
                        If ArtID = 0 Then
                            MsgBox("Der Artikel " & WArticle("Artikelnummer") & " konnte nicht ermittelt werden!", MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
                        Else
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                                ' Grouping by article, mandant and webshop returns at most one
                                ' row, and any row marks the article as having variants. Doubling
                                ' single quotes keeps the article number a valid SQL literal.
                                strSQL = "SELECT Artikelnummer FROM jaldetoWebshopArtikelVarianten GROUP BY Artikelnummer, Mandant, WebshopID " & _
                                                    "HAVING (Mandant = " & _mandant.Id & ") AND (WebshopID = " & WebshopID & ") AND (Artikelnummer='" & Replace(ConversionHelper.ToString(WArticle("Artikelnummer")), "'", "''") & "')"
                                VarArticle = New Sagede.OfficeLine.Data.GenericRecordset(_mandant.MainDevice)

                                VarArticle.Open(strSQL, False)
                                If Not VarArticle.EOF Then
                                    boolVariante = True
                                    ArticleValues.Set_Variantenmoeglichkeiten(WArticle("Artikelnummer"), WebshopID)
                                End If
                                VarArticle.Close()
                            Else
                                ' In the children mode, a row counts as a variant only when the
                                ' converted child number is non-empty, which means the LEFT JOIN
                                ' found a child.
                                If ConversionHelper.ToString(WArticle("VariantenArtikelnummer")) <> "" Then
                                    boolVariante = True
                                End If
                            End If

                            If boolVariante = False Then
                                ' A plain article sends its prices inside a mainDetail object
                                ' addressed to articles/ArtID with mode 15. The response is stored
                                ' in result but never examined.
                                url = cred & "&mode=15&id=articles/" & ArtID & "&data={""mainDetail"":" & AddArticles.add_mainDetailForPrices(WArticle) & "}"

                                ' WebClient.DownloadString throws on a failed request. Control
                                ' then passes through Finally and out of the method, so the
                                ' remaining rows are not sent and the form stays open.
                                result = shopware.DownloadString(url)
                            Else
                                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                                    ' In this mode, variant articles are passed to
                                    ' UpdateArticles.IUpdateArticle with all four flags False, and
                                    ' no request is built here.
                                    UpdateArticles.IUpdateArticle(WebshopID, ConversionHelper.ToString(WArticle("Artikelnummer")), False, False, False, False)
                                Else
                                    ' ArtID comes from the parent's jaldetoWebshopArtikel row, and the
                                    ' variant number is the child number, so each child row updates
                                    ' one variant of its parent.
                                    url = cred & "&mode=15&id=articles/" & ArtID & "&data={""variants"":[{""number"":""" & Tools.ReplaceZeichen(ConversionHelper.ToString(WArticle("Artikelnummer")), False, True) & """,""prices"":" & AddArticles.add_prices(WArticle) & "}]}"

                                    result = shopware.DownloadString(url)
                                End If
                            End If
                        End If

                    End If
                End If
                ' The loop runs on the UI thread, so these manual refreshes are what repaint the
                ' bar and the label between rows.
                Me.ProgressBar.PerformStep()
                Me.ProgressBar.Refresh()
                Me.Refresh()
                WArticle.MoveNext()
                i = i + 1
            End While
        Finally
            ' Closes the recordset and disposes the WebClient even when a read or a request
            ' throws. The success message after the block therefore appears only after a complete
            ' run.
            WArticle.Close()
            shopware.Dispose()
        End Try
        MsgBox("Die Preise wurden aktualisiert!", MsgBoxStyle.Information, "Aktualisierung Preise")
        Me.Close()
    End Sub
    ''' <summary>
    ''' Walks the category tree depth-first. For each child of KatID in this mandant and webshop, it
    ''' appends the child's ID to KatIDs and then descends into that child. Because KatIDs is passed
    ''' ByRef, every level appends into the same array, and the recursive calls' return values are
    ''' ignored.
    ''' </summary>
    Private Function RekKats(KatID As Integer, ByRef KatIDs() As Integer) As Integer()
        Dim strSQL As String = "SELECT * FROM jaldetoWebshopKategorien WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND VaterkatID=" & KatID & ""
        Dim rs As Sagede.OfficeLine.Data.IGenericRecordset = New Sagede.OfficeLine.Data.GenericRecordset(_mandant.MainDevice)
        rs.Open(strSQL, False)
        If Not rs.EOF Then
            While Not rs.EOF
                ' Grows the array by one element and keeps the existing entries.
                ReDim Preserve KatIDs(KatIDs.Length)
                KatIDs(KatIDs.Length - 1) = rs("KatID")
                RekKats(rs("KatID"), KatIDs)
                rs.MoveNext()
            End While

        Else
            ' A category with no children leaves the list unchanged.
            Return KatIDs
        End If
        Return KatIDs
    End Function

    Private Sub Timer_Tick(sender As System.Object, e As System.EventArgs) Handles Timer.Tick
        If i = 0 Then
            ' The timer is stopped before the run starts. Otherwise a later tick, which the
            ' message boxes inside the loop could still deliver, would start a second run.
            Me.Timer.Stop()
            Me.IUpdatePrices()
        End If
    End Sub

End Class
