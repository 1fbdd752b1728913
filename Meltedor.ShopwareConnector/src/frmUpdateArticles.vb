' Pushes the shop's article rows to a Shopware shop one article at a time, where each row is
' joined with its ERP article and that article's base variant. Loading the form starts a timer,
' and the first tick runs the update. For each row the update refreshes user attributes and, if
' asked, clears and re-uploads media. It then builds the article payload and sends it either as a
' GET with the data in the query string or as a REST PUT. Responses without a success marker are
' gathered in three parallel arrays and can be written to a text file, while successful articles
' have their changed flag reset. The form closes itself when the run ends or is cut short.
Imports System.Net
Imports System.Net.Mail
Imports System.Math
Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Tools
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Partial Public Class frmUpdateArticles
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' The tick handler starts the update only while i is 0.
    ''' </summary>
    Dim i As Int32
    ''' <summary>
    ''' Selects which shop's article rows are read, and is passed to every payload and media call.
    ''' </summary>
    Public WebshopID As Int32
    ''' <summary>
    ''' When true, each article's shop media are deleted before the payload is built. The payload is
    ''' then built with True for the second and third flags instead of Nothing.
    ''' </summary>
    Public WithMedia As Boolean
    ''' <summary>
    ''' When true, only rows whose Updated column is -1 are selected.
    ''' </summary>
    Public geaendert As Boolean
    ''' <summary>
    ''' Only read inside the WithMedia branch, where it triggers UploadMedien for each article.
    ''' </summary>
    Public MediaUpload As Boolean

    ''' <summary>
    '''     Konstruktur
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    '''     Timer starten
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub frmUpdateArticles_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The update runs from the first timer tick, after this load handler has returned.
        Timer.Start()
    End Sub

    ''' <summary>
    '''     Artikel aktualisieren
    ''' </summary>
    Public Sub IUpdateArticles()

        Dim sql As String
        Dim rs As IGenericRecordset
        Dim Client As WebClient = New WebClient
        Dim response As String
        Dim Credentials As String
        ' ErrString, ErrArtikelNummer and ErrArtikelData are parallel arrays indexed 0 to
        ' intfehler, so one index gives the response, article number and request of one failure.
        Dim ErrString() As String
        Dim ErrArtikelNummer() As String
        Dim ErrArtikelData() As String
        Dim intfehler As Integer
        Dim intartikel As Integer

        ' intfehler is the index of the last stored failure, and -1 means none. After two failures
        ' it is 1 and each array has two elements.
        intfehler = -1

        ' An empty Credentials ends the update and closes the form before any query runs. In CSV
        ' mode Credentials is also the start of every request URL.
        Credentials = GetCredentials()
        If Credentials = "" Then
            Close()
            Exit Sub
        End If

        ' Only the base variant (AuspraegungID=0) of each article is joined. Client and shop IDs
        ' are concatenated into the SQL text.
        sql = "SELECT jaldetoWebshopArtikel.*, KHKArtikel.*, KHKArtikelVarianten.ABCKlasse, KHKArtikelVarianten.AuspraegungID, KHKArtikelVarianten.EANNummer, KHKArtikelVarianten.Gewicht, KHKArtikelVarianten.GewichtLME, KHKArtikelVarianten.HatZubehoer, KHKArtikelVarianten.Hauptlieferant, KHKArtikelVarianten.LagerbestandOhneDispo, KHKArtikelVarianten.LagerbestandVerfuegbar, KHKArtikelVarianten.Meldebestand, KHKArtikelVarianten.Wiederbeschaffungszeit, KHKArtikelVarianten.Lagerbestand FROM jaldetoWebshopArtikel INNER JOIN KHKArtikel ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikel.Artikelnummer AND jaldetoWebshopArtikel.Mandant = KHKArtikel.Mandant INNER JOIN KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant WHERE jaldetoWebshopArtikel.Mandant =" & _mandant.Id & " AND jaldetoWebshopArtikel.WebshopID =" & WebshopID & " AND KHKArtikelVarianten.AuspraegungID=0"
        If geaendert = True Then
            sql = sql & " AND jaldetoWebshopArtikel.Updated=-1"
        End If

        rs = New GenericRecordset(_mandant.MainDevice)
        rs.Open(sql, False)
        ProgressBar.Step = 1
        ' The bar's maximum is the row count, and each processed row advances it by one step.
        ProgressBar.Maximum = rs.RecordCount
        intartikel = 1
        While Not rs.EOF
            lblAnzahl.Text = "[" & intartikel & " / " & rs.RecordCount & "]"
            lblAnzahl.Visible = True

            ' This runs before the shop ID is checked, so it also runs for an article that then
            ' stops the run.
            Call IUpdateUSERAttr(ConversionHelper.ToString(rs("Artikelnummer")), WebshopID)
            Dim iShopwareID As Integer = ConversionHelper.ToInt32(rs("ShopwareID"))
            ' Without a shop ID the whole run stops here. The remaining articles are skipped, no
            ' error log is offered and the form closes.
            If iShopwareID = 0 Then
                MsgBox("Der Artikel " & rs("Artikelnummer") & " konnte nicht ermittelt werden!", MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
                Close()
                Exit Sub
            End If


            Dim sRequest As String
            If WithMedia = True Then

                Call DeleteMedia.iDeleteMediaIdByArticle(iShopwareID, WebshopID, Nothing, Nothing)

                ' An Integer compared with True converts True to -1, so this branch runs only when
                ' setting 71307 is exactly -1. The same holds for setting 71309 below.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71307)) = True Then
                    Call DeleteMedia.iDeleteImagesfromArticle(iShopwareID)
                End If

                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71309)) = True Then
                    Call DeleteMedia.iDeleteDownloadsfromArticle(iShopwareID)
                End If

                If MediaUpload = True Then
                    Call UploadMedien(rs("Artikelnummer"), WebshopID, Nothing)
                End If

                ' The media-manager upload runs when setting 71088 is below -1, for example -2 or
                ' -4.
                If _mandant.PropertyManager.GetValue(71088) < -1 Or _mandant.PropertyManager.GetValue(71088) = -4 Then

                    Dim genDevice As IGenericConnection = CType(_mandant.MainDevice, GenericDevice).GenericConnection
                    ' One lookup object serves both the image and the download queries for this
                    ' article.
                    Dim genLookup As GenericDataLookup = New GenericDataLookup(genDevice)

                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71307)) = True Then
                        'Bilder hochladen mit Media-Manager
                        Dim strImage As String = ConversionHelper.ToString(genLookup.GetString("Artikelnummer", "jaldetoWebshopImages", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "' AND Position=1"))

                        ' An empty lookup result means there is no first image, so no upload is
                        ' attempted.
                        If Not strImage = "" Then
                            Call UpdateArticles.IUpdateImages(WebshopID, ConversionHelper.ToString(rs("Artikelnummer")), True)
                        End If
                    End If

                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71309)) = True Then
                        'Downloads hochladen mit Media-Manager
                        Dim strDownload As String = ConversionHelper.ToString(genLookup.GetString("Artikelnummer", "jaldetoWebshopDownloads", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "' AND Position=1"))

                        If Not strDownload = "" Then
                            Call UpdateArticles.IUpdateDownloads(WebshopID, ConversionHelper.ToString(rs("Artikelnummer")), True)
                        End If
                    End If
                End If

                ' In CSV mode the data travels in the query string of a GET request. Otherwise
                ' sRequest holds the body for a PUT.
                If _mandant.PropertyManager.GetValue(71103) = 0 Then
                    'Aktualisierung als CSV-Datei
                    sRequest = Credentials & "&mode=15&id=articles/" & iShopwareID & "&data=" & AddArticles.add_Article(WebshopID, ConversionHelper.ToString(rs("Artikelnummer")), True, True, Nothing, True)

                Else
                    'Aktualisierung über REST-API
                    sRequest = AddArticles.add_Article(WebshopID, ConversionHelper.ToString(rs("Artikelnummer")), True, True, Nothing, True)

                End If


            Else

                ' Without media, add_Article receives Nothing for the second and third flags.
                If _mandant.PropertyManager.GetValue(71103) = 0 Then
                    'Aktualisierung als CSV-Datei
                    sRequest = Credentials & "&mode=15&id=articles/" & iShopwareID & "&data=" & AddArticles.add_Article(WebshopID, ConversionHelper.ToString(rs("Artikelnummer")), Nothing, Nothing, Nothing, True)

                Else
                    'Aktualisierung über REST-API
                    sRequest = AddArticles.add_Article(WebshopID, ConversionHelper.ToString(rs("Artikelnummer")), Nothing, Nothing, Nothing, True)

                End If
            End If

            ' Setting 71103 picks both how the request was built above and how it is sent here, so
            ' the two tests must stay in step.
            Try
                If _mandant.PropertyManager.GetValue(71103) = 0 Then
                    'über CSV-Datei
                    response = Client.DownloadString(sRequest)

                Else
                    'über REST-API
                    response = NETRequest(sRequest, "PUT", iShopwareID, Nothing)

                End If

            Catch ex As Exception
                ' After the message, response is cleared so the check below counts this article as
                ' a failure.
                MsgBox("Der Artikel konnte nicht aktualisiert werden!" & vbCrLf & vbCrLf & "Error: " & response & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
                response = ""
            End Try

            ' A response is a failure if it contains "success":false or lacks the word success
            ' entirely, so an empty response always counts.
            If response.Contains("""success"":false") Or Not response.Contains("success") Then
                intfehler = intfehler + 1
                ' Each failure grows all three arrays by one, keeping their indexes aligned.
                ReDim Preserve ErrArtikelNummer(intfehler)
                ReDim Preserve ErrString(intfehler)
                ReDim Preserve ErrArtikelData(intfehler)
                ErrArtikelNummer(intfehler) = ConversionHelper.ToString(rs("Artikelnummer"))
                ErrString(intfehler) = response
                ' In CSV mode the stored request is the whole URL, credentials included.
                ErrArtikelData(intfehler) = ConversionHelper.ToString(sRequest)
            Else
                ' Only an article that went through loses its changed flag; a failed one is sent
                ' again by the next run.
                ResetArticleUpdated(rs("Artikelnummer"))
            End If

            ' Refreshing the bar, the label and the form keeps the display current while the loop
            ' blocks the UI thread.
            ProgressBar.PerformStep()
            ProgressBar.Refresh()
            Refresh()
            rs.MoveNext()
            intartikel = intartikel + 1
        End While
        rs.Close()

        ' intfehler still at -1 means every selected article returned success.
        If intfehler = -1 Then
            MsgBox("Die Artikel wurden aktualisiert!", MsgBoxStyle.Information, "Aktualisierung Artikel")
            Close()
        Else
            Select Case MsgBox("Bei der Aktualisierung der Artikel sind Fehler aufgetreten!" & vbCrLf & vbCrLf & "Möchten Sie weitere Informationen?", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Aktualisierung Artikel")
                Case MsgBoxResult.Yes
                    AnfangTextFile("Fehler_ArtikelAktualisierung.txt")
                    ' intartikel is reused as the log index now that the row loop is finished.
                    For intartikel = 0 To intfehler
                        TextinTextFile(ErrArtikelNummer(intartikel) & vbCrLf & vbCrLf & "Übergabe:" & vbCrLf & ErrArtikelData(intartikel) & vbCrLf & vbCrLf & "Rückgabe:" & vbCrLf & ErrString(intartikel), "Fehler_ArtikelAktualisierung.txt")
                    Next
                    ' Opens the log with the program associated with .txt, using the folder from
                    ' setting 71067 plus the file name.
                    Process.Start(_mandant.PropertyManager.GetValue(71067) & "Fehler_ArtikelAktualisierung" & ".txt")
                Case MsgBoxResult.No
            End Select
            Close()
        End If

    End Sub
    ''' <summary>
    '''     Timer
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        ' Stopping the timer before calling the update keeps later ticks from starting it again.
        If i = 0 Then
            Timer.Stop()
            IUpdateArticles()
        End If
    End Sub
End Class
