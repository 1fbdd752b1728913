' Sends one category from the jaldetoWebshopKategorien table of the current Mandant to the shop in
' a single GET request. IUpdateCategory reads the row, settles the parent id and passes the
' columns to add_Category, which turns them into the data part of the URL. Mandant property 71088
' picks both the request mode and the payload format: -1 gives a semicolon list of key=value
' pairs, and any value below -1 gives a JSON object. Each method reads that property itself, so
' the URL and the payload match only while the value stays the same between the calls. Nothing is
' sent when GetCredentials returns an empty string.
Imports System.Net
Imports Meltedor.ShopwareConnector.Tools
Imports Sagede.OfficeLine.Shared
Imports System.Text

Module UpdateCategories

    ''' <summary>
    ''' catId selects the row and also becomes the id in the URL. KatIdShop is the parent used when
    ''' the row has no parent of its own. Query, conversion and network errors all end in a message
    ''' box and are never passed on to the caller.
    ''' </summary>
    Public Sub IUpdateCategory(ByVal catId As Integer, ByVal KatIdShop As Integer)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String
        Dim bPosted As Boolean
        Dim iOLPID As Integer

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        ' The credentials string is the start of every request URL, so no request can be built
        ' without it.
        If cred = "" Then Exit Sub
        ' Declared outside the Try so that the Finally can close it on every path, including the
        ' Exit Sub calls inside the Try.
        Dim rsKat As Sagede.OfficeLine.Data.IGenericRecordset = Nothing

        Try
            Dim strSQL As String = "SELECT * from jaldetoWebshopKategorien WHERE Mandant =" & CInt(ShopwareConnector._mandant.Id) & " AND KatID =" & catId & ""
            rsKat = New Sagede.OfficeLine.Data.GenericRecordset(ShopwareConnector._mandant.MainDevice)
            rsKat.Open(strSQL, False)

            ' No matching row means there is nothing to send. The method returns without a
            ' message, and the Finally still closes the recordset.
            If rsKat.EOF = True Then
                Exit Sub
            End If

            ' A stored parent of 0 is replaced by KatIdShop. For example, VaterKatID 0 with
            ' KatIdShop 3 sends parentId 3, while VaterKatID 12 sends 12.
            iOLPID = Sagede.Core.Tools.ConversionHelper.ToInt32(rsKat("VaterKatID"))

            If iOLPID = 0 Then
                iOLPID = KatIdShop
            End If

            ' Value -1 sends mode 2 with id categories/{catId}. The next branch covers every value
            ' below -1, since -4 already falls under that test, and sends mode 26 with the bare
            ' catId. Both branches pass the same columns: TopN, FilterG and FilterA arrive as
            ' hidetop, showFilterGroups and hidefilter. CStr and CInt convert KategorienName and
            ' Position directly, so a value they cannot convert raises an error that the Catch
            ' reports.
            If ShopwareConnector._mandant.PropertyManager.GetValue(71088) = -1 Then
                'V5

                sUrl = cred & "&mode=2&id=categories/" & catId & "&data=" & add_Category(catId, iOLPID, CStr(rsKat("KategorienName")), CInt(rsKat("Position")),
                Sagede.Core.Tools.ConversionHelper.ToString(rsKat("MetaDescription")), Sagede.Core.Tools.ConversionHelper.ToString(rsKat("MetaKeywords")), Sagede.Core.Tools.ConversionHelper.ToString(rsKat("cmsHeadline")), Sagede.Core.Tools.ConversionHelper.ToString(rsKat("Beschreibung")),
                Sagede.Core.Tools.ConversionHelper.ToString(rsKat("Template")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("Active")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("Darstellungswechsel")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("blog")),
                Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("TopN")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("FilterG")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("FilterA")))

            ElseIf ShopwareConnector._mandant.PropertyManager.GetValue(71088) < -1 Or ShopwareConnector._mandant.PropertyManager.GetValue(71088) = -4 Then
                'v5.1.x,v5.2.x
                sUrl = cred & "&mode=26&id=" & catId & "&data=" & add_Category(catId, iOLPID, CStr(rsKat("KategorienName")), CInt(rsKat("Position")),
                Sagede.Core.Tools.ConversionHelper.ToString(rsKat("MetaDescription")), Sagede.Core.Tools.ConversionHelper.ToString(rsKat("MetaKeywords")), Sagede.Core.Tools.ConversionHelper.ToString(rsKat("cmsHeadline")), Sagede.Core.Tools.ConversionHelper.ToString(rsKat("Beschreibung")),
                Sagede.Core.Tools.ConversionHelper.ToString(rsKat("Template")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("Active")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("Darstellungswechsel")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("blog")),
                Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("TopN")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("FilterG")), Sagede.Core.Tools.ConversionHelper.ToBoolean(rsKat("FilterA")))

            End If

            ' The reply is checked only for the failure marker. Any other content, an empty reply
            ' included, counts as success and shows no message.
            sResult = Client.DownloadString(sUrl)
            ' Mid takes characters 5 through 14 of the reply. Only a reply with the text No
            ' Success starting at its fifth character counts as failure. A shorter reply gives a
            ' shorter string that never matches.
            Select Case Mid(sResult, 5, 10)
                Case "No Success"
                    bPosted = False
                    MsgBox("Die Kategorie wurde nicht aktualisiert!", MsgBoxStyle.Exclamation, "Fehler")
                    Exit Sub
            End Select

        Catch ex As Exception
            ' The user sees the error, but the caller gets no sign that the update failed.
            MsgBox(ex.Message, vbExclamation, "Fehler")
        Finally
            If rsKat IsNot Nothing Then
                rsKat.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the URL data in the format that property 71088 selects. For a value of 0 or higher
    ''' neither branch runs and the result is Nothing. blog, hidetop and showFilterGroups are used
    ''' only in the JSON format.
    ''' </summary>
    Public Function add_Category(ByVal id As Integer, ByVal parentID As Integer, ByVal name As String, ByVal position As Integer,
                                 ByVal metaDescription As String, ByVal metaKeywords As String, ByVal cmsHeadline As String, ByVal cmsText As String,
                                 ByVal template As String, ByVal active As Boolean, ByVal noViewSelect As Boolean, ByVal blog As Boolean, ByVal hidetop As Boolean,
                                 ByVal showFilterGroups As Boolean, ByVal hidefilter As Boolean) As String
        Dim sSign As String
        ' Values are held as strings. The integer arguments and literals given to Add are
        ' converted implicitly, so 7 is stored as "7".
        Dim dict As New Dictionary(Of String, String)
        ' 1-based position of the current key, compared with dict.Count to find the last entry.
        Dim Count As Integer = 1
        Dim sJsonString As String = ""
        ' Both loops append to this builder and copy its whole content into sJsonString after each
        ' step, so sJsonString always holds the text built so far.
        Dim SB As New StringBuilder

        If ShopwareConnector._mandant.PropertyManager.GetValue(71088) = -1 Then
            'V5
            dict.Add("id", id)
            dict.Add("parentId", parentID)
            name = ReplaceZeichen(name, True, True)
            dict.Add("name", name)
            dict.Add("position", position)
            dict.Add("metaDescription", ReplaceZeichen(Sagede.Core.Tools.ConversionHelper.ToString(metaDescription), True, True))
            dict.Add("metaKeywords", ReplaceZeichen(Sagede.Core.Tools.ConversionHelper.ToString(metaKeywords), True, True))
            dict.Add("cmsHeadline", ReplaceZeichen(Sagede.Core.Tools.ConversionHelper.ToString(cmsHeadline), True, True))
            dict.Add("cmsText", ReplaceZeichen(Sagede.Core.Tools.ConversionHelper.ToString(cmsText), True, True))
            dict.Add("template", Sagede.Core.Tools.ConversionHelper.ToString(template))
            ' In this format an active category is sent as -1, not as 1 as in the JSON format.
            If active = False Then
                dict.Add("active", 0)
            Else
                dict.Add("active", -1)

            End If
            If noViewSelect = False Then
                dict.Add("noViewSelect", 0)
            Else
                dict.Add("noViewSelect", 1)
            End If

            ' Writes key=value pairs separated by semicolons, with none after the last pair, e.g.
            ' id=7;parentId=3;...;noViewSelect=1.
            For Each attr As String In dict.Keys
                Dim sVal As String
                ' A Nothing value is written as an empty string, giving a bare key= entry.
                If dict(attr) Is Nothing Then
                    sVal = ""
                Else
                    sVal = dict(attr).ToString
                End If
                If dict.Count = Count Then
                    sJsonString = SB.Append(attr & "=" & Sagede.Core.Tools.ConversionHelper.ToString(sVal)).ToString
                Else
                    sJsonString = SB.Append(attr & "=" & Sagede.Core.Tools.ConversionHelper.ToString(sVal & ";")).ToString
                End If
                Count += 1
            Next

            'Kategorie anlegen in Shopware
            sSign = sJsonString

            add_Category = sSign

        ElseIf ShopwareConnector._mandant.PropertyManager.GetValue(71088) < -1 Or ShopwareConnector._mandant.PropertyManager.GetValue(71088) = -4 Then
            'V5.2.x
            dict.Add("id:1", id)
            ' Each key has the form name:type. The loop below splits off the number after the
            ' colon and uses it to choose how the pair is formatted.
            dict.Add("parentId:1", parentID)
            name = ReplaceZeichen(name, True, True)
            dict.Add("name:1", name)
            dict.Add("position:1", position)
            dict.Add("metaDescription:1", ReplaceZeichen(metaDescription, True, True))
            dict.Add("metaKeywords:1", ReplaceZeichen(metaKeywords, True, True))
            dict.Add("cmsHeadline:1", ReplaceZeichen(cmsHeadline, True, True))
            dict.Add("cmsText:1", ReplaceZeichen(cmsText, True, True))
            dict.Add("template:1", template)
            If active = False Then
                dict.Add("active:1", 0)
            Else
                dict.Add("active:1", 1)
            End If
            If blog = False Then
                dict.Add("blog:1", 0)
            Else
                dict.Add("blog:1", 1)
            End If
            If hidetop = False Then
                dict.Add("hideTop:1", 0)
            Else
                dict.Add("hideTop:1", 1)
            End If
            If showFilterGroups = False Then
                dict.Add("showFilterGroups:1", 0)
            Else
                dict.Add("showFilterGroups:1", 1)
            End If
            If noViewSelect = False Then
                dict.Add("noViewSelect:1", 0)
            Else
                dict.Add("noViewSelect:1", 1)
            End If
            ' Type 3 writes no trailing comma, so this entry has to remain the last one added. In
            ' any other position the object would lack a comma between two pairs and end with a
            ' comma before the closing brace.
            If hidefilter = False Then
                dict.Add("hidefilter:3", 0)
            Else
                dict.Add("hidefilter:3", 1)
            End If

            Dim paraType As Integer

            For Each attr As String In dict.Keys
                ' Every key must contain a colon followed by a number, or the index 1 access or
                ' CInt fails.
                Dim arrCategory As String() = Microsoft.VisualBasic.Strings.Split(attr, ":")
                paraType = CInt(arrCategory(1))

                Dim sVal As String
                If dict(attr) Is Nothing Then
                    sVal = ""
                Else
                    sVal = dict(attr).ToString
                End If

                ' Types 1 and 3 quote the value while 2 and 4 leave it bare, and only 1 and 2 add
                ' a comma. Only types 1 and 3 occur here, so every value, numbers included, goes
                ' out as a string, e.g. "id":"7".
                Select Case paraType
                    Case 1
                        sJsonString = SB.Append("""" & arrCategory(0) & """:""" & Sagede.Core.Tools.ConversionHelper.ToString(sVal) & """,").ToString
                    Case 2
                        sJsonString = SB.Append("""" & arrCategory(0) & """:" & Sagede.Core.Tools.ConversionHelper.ToString(sVal) & ",").ToString
                    Case 3
                        sJsonString = SB.Append("""" & arrCategory(0) & """:""" & Sagede.Core.Tools.ConversionHelper.ToString(sVal) & """").ToString
                    Case 4
                        sJsonString = SB.Append("""" & arrCategory(0) & """:" & Sagede.Core.Tools.ConversionHelper.ToString(sVal)).ToString
                End Select
            Next

            'Kategorie anlegen in Shopware
            sSign = "{" & sJsonString & "}"

            ' For category 7 under parent 3 the result begins {"id":"7","parentId":"3", and ends
            ' "hidefilter":"0"}.
            add_Category = sSign
        End If

    End Function
End Module
