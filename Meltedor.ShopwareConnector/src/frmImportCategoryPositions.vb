' Downloads the shop's category list, saves it as Categories.xml, then fetches each category ID
' returned by AddCategories.GetIDsCategories that has a jaldetoWebshopKategorien row for this
' Mandant and WebshopID, and writes its position into that row. Load starts the timer, and the
' first tick runs IImportCategoryPositions, which uses the field i as its loop index. After the
' loop, the form updates KHKTan and closes itself.
Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Tools
Imports System.Web.Script.Serialization

''' <summary>
''' Progress dialog that stores each category's shop position in jaldetoWebshopKategorien.
''' </summary>
Public Class frmImportCategoryPositions
    Dim i As Integer
    Public CatIDs() As String
    Dim WebshopID As Integer

    Public Sub New(ByVal PWebshopID As Integer)
        Me.InitializeComponent()
        WebshopID = PWebshopID
    End Sub

    Private Sub frmImportCategoryPositions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub

    Public Sub IImportCategoryPositions()
        Dim oWebClient As New System.Net.WebClient
        Dim sUrl, sData, sKatID, sSQL, sUrlCredentials As String
        Dim oSerializer As JavaScriptSerializer = New JavaScriptSerializer()
        Dim aKatIDs() As String
        Dim strSQLUpdate As String
        Dim oRecordset As IGenericRecordset
        Dim oConnection As IGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim oLookup As New GenericDataLookup(oConnection)

        ' Einstellungen
        sUrlCredentials = GetCredentials()
        ' With no credentials nothing is fetched or written and the form closes at once.
        If sUrlCredentials = "" Then Me.Close() : Exit Sub

        sUrl = sUrlCredentials + "&mode=20&section=categories"
        ' Open the web page.
        sData = oWebClient.DownloadString(sUrl)

        ' Get the names.
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlRootNode As System.Xml.XmlElement = xmlDoc.CreateElement("RootNode")

        ' The JSON becomes XML under RootNode and is written using the path prefix from
        ' PropertyManager setting 71067 before the IDs are collected.
        xmlDoc = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(sData, "RootNode")
        xmlDoc.Save(Convert.ToString(_Mandant.PropertyManager.GetValue(71067)) + "Categories.xml")

        ProgressBar.Step = 1

        AddCategories.GetIDsCategories(aKatIDs)

        ' Both branches set Maximum to the ID count, so with Step 1 each PerformStep advances one
        ' ID.
        If aKatIDs.Length = 1 Then
            ProgressBar.Maximum = 1
        Else
            ProgressBar.Maximum = aKatIDs.Length
        End If
        Do Until i = aKatIDs.Length
            ' An empty entry shows its index twice, e.g. index 3 gives [3 / 3]; otherwise index 3
            ' of 10 shows [4 / 10].
            If aKatIDs(i) = vbNullString Then
                lblAnzahl.Text = "[" + CStr(i) + " / " + CStr(i) + "]"
            Else
                lblAnzahl.Text = "[" & i + 1 & " / " & aKatIDs.Length & "]"
            End If

            lblAnzahl.Visible = True

            ' AndAlso keeps CLng away from empty IDs; the looked-up KatID is used as a Boolean, so
            ' a zero result skips the category.
            If aKatIDs(i) <> vbNullString AndAlso ConversionHelper.ToInt32(oLookup.GetInt32("KatID", "jaldetoWebshopKategorien", "Mandant=" & _Mandant.Id & " AND WebshopID = " & WebshopID & " AND KatID=" & CLng(aKatIDs(i)) & "")) Then
                sSQL = "SELECT KatID,Mandant,WebshopID,KategorienName,Position FROM jaldetoWebshopKategorien WHERE Mandant=" & _Mandant.Id & " AND WebshopID = " & WebshopID & " AND KatID=" & CLng(aKatIDs(i)) & ""

                oRecordset = New GenericRecordset(_Mandant.MainDevice)
                oRecordset.Open(sSQL, False)
                Try

                    sKatID = "categories/" & aKatIDs(i)
                    sUrl = sUrlCredentials + "&mode=20&section=" + sKatID
                    ' Open the web page.
                    sData = oWebClient.DownloadString(sUrl)

                    Dim dictJson As System.Web.Script.Serialization.JavaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                    Dim dictCategory As Dictionary(Of String, Object)
                    dictCategory = dictJson.Deserialize(Of Dictionary(Of String, Object))(sData)

                    ' An error reading data.position or writing here is dropped, so that category
                    ' keeps its old values and the loop goes on; Finally still closes the
                    ' recordset.
                    Try
                        oRecordset.Item("Position") = ConversionHelper.ToDecimal(dictCategory("data")("position"))
                        oRecordset.Update()

                        ' ImportPosition is reset only after the new Position has been saved.
                        strSQLUpdate = "UPDATE jaldetoWebshopKategorien SET ImportPosition = 0 WHERE Mandant=" & _Mandant.Id & " AND WebshopID = " & WebshopID & " AND KatID=" & oRecordset.Item("KatID") & ""
                        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQLUpdate)

                    Catch ex As Exception
                    End Try

                Finally
                    oRecordset.Close()
                    oRecordset = Nothing
                End Try

            End If

            ProgressBar.PerformStep()
            ProgressBar.Refresh()
            Me.Refresh()
            ' The 100 ms pause per ID adds about 5 seconds for 50 IDs.
            System.Threading.Thread.Sleep(100)
            i += 1
        Loop

        strSQLUpdate = "UPDATE KHKTan SET Tan=" + CStr(AddCategories.get_MaxKatID()) + " WHERE Mandant=" & _Mandant.Id & " AND Tabelle='jaldetoWebshopKategorien'"
        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQLUpdate)
        Me.Close()
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        ' The timer is stopped before the call, so the blocking import runs once, after the form
        ' has loaded.
        If i = 0 Then
            Timer.Stop()
            IImportCategoryPositions()
        End If
    End Sub

End Class
