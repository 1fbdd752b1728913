' Stand-in for the shop gateway (the real shop is not here): the shop's REST article paths
' <shop host>/api/articles[/id] (GET, POST, PUT, DELETE), user "api" with the API key, answered
' from the same article store as the gateway modes.
Module Rest
    Sub Handle(ctx As HttpListenerContext, id As String, body As String)
        If Not Authorized(ctx.Request.Headers("Authorization")) Then
            ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""Shop REST-API""")
            Send(ctx, 401, "application/json", "{""success"":false,""message"":""Invalid or missing auth""}")
            Return
        End If
        Dim a = If(id = "", Nothing, Find("articles", id))
        If id <> "" AndAlso a Is Nothing Then
            Send(ctx, 404, "application/json", Failure("Article by id " & id & " not found"))
            Return
        End If
        Dim err As String = "", dup As Boolean
        Try
            Select Case ctx.Request.HttpMethod
                Case "GET"
                    If a IsNot Nothing Then
                        Send(ctx, 200, "application/json", Modes.Ok(Articles.Out(a)))
                    Else
                        Send(ctx, 200, "application/json", New JObject From {{"success", True}, {"data", Col("articles")}, {"total", Col("articles").Count}}.ToString(Formatting.None))
                    End If
                    Return
                Case "POST"
                    If a Is Nothing Then a = Articles.Create(DirectCast(ParseJ(body), JObject), err, dup) Else err = "POST needs no id"
                Case "PUT"
                    If a Is Nothing Then err = "PUT needs an id" Else err = Articles.Update(a, DirectCast(ParseJ(body), JObject))
                Case "DELETE"
                    If a Is Nothing Then err = "DELETE needs an id" Else a.Remove()
            End Select
        Catch ex As JsonException
            err = "Invalid JSON: " & ex.Message
        End Try
        If err <> "" Then
            Send(ctx, If(dup, 500, 400), "application/json", Failure(err))
        Else
            Save()
            Send(ctx, If(ctx.Request.HttpMethod = "POST", 201, 200), "application/json", Modes.OkId(a("id")))
        End If
    End Sub

    Function Authorized(header As String) As Boolean
        If header Is Nothing OrElse Not header.StartsWith("Basic ") OrElse ValidKey() = "" Then Return False
        Return Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim())) = "api:" & ValidKey()
    End Function

    Function Failure(message As String) As String
        Return New JObject From {{"success", False}, {"message", message}}.ToString(Formatting.None)
    End Function
End Module
