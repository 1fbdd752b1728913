' Stand-in for the shop gateway (the real gateway script and shop are not here): articles, variants
' and media, shared by the gateway modes and the REST paths.
Module Articles
    ' Creates an article from the data the connector sends; returns Nothing and sets err on failure
    ' (dup is set when the number is taken already).
    Function Create(data As JObject, ByRef err As String, ByRef dup As Boolean) As JObject
        Normalize(data)
        Dim number = S(data.SelectToken("mainDetail.number"))
        If number = "" Then err = "mainDetail.number is missing" : Return Nothing
        If FindDetail(number).Item1 IsNot Nothing Then err = "Ordernumber " & number & " already exists" : dup = True : Return Nothing
        err = CheckMedia(data)
        If err <> "" Then Return Nothing
        Dim attrs As New JObject
        For n = 1 To 20
            attrs("attr" & n) = ""
        Next
        Dim a As New JObject From {{"id", NewId()}, {"name", ""}, {"description", ""}, {"descriptionLong", ""}, {"active", 1},
            {"added", Date.Today.ToString("yyyy-MM-dd")}, {"keywords", ""}, {"highlight", False}, {"lastStock", False},
            {"mainDetail", New JObject From {{"number", number}, {"active", 1}, {"inStock", 0}, {"shippingFree", False},
                {"attribute", attrs}, {"configuratorOptions", New JArray}, {"prices", New JArray}}},
            {"categories", New JArray}, {"links", New JArray}, {"images", New JArray}, {"downloads", New JArray},
            {"similar", New JArray}, {"related", New JArray}, {"details", New JArray}}
        Apply(a, data)
        Col("articles").Add(a)
        Return a
    End Function

    ' Merges an update into a stored article; returns "" or the error.
    Function Update(a As JObject, data As JObject) As String
        Normalize(data)
        Dim err = CheckMedia(data)
        If err = "" Then Apply(a, data)
        Return err
    End Function

    Sub Apply(a As JObject, data As JObject)
        Dim variants = TryCast(data("variants"), JArray)
        data.Remove("variants")
        If TypeOf data("categories") Is JArray Then
            Dim cats As New JArray
            For Each c In data("categories")
                Dim cat = Find("categories", S(c("id")))
                cats.Add(New JObject From {{"id", CInt(Dec(S(c("id"))))}, {"name", If(cat Is Nothing, "", S(cat("name")))}})
            Next
            data("categories") = cats
        End If
        For Each listName In {"images", "downloads"}
            For Each m As JObject In If(TryCast(data(listName), JArray), New JArray)
                If S(m("mediaId")) = "" AndAlso S(m("link")) <> "" Then
                    m("mediaId") = NewMedia(If(S(m("description")) <> "", S(m("description")), S(m("name"))), S(m("link")), If(listName = "images", -1, -6))("id")
                End If
            Next
        Next
        MergeInto(a, data)
        If variants Is Nothing Then Return
        Dim main = DirectCast(a("mainDetail"), JObject)
        For Each v As JObject In variants
            Dim number = S(v("number"))
            If number = S(main("number")) OrElse S(v("isMain")) = "1" Then
                MergeInto(main, v)
                main("number") = number
                Continue For
            End If
            Dim d = DirectCast(a("details"), JArray).OfType(Of JObject).FirstOrDefault(Function(x) S(x("number")) = number)
            If d Is Nothing Then
                DirectCast(a("details"), JArray).Add(New JObject From {{"id", NewId()}, {"number", number}, {"active", 1}, {"inStock", 0}, {"configuratorOptions", New JArray}})
                d = DirectCast(a("details").Last, JObject)
            End If
            MergeInto(d, v)
        Next
    End Sub

    ' Read-back keys differ from the sent ones (instock -> inStock, laststock -> lastStock), flags
    ' are numeric 1/0, configurator options carry their option as name.
    Sub Normalize(t As JToken)
        Dim o = TryCast(t, JObject)
        If o Is Nothing Then
            For Each c In t.Children().ToList()
                Normalize(c)
            Next
            Return
        End If
        For Each p In o.Properties().ToList()
            Normalize(p.Value)
            Select Case p.Name
                Case "instock", "inStock" : p.Replace(New JProperty("inStock", CInt(Fix(Dec(S(p.Value))))))
                Case "laststock" : p.Replace(New JProperty("lastStock", p.Value))
                Case "active" : p.Value = Flag(p.Value)
                Case "option" : If TypeOf p.Value Is JValue AndAlso o("name") Is Nothing Then o("name") = p.Value
            End Select
        Next
    End Sub

    ' Images and downloads must exist: a mediaId in the store, a link the shop can read.
    Function CheckMedia(data As JObject) As String
        For Each listName In {"images", "downloads"}
            For Each m As JObject In If(TryCast(data(listName), JArray), New JArray)
                If S(m("mediaId")) <> "" AndAlso Find("media", S(m("mediaId"))) Is Nothing Then Return "Media by id " & S(m("mediaId")) & " not found"
                If S(m("mediaId")) = "" AndAlso S(m("link")) <> "" AndAlso Not Readable(S(m("link"))) Then Return "Could not open " & S(m("link")) & " for reading"
            Next
        Next
        Return ""
    End Function

    Function Readable(link As String) As Boolean
        Try
            Dim req = WebRequest.Create(link)
            req.Timeout = 10000
            req.GetResponse().Close()
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Media from a file the shop fetches (modes 30, 91, 92 and link images); albumId -1 images, -6 files.
    Function NewMedia(title As String, path As String, album As Integer) As JObject
        Dim file = path.Substring(path.LastIndexOfAny({"/"c, "\"c}) + 1)
        Dim m As New JObject From {{"id", NewId()}, {"name", IO.Path.GetFileNameWithoutExtension(file)},
            {"extension", IO.Path.GetExtension(file).TrimStart("."c)}, {"path", path}, {"description", title}, {"albumId", album}}
        Col("media").Add(m)
        Return m
    End Function

    ' (article, detail) for an order number: the main detail or one of the variants.
    Function FindDetail(number As String) As Tuple(Of JObject, JObject)
        For Each a As JObject In Col("articles")
            If S(a.SelectToken("mainDetail.number")) = number Then Return Tuple.Create(a, DirectCast(a("mainDetail"), JObject))
            For Each d As JObject In If(a("details"), New JArray)
                If S(d("number")) = number Then Return Tuple.Create(a, d)
            Next
        Next
        Return Tuple.Create(Of JObject, JObject)(Nothing, Nothing)
    End Function

    ' Categories come back keyed by id for shop versions below 5, as a list from 5 on.
    Function Out(a As JObject) As JObject
        Dim o = DirectCast(a.DeepClone(), JObject)
        Dim v = Setting("shopVersion")
        If v <> "" AndAlso Val(v) < 5 Then
            Dim byId As New JObject
            For Each c In a("categories")
                byId(S(c("id"))) = c.DeepClone()
            Next
            o("categories") = byId
        End If
        Return o
    End Function
End Module
