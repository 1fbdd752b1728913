' Stand-in for the shop gateway (the real gateway script and shop are not here): the gateway modes
' (GET <gateway>?URL=<shop>&apikey=<key>&mode=NN&...), answered from the store.
Module Modes
    ReadOnly ReadOnlyModes As String() = {"7", "8", "20", "50", "51", "94"}

    Function Gateway(p As Dictionary(Of String, String)) As String
        Dim mode = Arg(p, "mode")
        If Arg(p, "apikey") = "" OrElse Arg(p, "apikey") <> ValidKey() Then Return Fail("Invalid or missing auth")
        If Arg(p, "URL") = "" Then Return Fail("Missing shop URL")
        Try
            Dim reply = Run(mode, p)
            If Not ReadOnlyModes.Contains(mode) Then Save()
            Return reply
        Catch ex As Exception
            Return Fail(ex.Message, mode <> "14")
        End Try
    End Function

    Function Run(mode As String, p As Dictionary(Of String, String)) As String
        Dim id = Arg(p, "id"), section = Arg(p, "section"), payload = Arg(p, "data")
        Select Case mode
            Case "1", "25", "2", "26"
                Dim c = CategoryData(mode, payload)
                If c("parentId") IsNot Nothing AndAlso Find("categories", S(c("parentId"))) Is Nothing Then Return Fail("Parent category " & S(c("parentId")) & " not found")
                If mode = "2" OrElse mode = "26" Then
                    Dim cat = Find("categories", After(id, "categories/"))
                    If cat Is Nothing Then Return Fail("Category by id " & id & " not found")
                    MergeInto(cat, c)
                    Return OkId(cat("id"))
                End If
                If S(c("id")) = "" Then Return Fail("Category id is missing")
                If Find("categories", S(c("id"))) IsNot Nothing Then Return Fail("Category " & S(c("id")) & " already exists")
                Return OkId(AddItem("categories", c)("id"))
            Case "3"
                Dim cat = Find("categories", After(id, "categories/"))
                If cat Is Nothing Then Return Fail("Category by id " & After(id, "categories/") & " not found")
                DeleteCategory(S(cat("id")))
                Return OkId(cat("id"))
            Case "6" : Return DeleteIn("articles", After(id, "articles/"))
            Case "7"
                Return OkList(Col("orders").OfType(Of JObject).Where(Function(o) S(o("orderStatusId")) = "0").
                    Select(Function(o) New JObject From {{"id", o("id")}, {"number", S(o("number"))}}))
            Case "8", "20" : Return GetSection(section)
            Case "9", "95", "96", "97", "100" : Return OrderChange(mode, After(section, "orders/"), p)
            Case "14"
                Dim err As String = "", dup As Boolean
                Dim a = Articles.Create(DirectCast(ParseJ(payload), JObject), err, dup)
                Return If(a Is Nothing, Fail(err, False), OkId(a("id")))
            Case "15"
                Dim a = Find("articles", After(id, "articles/"))
                If a Is Nothing Then Return Fail("Article by id " & After(id, "articles/") & " not found")
                Dim err = Articles.Update(a, DirectCast(ParseJ(payload), JObject))
                Return If(err = "", OkId(a("id")), Fail(err))
            Case "30"
                Dim m = ParseJ(payload)
                If Not Readable(S(m("file"))) Then Return Fail("Could not open " & S(m("file")) & " for reading")
                Return OkId(NewMedia(S(m("description")), S(m("file")), CInt(Dec(S(m("album")))))("id"))
            Case "31" : Return DeleteIn("media", After(id, "media/"))
            Case "32" : Return CreateIn("propertyGroups", payload)
            Case "33" : Return DeleteIn("propertyGroups", payload)
            Case "34" : Return UpdateIn("propertyGroups", id, payload)
            Case "40" : Return CreateIn("suppliers", payload)
            Case "41" : Return DeleteIn("suppliers", id)
            Case "42" : Return UpdateIn("suppliers", id, payload)
            Case "50"
                Return OkList(Col("articles").OfType(Of JObject).
                    Select(Function(a) New JObject From {{"id", a("id")}, {"name", a("name")}, {"number", a("mainDetail")("number")}}))
            Case "51"
                Dim a = Find("articles", id)
                Return If(a Is Nothing, Fail("Article by id " & id & " not found"), Ok(Articles.Out(a)))
            Case "80"
                If S(ParseJ(payload)("email")) = "" Then Return Fail("A customer needs an email address")
                Return CreateIn("customers", payload)
            Case "81" : Return UpdateIn("customers", id, payload)
            Case "82" : Return CreateIn("customerGroups", payload)
            Case "83" : Return UpdateIn("customerGroups", id, payload)
            Case "84" : Return DeleteIn("customerGroups", id)
            Case "90"
                Store.Data("settings")("cacheCleared") = Date.Now.ToString("s")
                Return Ok(New JObject From {{"cacheCleared", Setting("cacheCleared")}})
            Case "91", "92"
                Dim path = Arg(p, "path")
                If Not Readable(path) Then Return Fail("Could not open " & path & " for reading")
                Return OkId(NewMedia(Arg(p, "title"), path, If(mode = "91", -1, -6))("id"))
            Case "93"
                Dim a = Find("articles", id)
                If a Is Nothing Then Return Fail("Article by id " & id & " not found")
                For Each image As JObject In a("images")
                    image("thumbnails") = 1
                Next
                Return Ok(New JObject From {{"id", a("id")}, {"images", a("images").Count()}})
            Case "94"
                Dim m = Find("media", Arg(p, "mediaID"))
                Return If(m Is Nothing, Fail("Media by id " & Arg(p, "mediaID") & " not found"), Ok(m))
            Case "98", "99"
                Dim a = Find("articles", id)
                If a Is Nothing Then Return Fail("Article by id " & id & " not found")
                Dim listName = If(mode = "98", "downloads", "images")
                For Each entry In a(listName)
                    Dim m = Find("media", S(entry("mediaId")))
                    If m IsNot Nothing Then m.Remove()
                Next
                a(listName) = New JArray
                Return OkId(a("id"))
            Case "101"
                Dim number = Arg(p, "ordernumber")
                Dim found = FindDetail(number)
                If found.Item1 Is Nothing Then Return Fail("Variant by number " & number & " not found")
                If found.Item2 Is found.Item1("mainDetail") Then Return Fail("The main variant " & number & " can not be deleted")
                found.Item2.Remove()
                Return OkId(found.Item2("id"))
        End Select
        Return Fail("Unknown mode " & mode)
    End Function

    ' Modes 8 and 20: "GET {section}".
    Function GetSection(section As String) As String
        Dim parts = section.Split({"/"c}, 2)
        Dim key = If(parts.Length > 1, parts(1).Split("?"c)(0), "")
        Select Case parts(0)
            Case "version"
                Dim v = Setting("shopVersion")
                Return If(v = "", Fail("Shop version unknown"), Ok(New JObject From {{"version", v}}))
            Case "variants"
                Dim found = FindDetail(key)
                Return If(found.Item1 Is Nothing, Fail("Variant by number " & key & " not found"), Ok(found.Item2))
            Case "categories", "countries", "manufacturers", "units", "propertyGroups"
                If key = "" Then Return OkList(Col(If(parts(0) = "manufacturers", "suppliers", parts(0))).OfType(Of JObject))
            Case "articles", "media", "orders", "customers"
            Case Else
                Return Fail("Unknown section " & section)
        End Select
        Dim o = Find(parts(0), key)
        If o Is Nothing Then Return Fail(parts(0) & " by id " & key & " not found")
        Return Ok(If(parts(0) = "articles", Articles.Out(o), o))
    End Function

    Function OrderChange(mode As String, orderId As String, p As Dictionary(Of String, String)) As String
        Dim order = Find("orders", orderId)
        If order Is Nothing Then Return Fail("Order by id " & orderId & " not found")
        Dim id = Arg(p, "id")
        Select Case mode
            Case "9", "96"
                Dim stateCol = If(mode = "9", "orderStates", "paymentStates")
                Dim state = Find(stateCol, id)
                If state Is Nothing Then Return Fail("Status " & id & " not found")
                Dim key = If(mode = "9", "orderStatus", "paymentStatus")
                order(key & "Id") = state("id")
                order(key) = state.DeepClone()
            Case "95"
                Dim d As Date
                If Not Date.TryParse(Arg(p, "clearedDate"), New CultureInfo("de-DE"), DateTimeStyles.None, d) Then Return Fail("Invalid clearedDate")
                order("clearedDate") = d.ToString("yyyy-MM-dd")
            Case "97"
                order("trackingCode") = id
            Case "100"
                For Each entry As JProperty In ParseJ(id)("details")
                    Dim detail = order("details").OfType(Of JObject).FirstOrDefault(Function(x) S(x("id")) = S(entry.Value("id")))
                    If detail Is Nothing Then Return Fail("Order detail " & S(entry.Value("id")) & " not found")
                    MergeInto(detail, DirectCast(entry.Value, JObject))
                Next
        End Select
        Return OkId(order("id"))
    End Function

    ' Mode 1/2 send key=value pairs joined by ';', modes 25/26 JSON.
    Function CategoryData(mode As String, data As String) As JObject
        Dim c As JObject
        If mode = "1" OrElse mode = "2" Then
            c = New JObject
            For Each pair In data.Split(";"c)
                Dim eq = pair.IndexOf("="c)
                If eq > 0 Then c(pair.Substring(0, eq)) = pair.Substring(eq + 1)
            Next
        Else
            c = DirectCast(ParseJ(data), JObject)
        End If
        For Each k In {"id", "parentId", "position"}
            If c(k) IsNot Nothing Then c(k) = CInt(Dec(S(c(k))))
        Next
        If c("active") IsNot Nothing Then c("active") = Flag(c("active"))
        Return c
    End Function

    Sub DeleteCategory(catId As String)
        For Each child In Col("categories").OfType(Of JObject).Where(Function(x) S(x("parentId")) = catId).ToList()
            DeleteCategory(S(child("id")))
        Next
        Find("categories", catId).Remove()
        For Each a As JObject In Col("articles")
            For Each c In If(a("categories"), New JArray).Where(Function(x) S(x("id")) = catId).ToList()
                c.Remove()
            Next
        Next
    End Sub

    Function CreateIn(colName As String, data As String) As String
        Dim o = DirectCast(ParseJ(data), JObject)
        o.Remove("id")
        Return OkId(AddItem(colName, o)("id"))
    End Function

    Function UpdateIn(colName As String, key As String, data As String) As String
        Dim o = Find(colName, key)
        If o Is Nothing Then Return Fail(colName & " by id " & key & " not found")
        MergeInto(o, DirectCast(ParseJ(data), JObject))
        Return OkId(o("id"))
    End Function

    Function DeleteIn(colName As String, key As String) As String
        Dim o = Find(colName, key)
        If o Is Nothing Then Return Fail(colName & " by id " & key & " not found")
        o.Remove()
        Return OkId(o("id"))
    End Function

    Function Ok(data As JToken) As String
        Return New JObject From {{"success", True}, {"data", data}}.ToString(Formatting.None)
    End Function

    Function OkId(id As JToken) As String
        Return Ok(New JObject From {{"id", id}})
    End Function

    ' Callers turn lists into XML and take each element whose first child is id: no empty data member.
    Function OkList(items As IEnumerable(Of JObject)) As String
        Dim arr As New JArray(items)
        Dim o As New JObject From {{"success", True}}
        If arr.Count > 0 Then o("data") = arr
        o("total") = arr.Count
        Return o.ToString(Formatting.None)
    End Function

    ' Logical failures: HTTP 200, "No Success" at characters 5-14. Mode 14 callers test the end
    ' of the body without "</p>".
    Function Fail(msg As String, Optional closeP As Boolean = True) As String
        Return "<h1>No Success</h1><p>" & msg & If(closeP, "</p>", "")
    End Function

    Function Arg(p As Dictionary(Of String, String), key As String) As String
        Dim v As String = Nothing
        Return If(p.TryGetValue(key, v), v, "")
    End Function

    Function After(value As String, prefix As String) As String
        Return If(value.StartsWith(prefix), value.Substring(prefix.Length), value)
    End Function
End Module
