' Sends the stored articles of one webshop category, and of every category below it, to the
' webshop, then reports any failures. The caller sets WebshopID, KatId and WithMedia and shows the
' form. Load starts the timer, and its first tick calls IUpdateArticles. That method reads the
' child categories, updates each article row of the current category, and recurses into each
' child. KatId, Kats, iTiefe and bFehler are shared by all levels of that recursion. Each payload
' comes from add_Article and is sent either as a GET URL through WebClient or as a PUT through
' NETRequest, depending on mandant setting 71103.
Imports Sagede.OfficeLine.Data
Imports System.Net
Imports Sagede.Core.Tools
Imports Sagede.Shared.Core

Public Class frmUpdateArticlesByKatId
    Dim i As Integer
    ''' <summary>
    ''' WebshopID, KatId and WithMedia are set by the caller before the form is shown, because the
    ''' timer tick reads them with no further input.
    ''' </summary>
    Public WebshopID As Integer
    Public KatId As Integer
    Public WithMedia As Boolean
    Private iTiefe As Integer = 0
    Private bFehler As Boolean = False
    ''' <summary>
    ''' Holds every category already handled by this form instance and is never cleared. A category
    ''' met a second time therefore skips its articles and jumps to Beenden.
    ''' </summary>
    Dim Kats As New List(Of Integer)
    Private Sub frmUpdateArticlesByKatId_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub


    ''' <summary>
    ''' Recursive; Kat = 0 keeps the KatId set by the caller. iTiefe counts how deep the nesting
    ''' is, and only the outermost call (iTiefe back to 0) closes the form, with the success
    ''' message only when no level had failures (bFehler).
    ''' Failures are collected per call, so every level that had failures shows its own prompt.
    ''' </summary>
    Public Sub IUpdateArticles(Optional Kat As Integer = 0)
        Dim Sql, HTMLPage, Text, EAN, ErrArtikelNummer(), Errors(), ExpURL() As String
        Dim rs, rs2 As Sagede.OfficeLine.Data.IGenericRecordset
        Dim CMD, Credentials As String
        Dim client As New System.Net.WebClient
        ' Fehler is the index of the last recorded failure; -1 means none. ErrArtikelNummer, Errors
        ' and ExpURL are kept the same length.
        Dim Fehler As Integer = -1
        Credentials = GetCredentials()
        ' With no credentials the form closes before iTiefe is raised, so nothing is sent.
        If Credentials = "" Then Me.Close() : Exit Sub
        Me.iTiefe = Me.iTiefe + 1
        If Kat <> 0 Then KatId = Kat
        ' Lists the direct children of the current category. Each child later gets its own
        ' recursive call.
        Sql = "SELECT * FROM jaldetoWebshopKategorien WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & Me.WebshopID & " AND VaterkatID=" & KatId & ""
        rs2 = New GenericRecordset(_mandant.MainDevice)
        rs2.Open(Sql, False)
        ' Do...Loop Until tests at the end, so with no children the body runs once, and with n
        ' children it runs n times. The parent's articles are handled in the first pass. In later
        ' passes KatId holds a category that the recursion has already set and added to Kats, so
        ' the Kats check skips straight to Beenden and only the next child is recursed into.
        Do
            ' Only the base variant (AuspraegungID=0) of articles linked to the current category
            ' through the node table is selected.
            Sql = "SELECT jaldetoWebshopArtikel.*, jaldetoWebshopArtikelNode.KatID, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand from jaldetoWebshopArtikel INNER JOIN KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant INNER JOIN KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikel.Mandant = jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopArtikel.Artikelnummer = jaldetoWebshopArtikelNode.Artikelnummer AND jaldetoWebshopArtikel.WebshopID = jaldetoWebshopArtikelNode.WebshopID WHERE jaldetoWebshopArtikel.Mandant =" & _mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & Me.WebshopID & " AND KHKArtikelVarianten.AuspraegungID=0 AND jaldetoWebshopArtikelNode.KatID = " & KatId & ""
            rs = New GenericRecordset(_mandant.MainDevice)
            rs.Open(Sql, False)
            If Not IsNothing(Kats) Then
                If Kats.Contains(KatId) = True Then
                    GoTo Beenden
                Else
                    Kats.Add(KatId)
                End If
            Else
                Kats.Add(KatId)
            End If

            ' The progress bar restarts for every pass, so it shows progress within one category,
            ' not across the whole tree.
            Me.ProgressBar.Value = 0
            Me.ProgressBar.Step = 1
            Me.ProgressBar.Maximum = rs.RecordCount
            Dim y As Integer = 1
            While Not rs.EOF
                ' When setting 71364 is -1, rows not marked IstSichtbar are skipped, but they
                ' still reach nexti.
                If _mandant.PropertyManager.GetValue(71364) = -1 AndAlso Not ConversionHelper.ToBoolean(rs.Item("IstSichtbar")) Then
                    GoTo nexti
                End If
                Try
                    Me.lblAnzahl.Text = "[" & y & " / " & rs.RecordCount & "]"
                    Me.lblAnzahl.Visible = True
                    ' The user attributes are updated before the ShopwareID check, so they are
                    ' sent even for an article that is skipped next.
                    IUpdateUSERAttr(ConversionHelper.ToString(rs.Item("Artikelnummer")), Me.WebshopID)
                    Dim ArticleID As Integer
                    ArticleID = ConversionHelper.ToInt32(rs.Item("ShopwareID"))
                    If ArticleID = 0 Then
                        MsgBox("Der Artikel " & rs.Item("Artikelnummer") & " konnte nicht ermittelt werden!", MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
                        ' The article is skipped like an invisible one, and the run goes on.
                        GoTo nexti
                    End If
                    If Me.WithMedia = True Then
                        ' In media mode the article's media links are removed and the media
                        ' uploaded again. When setting 71088 is below -1, images and downloads are
                        ' then updated separately, but only for articles that have a Position=1
                        ' entry.
                        iDeleteMediaIdByArticle(ArticleID, 0, False, False)

                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71307)) = -1 Then
                            iDeleteImagesfromArticle(ArticleID)
                        End If
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71309)) = -1 Then
                            iDeleteDownloadsfromArticle(ArticleID)
                        End If
                        UploadMedien(rs.Item("Artikelnummer"), Me.WebshopID, False)
                        If _mandant.PropertyManager.GetValue(71088) < -1 Then
                            Dim dl As GenericDataLookup = New GenericDataLookup(CType(_mandant.MainDevice, GenericDevice).GenericConnection)
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71307)) = -1 Then
                                If ConversionHelper.ToString(dl.GetString("Artikelnummer", "jaldetoWebshopImages", "Mandant=" & _mandant.Id & " AND WebshopID=" & Me.WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs.Item("Artikelnummer")), "'", "''") & "' AND Position=1")) <> "" Then IUpdateImages(Me.WebshopID, ConversionHelper.ToString(rs.Item("Artikelnummer")), True)
                            End If
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71309)) = -1 Then
                                If ConversionHelper.ToString(dl.GetString("Artikelnummer", "jaldetoWebshopDownloads", "Mandant=" & _mandant.Id & " AND WebshopID=" & Me.WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs.Item("Artikelnummer")), "'", "''") & "' AND Position=1")) <> "" Then IUpdateDownloads(Me.WebshopID, ConversionHelper.ToString(rs.Item("Artikelnummer")), True)
                            End If
                        End If

                        ' With 71103 = 0, the payload is appended to a credentials URL with
                        ' mode=15 and id=articles/<ShopwareID>. Otherwise the bare payload is sent
                        ' by PUT. The two add_Article flags are set in opposite ways in the two
                        ' paths when 71088 is below -1.
                        If _mandant.PropertyManager.GetValue(71103) = 0 Then
                            If _mandant.PropertyManager.GetValue(71088) < -1 Then
                                CMD = Credentials & "&mode=15&id=articles/" & ArticleID & "&data=" & add_Article(Me.WebshopID, ConversionHelper.ToString(rs.Item("Artikelnummer")), False, False, False, True)
                            Else
                                CMD = Credentials & "&mode=15&id=articles/" & ArticleID & "&data=" & add_Article(Me.WebshopID, ConversionHelper.ToString(rs.Item("Artikelnummer")), True, True, False, True)
                            End If
                        Else
                            If _mandant.PropertyManager.GetValue(71088) < -1 Then
                                CMD = add_Article(Me.WebshopID, ConversionHelper.ToString(rs.Item("Artikelnummer")), True, True, False, True)
                            Else
                                CMD = add_Article(Me.WebshopID, ConversionHelper.ToString(rs.Item("Artikelnummer")), False, False, False, True)
                            End If
                        End If
                    Else
                        If _mandant.PropertyManager.GetValue(71103) = 0 Then
                            CMD = Credentials & "&mode=15&id=articles/" & ArticleID & "&data=" & add_Article(Me.WebshopID, ConversionHelper.ToString(rs.Item("Artikelnummer")), False, False, False, True)
                        Else
                            CMD = add_Article(Me.WebshopID, ConversionHelper.ToString(rs.Item("Artikelnummer")), False, False, False, True)
                        End If
                    End If

                    ' A failure of the request itself is shown in a message box and does not leave
                    ' the row loop.
                    Try
                        If _mandant.PropertyManager.GetValue(71103) = 0 Then
                            HTMLPage = client.DownloadString(CMD)
                        Else
                            HTMLPage = NETRequest(CMD, "PUT", ArticleID, False)
                        End If

                    Catch ex As System.Exception
                        MsgBox("Der Artikel konnte nicht aktualisiert werden!" & vbNewLine & vbNewLine & "Error: " & HTMLPage & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")

                    End Try

                    HTMLPage = ConversionHelper.ToString(HTMLPage)
                    ' A response counts as a failure when it contains "success":false or lacks the
                    ' word success altogether. For example, {"success":true} passes, while
                    ' {"success":false} and an empty response are recorded.
                    If HTMLPage.Contains("""success"":false") = True Or HTMLPage.Contains("success") = False Then
                        ' For example, the first failure raises Fehler from -1 to 0 and gives each
                        ' array one element.
                        Fehler = Fehler + 1
                        ReDim Preserve ErrArtikelNummer(Fehler)
                        ReDim Preserve Errors(Fehler)
                        ReDim Preserve ExpURL(Fehler)
                        ErrArtikelNummer(Fehler) = ConversionHelper.ToString(rs.Item("Artikelnummer"))
                        Errors(Fehler) = HTMLPage
                        ExpURL(Fehler) = ConversionHelper.ToString(CMD)
                    End If
                Catch ex As System.Exception


                    ' Any other exception in the row, such as one raised while building the
                    ' payload, is recorded with its message and an empty URL. This is because CMD
                    ' may not have been built for this row.
                    Fehler = Fehler + 1
                    ReDim Preserve ErrArtikelNummer(Fehler)
                    ReDim Preserve Errors(Fehler)
                    ReDim Preserve ExpURL(Fehler)

                    ErrArtikelNummer(Fehler) = ConversionHelper.ToString(rs.Item("Artikelnummer"))
                    Errors(Fehler) = ex.Message
                    ExpURL(Fehler) = ""

                End Try

nexti:
                Me.ProgressBar.PerformStep()
                Me.ProgressBar.Refresh()
                Me.Refresh()
                ' Runs for every row, including skipped articles, but not for one whose update
                ' failed: that one keeps its changed flag and is sent again.
                If Fehler = -1 OrElse ErrArtikelNummer(Fehler) <> ConversionHelper.ToString(rs.Item("Artikelnummer")) Then ResetArticleUpdated(rs.Item("Artikelnummer"))
                rs.MoveNext()
                y = y + 1
            End While
Beenden:
            rs.Close()
            ' Each pass recurses into at most one child and then moves on. The recursion changes
            ' the shared KatId, so the next pass's query uses that value.
            If rs2.EOF = False Then
                IUpdateArticles(rs2.Item("KatID"))
                rs2.MoveNext()
            End If
        Loop Until rs2.EOF = True
        rs2.Close()


        ' Lowering iTiefe before these checks means only the outermost call sees 0. Inner levels
        ' return to their caller without closing the form.
        Me.iTiefe = Me.iTiefe - 1
        If Fehler = -1 Then
            If iTiefe = 0 Then
                If Not bFehler Then MsgBox("Die Artikel wurden aktualisiert!", MsgBoxStyle.Information, "Aktualisierung Artikel")
                Me.Close()
            End If

        Else
            bFehler = True
            Select Case MsgBox("Bei der Aktualisierung der Artikel sind Fehler aufgetreten!" & vbNewLine & vbNewLine & "Möchten Sie weitere Informationen?", MsgBoxStyle.Exclamation + vbYesNo + vbDefaultButton2, "Aktualisierung Artikel")

                Case MsgBoxResult.Yes
                    ' The failures of this level only are written to the report file. The file is
                    ' started with the first call and each entry is appended, containing the
                    ' article number, the sent URL and the response.
                    AnfangTextFile("Fehler_KatAktualisierung.txt")
                    For i As Integer = 0 To Fehler
                        TextinTextFile(ErrArtikelNummer(i) & vbNewLine & vbNewLine & "Übergabe:" & vbNewLine & ExpURL(i) & vbNewLine & vbNewLine & "Rückgabe:" & vbNewLine & Errors(i), "Fehler_KatAktualisierung.txt")
                    Next
                    ' The folder from setting 71067 is joined to the file name directly, with no
                    ' separator added.
                    System.Diagnostics.Process.Start(_mandant.PropertyManager.GetValue(71067) & "Fehler_KatAktualisierung" & ".txt")
                Case MsgBoxResult.No
            End Select
            If iTiefe = 0 Then Me.Close()

        End If
    End Sub

    ''' <summary>
    ''' The update runs from the message loop once Load has returned. It passes no category, so the
    ''' caller's KatId is used.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If i = 0 Then
            ' Stopping the timer before the long call keeps further ticks from starting a second
            ' run.
            Timer.Stop()
            IUpdateArticles()
        End If
    End Sub
End Class
