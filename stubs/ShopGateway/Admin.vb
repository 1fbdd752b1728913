' Stand-in for the shop gateway (the real gateway script and shop are not here): admin paths that
' put shop-side data in for tests and tries.
'   GET  /admin/store                 the whole store
'   POST /admin/reset                 back to a fresh store
'   POST /admin/settings {..}         merges settings: shopVersion, interfaceVersion, apikey
'   GET  /admin/<collection>          the items of a collection
'   POST /admin/<collection> {..}|[..] adds items (an item with a known id replaces it)
Module Admin
    Sub Handle(ctx As HttpListenerContext, name As String, body As String)
        If name = "manufacturers" Then name = "suppliers"
        Dim post = ctx.Request.HttpMethod = "POST"
        If name = "store" AndAlso Not post Then
            Send(ctx, 200, "application/json", Data.ToString(Formatting.Indented))
        ElseIf name = "reset" AndAlso post Then
            Data = Fresh()
            Save()
            Send(ctx, 200, "application/json", "{""success"":true}")
        ElseIf name = "settings" AndAlso post Then
            MergeInto(DirectCast(Data("settings"), JObject), DirectCast(ParseJ(body), JObject))
            Save()
            Send(ctx, 200, "application/json", Data("settings").ToString(Formatting.None))
        ElseIf Collections.Contains(name) AndAlso Not post Then
            Send(ctx, 200, "application/json", Col(name).ToString(Formatting.None))
        ElseIf Collections.Contains(name) Then
            Dim t = ParseJ(body)
            Dim ids As New JArray
            For Each item As JObject In If(TypeOf t Is JArray, t, New JArray(t))
                ids.Add(AddItem(name, If(name = "orders", SeedOrder(item), item))("id"))
            Next
            Save()
            Send(ctx, 200, "application/json", New JObject From {{"success", True}, {"data", ids}}.ToString(Formatting.None))
        Else
            Send(ctx, 404, "text/plain", "Unknown admin path " & name)
        End If
    End Sub

    ' An order put in is open (status 0) unless it says otherwise; its positions get ids and the
    ' order number; the status objects follow the status ids.
    Function SeedOrder(o As JObject) As JObject
        If o("orderStatusId") Is Nothing Then o("orderStatusId") = 0
        If o("paymentStatusId") Is Nothing Then o("paymentStatusId") = 17
        For Each pair In {New String() {"orderStatus", "orderStates"}, New String() {"paymentStatus", "paymentStates"}}
            Dim state = Find(pair(1), S(o(pair(0) & "Id")))
            If o(pair(0)) Is Nothing AndAlso state IsNot Nothing Then o(pair(0)) = state.DeepClone()
        Next
        For Each d As JObject In If(o("details"), New JArray)
            If S(d("id")) = "" Then d.AddFirst(New JProperty("id", NewId()))
            If d("number") Is Nothing Then d("number") = o("number")
        Next
        Return o
    End Function
End Module
