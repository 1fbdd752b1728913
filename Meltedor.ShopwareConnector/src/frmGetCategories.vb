Imports System.Web.Script.Serialization
Imports System.Net
Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.ProxyData
Imports Sagede.OfficeLine.Interop
Imports Sagede.Core.Tools
Imports Sagede.Core.Tools.ConversionHelper
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Wawi.BelegBasic
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports Sagede.OfficeLine.Wawi.Tools
Imports Meltedor.Billsafe.Connector

''' <summary>
''' Dialog form that imports the shop's categories into the local category table. The work starts
''' from the first timer tick after loading, and the form closes itself when done or when no
''' credentials exist.
''' </summary>
Public Class frmGetCategories
    ''' <summary>
    ''' Loop position of IGetCategories. Because it is a field, it also tells Timer_Tick whether the
    ''' import has already begun.
    ''' </summary>
    Private i As Integer   'Counter für Kategorien updaten
    Public CatIDs() As String

    Private Sub frmGetCategories_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starting a timer here, instead of importing directly, lets the form appear first; the
        ' import then runs from a tick delivered by the message loop.
        Timer.Start()
    End Sub

    Public Sub IGetCategories()
        Dim lpCatIDs() As String
        Dim myClient As New Net.WebClient
        Dim Body, URL, strCredentials As String
        Dim javaScriptSerializer As JavaScriptSerializer = New JavaScriptSerializer()
        Dim response As Dictionary(Of String, Object)
        Dim sString, sString2 As String
        'DB
        Dim lpRS As IGenericRecordset
        Dim oConn As IGenericConnection = CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection
        'Connector-File
        Dim Connector As GenericDataLookup = New GenericDataLookup(oConn)

        ' The credentials string serves as the request URL prefix. When it is empty nothing can be
        ' requested, so the form closes at once.
        strCredentials = Tools.GetCredentials()

        If strCredentials = "" Then
            Me.Close()
            Exit Sub
        End If

        URL = strCredentials & "&mode=20" & "&section=categories"

        Body = (myClient.DownloadString(URL))

        ' Text as XML
        Dim node As XmlDocument = New XmlDocument

        Dim root As XmlElement = node.CreateElement("RootNode")
        ' DeserializeXmlNode needs a root element name because the JSON reply may have several
        ' top-level properties; everything ends up under RootNode.
        node = JsonConvert.DeserializeXmlNode(Body, "RootNode")

        ' Written to the folder given by property 71067 before GetIDsCategories fills lpCatIDs.
        node.Save(Convert.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71067)) & "Categories.xml")
        ProgressBar.Step = 1
        AddCategories.GetIDsCategories(lpCatIDs)
        If lpCatIDs.Length = 1 Then
            ProgressBar.Maximum = 1
        Else
            ProgressBar.Maximum = lpCatIDs.Length
        End If

        ' Runs from the current value of i up to the array length. An empty array skips the loop
        ' and goes straight to the counter update.
        Do Until i = lpCatIDs.Length
            ' Progress label: for example, the third of 10 IDs shows [3 / 10], while an empty
            ' entry shows its index on both sides.
            If (lpCatIDs(i)) = Nothing Then
                lblAnzahl.Text = "[" & i & " / " & i & "]"
            Else
                lblAnzahl.Text = "[" & i + 1 & " / " & lpCatIDs.Length & "]"
            End If
            lblAnzahl.Visible = True
            Dim lpCatID As Integer = ConversionHelper.ToInt32(lpCatIDs(i))

            'check if already imported
            If (ConversionHelper.ToInt32(Connector.GetInt32("KatID", "jaldetoWebshopKategorien", "Mandant=" & ShopwareConnector._mandant.Id & " AND KatID=" & lpCatID))) Then
                sString2 = "SELECT KatID,Mandant,WebshopID,KategorienName FROM jaldetoWebshopKategorien WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND KatID=" & lpCatID
                lpRS = New GenericRecordset(ShopwareConnector._mandant.MainDevice)

                lpRS.Open(sString2, False)
                Try

                    Dim Tabelle As String = "categories/" & lpCatIDs(i)
                    URL = strCredentials & "&mode=20" & "&section=" & Tabelle

                    Body = (myClient.DownloadString(URL))

                    ' Text as XML
                    Dim node2 As XmlDocument = New XmlDocument

                    Dim root2 As XmlElement = node.CreateElement("RootNode")

                    ' An error while parsing or updating one category is shown and the loop goes
                    ' on; the Finally still closes the recordset.
                    Try
                        node2 = JsonConvert.DeserializeXmlNode(Body, "RootNode")

                        node2.Save(Convert.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71067)) & "Category.xml")
                        AddCategories.UpdateCategory(lpRS)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try

                Finally
                    lpRS.Close()
                    lpRS = Nothing
                End Try
            Else
                'Prüfen ob Artikel in Shopware angelegt ist bzw. die Kategorie zugewiesen ist
                If (lpCatIDs(i) = 1) Then
                Else
                    'Solange alle Kategorien durchlaufen wie diese nicht gefunden wurde
                    Dim hitRate As Boolean = False        'Treffer in Shopware gefunden
                    ' Collects the distinct KatIDs that this mandant's webshop rows refer to. A
                    ' category is downloaded and imported only when its ID is not among them.
                    sString2 = "SELECT KatID FROM jaldetoWebshop WHERE KatID IS NOT NULL AND Mandant=" & ShopwareConnector._mandant.Id & " GROUP BY KatID"
                    lpRS = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
                    lpRS.Open(sString2, False)
                    While Not lpRS.EOF
                        If lpCatIDs(i) = ConversionHelper.ToInt32(lpRS("KatID")) Then
                            hitRate = True
                            Exit While
                        End If
                        lpRS.MoveNext()
                    End While
                    lpRS.Close()
                    If Not hitRate Then
                        Dim Tabelle2 As String = "categories/" & lpCatIDs(i)
                        URL = strCredentials & "&mode=20" & "&section=" & Tabelle2

                        Body = (myClient.DownloadString(URL))

                        ' Text as XML
                        Dim node3 As XmlDocument = New XmlDocument

                        Dim root3 As XmlElement = node.CreateElement("RootNode")

                        Try
                            node3 = JsonConvert.DeserializeXmlNode(Body, "RootNode")

                            node3.Save(Convert.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71067)) & "Category.xml")
                            AddCategories.ImportCategories(node3)
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                    End If
                End If

            End If

            ' The loop runs on the UI thread, so explicit Refresh calls are needed to repaint the
            ' progress. The 100 ms pause adds at least 5 seconds for 50 categories.
            ProgressBar.PerformStep()
            ProgressBar.Refresh()
            Me.Refresh()
            Threading.Thread.Sleep(100)

            i += 1

        Loop

        ' Sets the stored Tan value for the category table to the highest KatID present after the
        ' import.
        Dim sString3 As String = "UPDATE KHKTan SET Tan=" & AddCategories.get_MaxKatID() & " WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Tabelle='jaldetoWebshopKategorien'"

        CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sString3)
        Me.Close()

    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick

        ' Stopping the timer before the long import, and checking i, keeps a later tick from
        ' starting it again, for instance while a MsgBox inside the loop is pumping messages.
        If (i = 0) Then
            Timer.Stop()
            IGetCategories()
        End If

    End Sub
End Class
