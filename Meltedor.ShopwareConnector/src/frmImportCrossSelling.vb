' Downloads the shop's article list, saves it as Articles.xml, reads the article IDs back through
' ReadArticles, and for each ID that has a jaldetoWebshopArtikel row fetches the article and
' rebuilds its similar-article and accessory rows. The first timer tick runs IImportCrossSelling
' once. It brackets the run with AnfangFehlerTextFile and EndeFehlerTextFile and shows progress
' per ID. ImportCrossSelling writes per-article errors to the same text file through
' TextinTextFile, while download, lookup and parsing errors are logged and shown in a message box.
Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Shared

Public Class frmImportCrossSelling
    Dim i As Integer
    Public ArticleIDs() As String ' Artikel-Datei öffnen, Einträge bei der idArtikel auslesen, Funktion starten
    ''' <summary>
    ''' Set by the constructor; limits every delete, insert and Artikelnummer lookup in
    ''' ImportCrossSelling.
    ''' </summary>
    Dim WebshopID As Integer
    Dim sFehler As String

    Public Sub New(ByVal PWebshopID As Integer)
        Me.InitializeComponent()
        WebshopID = PWebshopID
    End Sub

    Private Sub frmImportCrossSelling_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        ' Stopping the timer before the call makes the import run only once, after the form has
        ' loaded.
        If i = 0 Then
            Timer.Stop()
            IImportCrossSelling()
        End If
    End Sub

    Private Sub IImportCrossSelling()
        Dim oWebClient As New System.Net.WebClient
        Dim sUrl, sData, sUrlCredentials As String
        Dim iCounter As Integer = 0
        Dim oConnection As IGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim oLookup As New GenericDataLookup(oConnection)

        ' Einstellungen
        sUrlCredentials = GetCredentials()
        ' Without credentials nothing is downloaded, no error file is started and the form closes.
        If sUrlCredentials = "" Then Me.Close() : Exit Sub

        sFehler = ""
        ' Opened before any article is processed; ImportCrossSelling writes into the same file
        ' name, and EndeFehlerTextFile below still runs when the outer catch has ended the loop.
        AnfangFehlerTextFile("ImportCrossSelling.txt")

        sUrl = sUrlCredentials + "&mode=50"
        ' Open the web page.
        sData = oWebClient.DownloadString(sUrl)

        ' Get the names.
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlRootNode As System.Xml.XmlElement = xmlDoc.CreateElement("RootNode")

        Try
            ' Articles.xml must be saved first, because ReadArticles loads the IDs from this file
            ' rather than from sData.
            xmlDoc = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(sData, "RootNode")
            xmlDoc.Save(Convert.ToString(_Mandant.PropertyManager.GetValue(71067)) + "Articles.xml")
            ReadArticles(ArticleIDs)
            ' Both branches set Maximum to the ID count, so each PerformStep covers one article.
            If ArticleIDs.Length = 1 Then
                ProgressBar.Maximum = 1
            Else
                ProgressBar.Maximum = ArticleIDs.Length
            End If
            ProgressBar.Step = 1
            Do Until iCounter = ArticleIDs.Length

                ' An empty entry shows its index twice, e.g. [0 / 0]; otherwise index 4 of 20
                ' shows [5 / 20].
                If ArticleIDs(iCounter) = vbNullString Then
                    lblAnzahl.Text = "[" + CStr(iCounter) + " / " + CStr(iCounter) + "]"
                Else
                    lblAnzahl.Text = "[" & iCounter + 1 & " / " & ArticleIDs.Length & "]"
                End If

                lblAnzahl.Visible = True

                Try
                    ' Only IDs that already have a jaldetoWebshopArtikel row for this Mandant are
                    ' imported. CLng throws on an empty or non-numeric ID; the catch below logs it
                    ' and the loop goes on.
                    If ConversionHelper.ToInt32(oLookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant=" & _Mandant.Id & " AND ShopwareID=" & CLng(ArticleIDs(iCounter)) & "")) Then
                        ' Open the web page.
                        sUrl = sUrlCredentials + "&mode=51&id=" + ArticleIDs(iCounter)
                        sData = oWebClient.DownloadString(sUrl)

                        Try
                            Dim dictJson As System.Web.Script.Serialization.JavaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                            Dim dictArticle As Dictionary(Of String, Object)
                            dictArticle = dictJson.Deserialize(Of Dictionary(Of String, Object))(sData)

                            Call ImportCrossSelling(dictArticle)

                        Catch ex As Exception
                            Logger.LogInformation("ArticleID: " + ArticleIDs(iCounter) + "|" & ex.Message)
                            MsgBox(ex.Message + vbNewLine + "ArticleID: " + ArticleIDs(iCounter), MsgBoxStyle.Exclamation, "Fehler Import")
                        End Try
                    End If

                Catch ex As Exception
                    Logger.LogInformation("ArticleID: " + ArticleIDs(iCounter) + "|" & ex.Message)
                    MsgBox(ex.Message + vbNewLine + "ArticleID: " + ArticleIDs(iCounter), MsgBoxStyle.Exclamation, "Fehler Import")
                End Try

                ProgressBar.PerformStep()
                ProgressBar.Refresh()
                Me.Refresh()

                iCounter += 1
            Loop

        Catch ex As Exception
            ' Reaching this catch ends the whole loop; ArticleIDs is Nothing when ReadArticles
            ' failed before adding any ID, so the log then carries no ID.
            Logger.LogInformation("ArticleID: " + If(ArticleIDs Is Nothing, "", ArticleIDs(iCounter)) + "|" & ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler")
        End Try

        EndeFehlerTextFile("ImportCrossSelling.txt")

        Me.Close()

    End Sub

    ''' <summary>
    ''' IDs is filled in place: each child of RootNode whose first child is named id adds that
    ''' child's text, e.g. &lt;data&gt;&lt;id&gt;17&lt;/id&gt;...&lt;/data&gt; adds 17. ReDim
    ''' Preserve grows the array by one per match; with no match it becomes a one-element array
    ''' holding Nothing.
    ''' </summary>
    Private Sub ReadArticles(ByRef IDs As String())
        ' Read the names from an XML file into an array.
        Dim strFilePath As String
        Dim xml_doc As System.Xml.XmlDocument
        Dim parent_node As System.Xml.XmlNode
        Dim nodes As System.Xml.XmlNodeList
        Dim obj As Object
        Dim i As Integer = 0

        ' Einstellungen
        strFilePath = Convert.ToString(_Mandant.PropertyManager.GetValue(71067)) + "Articles.xml"
        ' Open the XML file.
        xml_doc = New System.Xml.XmlDocument
        xml_doc.Load(strFilePath)

        ' Get the names.
        Try
            ' If RootNode is missing or a child has no child nodes, the catch shows a message and
            ' IDs keeps only the entries added so far, possibly none.
            parent_node = xml_doc.SelectSingleNode("RootNode")
            nodes = parent_node.ChildNodes

            For Each obj In nodes
                parent_node = obj
                If parent_node.FirstChild.Name = "id" Then
                    ReDim Preserve IDs(i)
                    IDs(i) = parent_node.FirstChild.InnerText
                    i = i + 1
                End If
            Next obj
            If i = 0 Then ReDim Preserve IDs(i)
        Catch ex As Exception
            MsgBox("Knoten in der XML-Datei nicht gefunden", MsgBoxStyle.Critical, "Articles.xml")
        End Try

    End Sub

    ''' <summary>
    ''' Replaces an article's rows by delete-then-insert keyed on Mandant, WebshopID and the article
    ''' number, so rerunning it for the same article leaves one row per listed entry rather than
    ''' duplicates.
    ''' </summary>
    Private Sub ImportCrossSelling(ByVal dictArticle As Dictionary(Of String, Object))
        Dim oConnection As IGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim oLookup As New GenericDataLookup(oConnection)
        Dim sArtikelnummer As String
        Dim sSQL As String
        Dim iPos As Integer = 0
        Dim iCounter As Integer = 0
        Dim iAnzahl, iASId As Integer
        Dim sASArtikelnummer As String
        Dim sUrlCredentials As String

        sArtikelnummer = dictArticle("data")("mainDetail")("number")

        ' When setting 71150 is -1, the suffix from the last underscore is dropped: AB100_2
        ' becomes AB100, X_Y_3 becomes X_Y, and a number without underscore stays as is.
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71150)) = -1 Then
            iPos = InStrRev(sArtikelnummer, "_")
            If iPos > 0 Then
                sArtikelnummer = Mid(sArtikelnummer, 1, iPos - 1)
            End If
        End If

        ' Einstellungen
        sUrlCredentials = GetCredentials()
        ' Without credentials the article's stored rows are left untouched.
        If sUrlCredentials = "" Then Exit Sub

        Try
            ' The similar and related blocks are guarded separately: if data.similar is absent,
            ' the count fails before the DELETE so the old rows stay, and the related block still
            ' runs.
            iAnzahl = dictArticle("data")("similar").count()
            sSQL = "DELETE FROM jaldetoWebshopArtikelAehnlicheArtikel WHERE Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(sArtikelnummer, "'", "''") & "'"
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

            ' If one insert fails, rows inserted before it remain and the later entries are
            ' skipped; the error goes to the text file.
            For iCounter = 0 To iAnzahl - 1
                iASId = dictArticle("data")("similar")(iCounter)("id")
                ' The Artikel column gets the linked article's number as stored in
                ' jaldetoWebshopArtikel for the same Mandant and WebshopID.
                sASArtikelnummer = ConversionHelper.ToString(oLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & " AND ShopwareID=" & iASId & ""))

                ' Quotes are doubled for the string literals, so O'Neil is written as O''Neil;
                ' iASId is an integer and goes in unquoted.
                sSQL = "INSERT INTO jaldetoWebshopArtikelAehnlicheArtikel(Mandant, WebshopID, Artikelnummer, ShopwareID, Artikel)" + " VALUES(" & _Mandant.Id() & "," + WebshopID.ToString() + ",'" + Replace(sArtikelnummer, "'", "''") + "'," & iASId & ",'" + Replace(sASArtikelnummer, "'", "''") + "')"
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

            Next iCounter

        Catch ex As Exception
            TextinTextFile(sArtikelnummer + ": " + vbCrLf + ex.Message, "ImportCrossSelling.txt")
        End Try

        Try
            ' Same delete-and-insert as above, for data.related and the accessory table.
            iAnzahl = dictArticle("data")("related").count()
            sSQL = "DELETE FROM jaldetoWebshopArtikelZubehoer WHERE Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(sArtikelnummer, "'", "''") & "'"
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

            For iCounter = 0 To iAnzahl - 1
                iASId = dictArticle("data")("related")(iCounter)("id")
                sASArtikelnummer = ConversionHelper.ToString(oLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & " AND ShopwareID=" & iASId & ""))

                sSQL = "INSERT INTO jaldetoWebshopArtikelZubehoer(Mandant, WebshopID, Artikelnummer, ShopwareID, Artikel)" + " VALUES(" & _Mandant.Id() & "," + WebshopID.ToString() + ",'" + Replace(sArtikelnummer, "'", "''") + "'," & iASId & ",'" + Replace(sASArtikelnummer, "'", "''") + "')"
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

            Next iCounter

        Catch ex As Exception
            TextinTextFile(sArtikelnummer + ": " + vbCrLf + ex.Message, "ImportCrossSelling.txt")
        End Try

    End Sub

End Class
