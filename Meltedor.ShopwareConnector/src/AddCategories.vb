' Keeps the web shop categories in jaldetoWebshopKategorien in step with a remote shop, with the
' shared _mandant object supplying the database device and the mandant properties. IAddCategory
' reads one stored row, has add_Category turn it into either a semicolon-separated key=value
' string or a JSON object, and sends it in the query string of a single HTTP GET. add_CatId copies
' every category of one shop to another under fresh KatIDs taken from get_MaxKatID. For each row
' it writes the local copy through AddSubshopCategory first, because IAddCategory reads that row
' back. ImportCategories, UpdateCategory and GetIDsCategories take category data from XML files in
' a directory named by mandant property 71067, and get_WebshopID walks up the parent chain to find
' which shop a category belongs to.
Imports Sagede.OfficeLine
Imports Sagede.OfficeLine.Data
Imports System.Text
Imports Sagede.OfficeLine.Engine
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Xml
Imports Sagede.Core
Imports Core = Sagede.Core
Imports Sagede.OfficeLine.Data.Linq
Imports System.Web

Module AddCategories

    ''' <summary>
    ''' Sends one row of jaldetoWebshopKategorien to the shop. Nothing happens if credentials are empty
    ''' or the row does not exist. If the shop rejects it, the local row is deleted.
    ''' </summary>
    Public Sub IAddCategory(ByVal catId As Integer, ByVal KatIdShop As Integer, ByVal WebShopID As Integer)
        ' Used for one GET request, whose response body is read back as a string.
        Dim WC As New WebClient
        Dim Response As String
        Dim json_serializer As New JavaScriptSerializer
        Dim url, userAndPass As String

        ' The credential string becomes the start of the request URL and "&mode=..." is appended
        ' to it, so it must already hold the address and the opening query part. An empty string
        ' ends the call before any database access.
        userAndPass = Tools.GetCredentials
        If userAndPass = "" Then Exit Sub
        Dim catIdNew As Integer
        ' Filtering on Mandant, KatID and WebShopID together keeps the same KatID in another shop
        ' from being picked up.
        Dim SQLKategorienJTL As String = "SELECT * from jaldetoWebshopKategorien WHERE Mandant =" & _mandant.Id & " AND KatID =" & catId & " AND WebShopID=" & WebShopID & ""

        Dim rsKategorienJTL As IGenericRecordset = New GenericRecordset(_mandant.MainDevice)
        rsKategorienJTL.Open(SQLKategorienJTL, False)

        If rsKategorienJTL.EOF Then
            rsKategorienJTL.Close()
            Exit Sub
        End If

        ' When the parent converts to 0, the category is placed directly under KatIdShop, the root
        ' id given by the caller. ImportCategories leaves VaterKatID empty for top-level rows.
        Dim iVaterKatID = Core.Tools.ConversionHelper.ToInt32(rsKategorienJTL.Item("VaterKatID"))

        If iVaterKatID = 0 Then
            iVaterKatID = KatIdShop
        End If

        ' Mandant property 71088 chooses the request format. Exactly -1 sends mode=1 with
        ' key=value pairs, and any value below -1 sends mode=25 with a JSON object. add_Category
        ' branches on the same property, so the mode and the data format match.
        If _mandant.PropertyManager.GetValue(71088) = -1 Then
            ' Several row columns go out under other names: Darstellungswechsel as noViewSelect,
            ' TopN as hideTop, FilterG as showFilterGroups and FilterA as hidefilter.
            url = userAndPass & "&mode=1&data=" & add_Category(CInt(catId), CInt(iVaterKatID), CStr(rsKategorienJTL.Item("KategorienName")), CInt(rsKategorienJTL.Item("Position")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("MetaDescription")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("MetaKeywords")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("cmsHeadline")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("Beschreibung")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("Template")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("Active")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("Darstellungswechsel")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("blog")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("TopN")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("FilterG")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("FilterA")))
        ElseIf _mandant.PropertyManager.GetValue(71088) < -1 Then
            url = userAndPass & "&mode=25&data=" & add_Category(CInt(catId), CInt(iVaterKatID), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("KategorienName")), Core.Tools.ConversionHelper.ToInt32(rsKategorienJTL.Item("Position")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("MetaDescription")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("MetaKeywords")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("cmsHeadline")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("Beschreibung")), Core.Tools.ConversionHelper.ToString(rsKategorienJTL.Item("Template")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("Active")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("Darstellungswechsel")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("blog")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("TopN")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("FilterG")), Core.Tools.ConversionHelper.ToBoolean(rsKategorienJTL.Item("FilterA")))
        End If

        ' The whole category travels in the query string. Every response that is not rejected
        ' below is treated as JSON.
        Response = WC.DownloadString(url)

        ' Mid is 1-based, so this compares characters 5 to 14 of the body. A body with "No
        ' Success" starting at its fifth character counts as a rejection, and every other body
        ' goes on to JSON parsing.
        Select Case Mid(Response, 5, 10)
            Case "No Success"
                Dim blSuccess As Boolean = False

                ' Authentication failures are told apart from other rejections only by this
                ' substring in the body.
                If Response.Contains("Invalid or missing auth") Then
                    MsgBox("Die Kategorie wurde nicht hinzugefügt!" & vbNewLine & vbNewLine & "No authorization", MsgBoxStyle.Exclamation, "Fehler")
                Else
                    MsgBox("Die Kategorie wurde nicht hinzugefügt!", MsgBoxStyle.Exclamation, "Fehler")
                End If

                ''Kategorie wurde aufgrund eines Verbindungsfehlers nicht eingetragen und wird aus der Tabelle jaldetoWebshopKategorien gelöscht
                Dim sql_delete_cat As String = "DELETE FROM jaldetoWebshopKategorien WHERE KatID=" & catId & " AND WebshopID=" & WebShopID & " AND Mandant=" & _mandant.Id & ""
                ' Removing the local row, such as the copy AddSubshopCategory just wrote, keeps
                ' the table from listing a category the shop never accepted.
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql_delete_cat)
                ' Exit Sub skips the Close at the end of the method, so the recordset is closed
                ' here.
                rsKategorienJTL.Close()
                Exit Sub
        End Select

        Try
            ' "data" is itself a nested dictionary, and ("id") on it is resolved late-bound. A
            ' body that is not JSON, lacks the keys or has a non-dictionary "data" throws and
            ' lands in the Catch.
            Dim dictionary As Dictionary(Of String, Object) = json_serializer.Deserialize(Of Dictionary(Of String, Object))(Response)
            catIdNew = dictionary("data")("id")
        Catch ex As Exception
            ' A parse failure rolls the local row back in the same way as an explicit rejection.
            MsgBox("Die Kategorie wurde nicht hinzugefügt!" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Fehler")
            ''Kategorie wurde aufgrund eines Verbindungsfehlers nicht eingetragen und wird aus der Tabelle jaldetoWebshopKategorien gelöscht
            Dim sql_delete_cat As String = "DELETE FROM jaldetoWebshopKategorien WHERE KatID=" & catId & " AND WebshopID=" & WebShopID & " AND Mandant=" & _mandant.Id & ""
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql_delete_cat)
        End Try

        rsKategorienJTL.Close()
    End Sub

    ''' <summary>
    ''' Builds the data part of the request from one category. With property 71088 at -1 it gives,
    ''' for example, "id=5;parentId=2;name=Shoes;...;noViewSelect=1", and the blog, hidetop,
    ''' showFilterGroups and hidefilter arguments are not sent. Below -1 it gives a JSON object that
    ''' includes those flags.
    ''' </summary>
    Public Function add_Category(ByVal id As Integer, ByVal parentID As Integer, ByVal name As String, ByVal position As Integer, ByVal metaDescription As String, ByVal metaKeywords As String, ByVal cmsHeadline As String, ByVal cmsText As String, ByVal template As String, ByVal active As Boolean, ByVal noViewSelect As Boolean, blog As Boolean, ByVal hidetop As Boolean, ByVal showFilterGroups As Boolean, ByVal hidefilter As Boolean) As String

        Dim CategoryParameter As New Dictionary(Of String, String)
        Dim key As String
        Dim value As String
        Dim Items() As String
        ' The 1-based position counter lets the loop recognise the last entry and leave its
        ' trailing ';' off.
        Dim paraAnzahl As Integer = 1

        Dim Parameter As String = ""
        Dim sb As New StringBuilder

        If _mandant.PropertyManager.GetValue(71088) = -1 Then
            ' The dictionary holds strings, so integer ids and flags are converted to text as they
            ' are added.
            CategoryParameter.Add("id", id)
            CategoryParameter.Add("parentId", parentID)
            ' Free-text fields pass through ReplaceZeichen with both flags set. The template name
            ' is added unchanged.
            name = ReplaceZeichen(Core.Tools.ConversionHelper.ToString(name), True, True)
            CategoryParameter.Add("name", name)
            CategoryParameter.Add("position", position)
            CategoryParameter.Add("metaDescription", ReplaceZeichen(Core.Tools.ConversionHelper.ToString(metaDescription), True, True))
            CategoryParameter.Add("metaKeywords", ReplaceZeichen(Core.Tools.ConversionHelper.ToString(metaKeywords), True, True))
            CategoryParameter.Add("cmsHeadline", ReplaceZeichen(Core.Tools.ConversionHelper.ToString(cmsHeadline), True, True))
            CategoryParameter.Add("cmsText", ReplaceZeichen(Core.Tools.ConversionHelper.ToString(cmsText), True, True))
            CategoryParameter.Add("template", Core.Tools.ConversionHelper.ToString(template))
            ' Booleans are sent as 0 or 1.
            If active = False Then
                CategoryParameter.Add("active", 0)
            Else
                CategoryParameter.Add("active", 1)
            End If
            If noViewSelect = False Then
                CategoryParameter.Add("noViewSelect", 0)
            Else
                CategoryParameter.Add("noViewSelect", 1)
            End If

            'Schleife für die Hinzufügung der Parameter
            For Each key In CategoryParameter.Keys

                ' A Nothing value is sent as an empty string instead of failing on ToString.
                If CategoryParameter(key) Is Nothing Then
                    value = ""
                Else
                    value = CategoryParameter(key).ToString
                End If

                ' With eleven entries, the eleventh sees Count = paraAnzahl = 11 and gets no
                ' separator.
                If CategoryParameter.Count = paraAnzahl Then
                    ' Parameter is refreshed from the builder after every append, so after the
                    ' loop it holds the full string.
                    Parameter = sb.Append(key & "=" & Core.Tools.ConversionHelper.ToString(value)).ToString
                Else
                    Parameter = sb.Append(key & "=" & Core.Tools.ConversionHelper.ToString(value & ";")).ToString
                End If
                paraAnzahl += 1
            Next

            Return Parameter
        ElseIf _mandant.PropertyManager.GetValue(71088) < -1 Then

            ' The ":n" suffix is not sent; the loop below uses it to choose how the pair is
            ' written. Every key uses 1, which gives a quoted value and a comma, except
            ' hidefilter. hidefilter uses 3, which gives a quoted value with no comma, and it is
            ' added last so the object ends without a trailing comma.
            CategoryParameter.Add("id:1", id)
            CategoryParameter.Add("parentId:1", parentID)
            name = ReplaceZeichen(Core.Tools.ConversionHelper.ToString(name), True, True)
            CategoryParameter.Add("name:1", name)
            CategoryParameter.Add("position:1", position)
            CategoryParameter.Add("metaDescription:1", ReplaceZeichen(Core.Tools.ConversionHelper.ToString(metaDescription), True, True))
            CategoryParameter.Add("metaKeywords:1", ReplaceZeichen(Core.Tools.ConversionHelper.ToString(metaKeywords), True, True))
            CategoryParameter.Add("cmsHeadline:1", ReplaceZeichen(Core.Tools.ConversionHelper.ToString(cmsHeadline), True, True))
            CategoryParameter.Add("cmsText:1", ReplaceZeichen(Core.Tools.ConversionHelper.ToString(cmsText), True, True))
            CategoryParameter.Add("template:1", Core.Tools.ConversionHelper.ToString(template))
            If active = False Then
                CategoryParameter.Add("active:1", 0)
            Else
                CategoryParameter.Add("active:1", 1)
            End If

            If blog = False Then
                CategoryParameter.Add("blog:1", 0)
            Else
                CategoryParameter.Add("blog:1", 1)
            End If

            If hidetop = False Then
                CategoryParameter.Add("hideTop:1", 0)
            Else
                CategoryParameter.Add("hideTop:1", 1)
            End If

            If showFilterGroups = False Then
                CategoryParameter.Add("showFilterGroups:1", 0)
            Else
                CategoryParameter.Add("showFilterGroups:1", 1)
            End If

            If noViewSelect = False Then
                CategoryParameter.Add("noViewSelect:1", 0)
            Else
                CategoryParameter.Add("noViewSelect:1", 1)
            End If

            If hidefilter = False Then
                CategoryParameter.Add("hidefilter:3", 0)
            Else
                CategoryParameter.Add("hidefilter:3", 1)
            End If


            'Schleife für die Hinzufügung der Parameter
            For Each key In CategoryParameter.Keys

                ' Items(0) is the JSON key and Items(1) the rendering type.
                Items = Split(key, ":", , CompareMethod.Binary)
                Dim paraType As Integer = CInt(Items(1))

                If CategoryParameter(key) Is Nothing Then
                    value = ""
                Else
                    value = CategoryParameter(key).ToString
                End If

                ' Types 2 and 4 would write unquoted values, but no key here uses them, so numbers
                ' and flags are sent as quoted strings. Example:
                ' {"id":"5","parentId":"2",...,"hidefilter":"0"}.
                Select Case paraType
                    Case 1
                        Parameter = sb.Append("""" & Items(0) & """:" & """" & Core.Tools.ConversionHelper.ToString(value) & """" & ",").ToString
                    Case 2
                        Parameter = sb.Append("""" & Items(0) & """:" & Core.Tools.ConversionHelper.ToString(value) & ",").ToString
                    Case 3
                        Parameter = sb.Append("""" & Items(0) & """:" & """" & Core.Tools.ConversionHelper.ToString(value) & """").ToString
                    Case 4
                        Parameter = sb.Append("""" & Items(0) & """:" & Core.Tools.ConversionHelper.ToString(value)).ToString
                End Select
            Next

            ' Only the braces are added here. The entries are already comma-joined by the types
            ' chosen above.
            Return "{" & Parameter & "}"
        End If

    End Function


    ''' <summary>
    ''' Copies each category of shop WebshopID into shop newWebshopID, registers the copy with the
    ''' remote shop under the root StammKat, and advances the KHKTan counter. The local copy has to
    ''' exist before IAddCategory runs, because IAddCategory reads the row back by the new KatID and
    ''' newWebshopID.
    ''' </summary>
    Public Sub add_CatId(ByVal WebshopID As Integer, ByVal StammKat As Integer, ByVal newWebshopID As Integer)

        ' Grouping by KatID, WebshopID and Mandant returns each KatID of the source shop once.
        ' AddSubshopCategory can resolve a parent only if that parent was copied earlier, so the
        ' row order matters for nested categories.
        Dim sql_plattform_ID As String = "SELECT KatID FROM jaldetoWebshopKategorien GROUP BY KatID,WebshopID,Mandant HAVING WebShopID=" & WebshopID & " AND Mandant=" & _mandant.Id & ""
        Dim rs_plattform_ID As IGenericRecordset = New GenericRecordset(_mandant.MainDevice)
        rs_plattform_ID.Open(sql_plattform_ID, False)

        Dim maxCategoryID As Integer
        Dim iOffset As Integer

        ' The maximum is read once. New ids come from this value plus the offset and are not read
        ' again inside the loop.
        maxCategoryID = get_MaxKatID()

        ' New IDs are max plus 1, 2, 3, and so on. For example, with a highest KatID of 120 in any
        ' shop of the Mandant and three categories, the copies get 121, 122 and 123.
        iOffset = 1

        Try
            While rs_plattform_ID.EOF = False
                AddSubshopCategory(Core.Tools.ConversionHelper.ToInt32(maxCategoryID + iOffset), WebshopID, Core.Tools.ConversionHelper.ToInt32(rs_plattform_ID.Item("KatID")), newWebshopID)
                ' If the shop rejects a copy, IAddCategory deletes it locally but iOffset still
                ' advances, so that number is left unused.
                IAddCategory(Core.Tools.ConversionHelper.ToInt32(maxCategoryID + iOffset), StammKat, newWebshopID)
                ' The KHKTan counter for jaldetoWebshopKategorien is moved to each ID as it is
                ' assigned, so it always matches the last copied category.
                sql_plattform_ID = "UPDATE KHKTan SET Tan=" & Core.Tools.ConversionHelper.ToInt32(maxCategoryID + iOffset) & " WHERE Mandant=" & _mandant.Id & " AND Tabelle='jaldetoWebshopKategorien'"
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql_plattform_ID)
                rs_plattform_ID.MoveNext()
                iOffset += 1
            End While
        Catch ex As Exception
            ' Any exception inside the loop is reported as the categories already having been
            ' copied. The loop stops at that row, and copies made before it remain.
            MsgBox("Die Kategorien dieses Webshops wurden bereits hinzugefügt!", MsgBoxStyle.Exclamation, "Übernahme")
        End Try
        rs_plattform_ID.Close()

    End Sub

    ''' <summary>
    ''' Inserts a copy of one source category into the new shop under newKatID. It reads the source
    ''' row, maps its parent to the parent's copy, and records the source id so that later children
    ''' can find this copy.
    ''' </summary>
    Private Sub AddSubshopCategory(ByVal newKatID As Integer, ByVal WebshopID As Integer, ByVal oldKatID As Integer, ByVal newWebshopID As Integer)

        Dim rs_plattform As IGenericRecordset
        Dim sql_plattform As String
        Dim rs_katalog As IGenericRecordset

        Dim con As IGenericConnection = _mandant.MainDevice.GenericConnection
        Dim lookup As New GenericDataLookup(con)

        sql_plattform = "SELECT * FROM jaldetoWebshopKategorien WHERE WebShopID=" & WebshopID & " AND Mandant=" & _mandant.Id & " AND KatID=" & oldKatID & ""
        rs_plattform = New GenericRecordset(_mandant.MainDevice)
        rs_plattform.Open(sql_plattform, False)

        ' The false condition returns no rows and only the table's columns, which gives an empty
        ' recordset for AddNew.
        sql_plattform = "SELECT * FROM jaldetoWebshopKategorien WHERE 2=1"
        rs_katalog = New GenericRecordset(_mandant.MainDevice)
        rs_katalog.Open(sql_plattform, False)

        While rs_plattform.EOF = False
            rs_katalog.AddNew()
            rs_katalog.Item("KatID") = newKatID
            rs_katalog.Item("Mandant") = _mandant.Id
            rs_katalog.Item("WebshopID") = newWebshopID

            ' A null parent stays null. Otherwise the new parent is the row in the new shop whose
            ' oldKatID equals the old parent. Example: 20 sits under 10, and 10 was copied as 121
            ' with OldKatID 10, so the copy of 20 gets VaterKatID 121.
            If IsDBNull(rs_plattform.Item("VaterKatID")) = True Then
                rs_katalog.Item("VaterKatID") = DBNull.Value
            Else
                rs_katalog.Item("VaterKatID") = lookup.GetInt32("KatID", "jaldetoWebshopKategorien", "Mandant=" & _mandant.Id & " AND WebshopID=" & newWebshopID & " AND oldKatID=" & rs_plattform.Item("VaterKatID") & "")
            End If


            ' Text columns pass through ReplaceHochkomma. Position and the flags are copied as
            ' they are.
            rs_katalog.Item("KategorienName") = ReplaceHochkomma(Core.Tools.ConversionHelper.ToString(rs_plattform.Item("KategorienName")))
            rs_katalog.Item("Beschreibung") = ReplaceHochkomma(Core.Tools.ConversionHelper.ToString(rs_plattform.Item("Beschreibung")))
            rs_katalog.Item("Template") = ReplaceHochkomma(Core.Tools.ConversionHelper.ToString(rs_plattform.Item("Template")))
            rs_katalog.Item("MetaKeywords") = ReplaceHochkomma(Core.Tools.ConversionHelper.ToString(rs_plattform.Item("MetaKeywords")))
            rs_katalog.Item("MetaDescription") = ReplaceHochkomma(Core.Tools.ConversionHelper.ToString(rs_plattform.Item("MetaDescription")))
            rs_katalog.Item("cmsHeadline") = ReplaceHochkomma(Core.Tools.ConversionHelper.ToString(rs_plattform.Item("cmsHeadline")))
            rs_katalog.Item("Position") = rs_plattform.Item("Position")
            rs_katalog.Item("Active") = rs_plattform.Item("Active")
            rs_katalog.Item("Darstellungswechsel") = rs_plattform.Item("Darstellungswechsel")
            rs_katalog.Item("blog") = rs_plattform.Item("blog")
            rs_katalog.Item("TopN") = rs_plattform.Item("TopN")
            rs_katalog.Item("FilterG") = rs_plattform.Item("FilterG")
            rs_katalog.Item("FilterA") = rs_plattform.Item("FilterA")
            ' The parent lookup above matches on OldKatID when later children are copied.
            rs_katalog.Item("OldKatID") = oldKatID
            rs_katalog.Item("HauptShopKatID") = oldKatID
            rs_katalog.Update()
            rs_plattform.MoveNext()
        End While
        rs_plattform.Close()
        rs_katalog.Close()

    End Sub


    ''' <summary>
    ''' Inserts the category in RootNode/data of the given XML into jaldetoWebshopKategorien.
    ''' Returns True after an insert or when the id is 1. Returns False when the KatID already
    ''' exists, when the id is a shop root listed in jaldetoWebshop, or on any exception.
    ''' </summary>
    Public Function ImportCategories(ByVal xml As Xml.XmlDocument) As Boolean

        Dim bln_parent As Boolean = False
        Dim path_categories As String
        Dim sql1, sql2 As String
        Dim rs_katalog As IGenericRecordset, rs_plattform As IGenericRecordset
        Dim con As IGenericConnection = _mandant.MainDevice.GenericConnection
        Dim lookup As New GenericDataLookup(con)

        path_categories = System.Convert.ToString(_mandant.PropertyManager.GetValue(71067)) & "Category.xml"

        'Importierte Kategorien erscheinen jetzt auch im Shopware-Kategorigen Control aufgelistet.
        sql1 = "SELECT * FROM jaldetoWebshopKategorien WHERE 1=2"
        rs_katalog = New GenericRecordset(_mandant.MainDevice)
        rs_katalog.Open(sql1, False)

        Try
            Dim node_data As Xml.XmlNode
            node_data = xml.SelectSingleNode("RootNode").Item("data")
            Try
                ' Id 1 is skipped without an insert, and the function still returns True.
                If Core.Tools.ConversionHelper.ToInt32(node_data.Item("id").InnerText) <> 1 Then

                    ' A nonzero lookup result means this KatID already exists for the Mandant, and
                    ' the jump to siehe returns False.
                    If Core.Tools.ConversionHelper.ToInt32(lookup.GetInt32("KatID", "jaldetoWebshopKategorien", "Mandant=" & _mandant.Id & " AND KatID=" & Core.Tools.ConversionHelper.ToInt32(node_data.Item("id").InnerText) & "")) <> 0 Then
                        'Kategorie existiert bereits
                        GoTo siehe
                    End If

                    'Alle Kategorien aus Tabelle JaldetoWebshop abfragen
                    'Wenn in jaldetoWebshopKategorien KatID kein VaterKatID ist und nicht vorhanden in jaldetoWebshop abfragen
                    sql2 = "SELECT KatID FROM jaldetoWebshop WHERE KatID IS NOT NULL AND Mandant=" & _mandant.Id & " GROUP BY KatID"
                    rs_plattform = New GenericRecordset(_mandant.MainDevice)
                    rs_plattform.Open(sql2, False)

                    'Root Kategorien Überprüfen
                    While rs_plattform.EOF = False
                        ' An id that is itself a shop root is not stored as a category.
                        If Core.Tools.ConversionHelper.ToInt32(node_data.Item("id").InnerText) = Core.Tools.ConversionHelper.ToInt32(rs_plattform.Item("KatID")) Then
                            GoTo siehe
                        End If

                        ' This records only whether the parent is a shop root, which decides below
                        ' whether VaterKatID is set.
                        If Core.Tools.ConversionHelper.ToInt32(node_data.Item("parentId").InnerText) = Core.Tools.ConversionHelper.ToInt32(rs_plattform.Item("KatID")) Then
                            bln_parent = True
                        End If
                        rs_plattform.MoveNext()
                    End While
                    rs_plattform.Close()

                    rs_katalog.AddNew()

                    rs_katalog.Item("KatID") = Core.Tools.ConversionHelper.ToInt32(node_data.Item("id").InnerText)
                    rs_katalog.Item("Mandant") = _mandant.Id
                    ' The owning shop is found by climbing the parent chain from the category's
                    ' parent.
                    rs_katalog.Item("WebshopID") = get_WebshopID(Core.Tools.ConversionHelper.ToInt32(node_data.Item("parentId").InnerText))


                    ' If the parent is a shop root listed in jaldetoWebshop, VaterKatID stays null, so
                    ' the category is treated as top-level, as IAddCategory expects.
                    If bln_parent = False Then
                        rs_katalog.Item("VaterKatID") = CType(Core.Tools.ConversionHelper.ToInt32(node_data.Item("parentId").InnerText), Integer)
                    End If

                    rs_katalog.Item("KategorienName") = ReplaceHochkomma(Core.Tools.ConversionHelper.ToString(node_data.Item("name").InnerText))
                    rs_katalog.Item("Active") = Core.Tools.ConversionHelper.ToBoolean(node_data.Item("active").InnerText)
                    rs_katalog.Item("Position") = Core.Tools.ConversionHelper.ToInt32(node_data.Item("position").InnerText)
                    rs_katalog.Update()
                    rs_katalog.Close()
                End If
            Catch ex As Exception
                ' Errors in either nested block end in False, the same result as a skipped
                ' category.
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
        Return True
' Reached only by GoTo, because the normal path returns True just before this label.
siehe:
        Return False
    End Function

    ''' <summary>
    ''' Loads Category.xml from the directory in property 71067 and writes KatID, Mandant, WebshopID
    ''' and name into the caller's current record of rs. Parent, position and the active flag are
    ''' left as they are. Id 1 is skipped and still returns True.
    ''' </summary>
    Public Function UpdateCategory(ByRef rs As IGenericRecordset) As Boolean

        Dim bln_parent As Boolean = False
        Dim path_categories As String
        Dim con As IGenericConnection = _mandant.MainDevice.GenericConnection
        Dim lookup As New GenericDataLookup(con)

        path_categories = System.Convert.ToString(_mandant.PropertyManager.GetValue(71067)) & "Category.xml"
        Dim xml As New Xml.XmlDocument
        ' The file is loaded outside the Try, so a missing or unreadable file raises to the caller
        ' instead of returning False.
        xml.Load(path_categories)

        Try
            Dim node_data As Xml.XmlNode
            node_data = xml.SelectSingleNode("RootNode").Item("data")
            Try
                If Core.Tools.ConversionHelper.ToInt32(node_data.Item("id").InnerText) <> 1 Then
                    rs.Item("KatID") = Core.Tools.ConversionHelper.ToInt32(node_data.Item("id").InnerText)
                    rs.Item("Mandant") = _mandant.Id
                    rs.Item("WebshopID") = get_WebshopID(Core.Tools.ConversionHelper.ToInt32(node_data.Item("parentId").InnerText))
                    rs.Item("KategorienName") = ReplaceHochkomma(Core.Tools.ConversionHelper.ToString(node_data.Item("name").InnerText))
                    rs.Update()
                End If
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Collects into xml_text the text of each RootNode child whose first child element is named
    ''' "id", growing the array by one each time. Three such children fill xml_text(0) to
    ''' xml_text(2).
    ''' </summary>
    Public Sub GetIDsCategories(ByRef xml_text() As String)

        Dim path_categories As String
        path_categories = System.Convert.ToString(_mandant.PropertyManager.GetValue(71067)) & "Categories.xml"
        Dim xml As New Xml.XmlDocument()
        xml.Load(path_categories)

        Dim rootnode As Xml.XmlNode
        Dim nodelist As Xml.XmlNodeList

        Dim anzahl As Integer = 0

        Try
            rootnode = xml.SelectSingleNode("RootNode")
            nodelist = rootnode.ChildNodes
            ' rootnode is reused as the loop variable once the child list has been taken.
            For Each rootnode In nodelist
                ' A child with no child nodes makes FirstChild Nothing, which throws and ends up
                ' in the message below.
                If rootnode.FirstChild.Name = "id" Then
                    ReDim Preserve xml_text(anzahl)
                    xml_text(anzahl) = rootnode.FirstChild.InnerText
                    anzahl += 1
                End If
            Next
            ' With no ids found, the array still gets a single element, so callers can index
            ' position 0.
            If anzahl = 0 Then
                ReDim Preserve xml_text(anzahl)
            End If
        Catch ex As Exception
            ' Load errors happen above the Try and propagate. Errors here only show a message and
            ' leave xml_text as filled so far.
            MsgBox("Knoten in der XML-Datei nicht gefunden", MsgBoxStyle.Critical, "Categories.xml")
        End Try
    End Sub

    ''' <summary>
    ''' First checks whether parentId is a shop root in jaldetoWebshop, then climbs VaterKatID one level
    ''' per call. At the top it returns the category's own WebshopID. Example: 50 under 20, and 20
    ''' with no parent and not a root, returns WebshopID of 20. A cycle in VaterKatID would recurse
    ''' without end.
    ''' </summary>
    Public Function get_WebshopID(ByVal parentId As Integer) As Integer

        Dim VaterKatID As Integer
        Dim con As IGenericConnection = _mandant.MainDevice.GenericConnection
        Dim lookup As New GenericDataLookup(con)
        Dim WebshopID As Integer

        WebshopID = Core.Tools.ConversionHelper.ToInt32(lookup.GetInt32("WebshopID", "jaldetoWebshop", "Mandant=" & _mandant.Id & " AND KatID=" & parentId & ""))

        If WebshopID = 0 Then
            VaterKatID = Core.Tools.ConversionHelper.ToInt32(lookup.GetInt32("VaterKatID", "jaldetoWebshopKategorien", "Mandant=" & _mandant.Id & " AND KatID=" & parentId & ""))
            If VaterKatID = 0 Then ' If no ID, then get right webshop ID
                Return Core.Tools.ConversionHelper.ToInt32(lookup.GetInt32("WebshopID", "jaldetoWebshopKategorien", "Mandant=" & _mandant.Id & " AND KatID=" & parentId & ""))
            Else
                Return get_WebshopID(VaterKatID)
            End If
        Else
            Return WebshopID
        End If

    End Function

    ''' <summary>
    ''' Returns the highest KatID over all shops of the Mandant. Copied categories are numbered from
    ''' it, so ids stay unique across shops.
    ''' </summary>
    Public Function get_MaxKatID() As Integer

        Dim sql As String = "SELECT MAX(KatID) as MaxKatID FROM jaldetoWebshopKategorien WHERE Mandant=" & _mandant.Id & ""
        Dim rs As IGenericRecordset = New GenericRecordset(_mandant.MainDevice)
        rs.Open(sql, False)

        ' MAX over no rows yields one row with NULL, which is caught here. The result 0 makes the
        ' first copied id 1.
        If rs.EOF = True OrElse IsDBNull(rs.Item("MaxKatID")) Then
            Return 0
        Else
            Return CInt(rs.Item("MaxKatID"))
        End If

    End Function
End Module
