' Stand-in for the shop gateway (the real gateway script and shop are not here): HTTP listener and routing.
' Start: mono ShopGateway.exe <port> <storefile.json> [apikey=KEY] [extra listener prefixes, e.g. http://versioncheck.example:80/]
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: ShopGateway.exe <port> <storefile.json> [apikey=KEY] [listener prefixes...]")
            Environment.Exit(2)
        End If
        Store.FilePath = args(1)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        For Each a In args.Skip(2)
            If a.StartsWith("apikey=") Then
                Store.CmdApiKey = a.Substring(7)
            Else
                listener.Prefixes.Add(If(a.EndsWith("/"), a, a & "/"))
            End If
        Next
        Store.Load()
        listener.Start()
        Console.WriteLine("ShopGateway listening on " & String.Join(" ", listener.Prefixes))
        Do
            Dim ctx = listener.GetContext()
            ThreadPool.QueueUserWorkItem(AddressOf Handle, ctx)
        Loop
    End Sub

    Sub Handle(state As Object)
        Dim ctx = DirectCast(state, HttpListenerContext)
        Try
            Dim req = ctx.Request
            Dim body As String
            Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                body = r.ReadToEnd()
            End Using
            Dim path = req.Url.AbsolutePath
            Dim raw = req.RawUrl
            Dim query = If(raw.Contains("?"), raw.Substring(raw.IndexOf("?"c) + 1), "")
            Dim restMatch = Regex.Match(path, "/api/articles(?:/(\d+))?/?$")
            If path.StartsWith("/admin/") Then
                SyncLock Store.Gate
                    Admin.Handle(ctx, path.Substring(7).TrimEnd("/"c), body)
                End SyncLock
            ElseIf path.Contains("/Webservice.svc/Mode=") Then
                SyncLock Store.Gate
                    VersionCheck.Handle(ctx, path)
                End SyncLock
            ElseIf restMatch.Success Then
                SyncLock Store.Gate
                    Rest.Handle(ctx, restMatch.Groups(1).Value, body)
                End SyncLock
            ElseIf req.HttpMethod = "POST" AndAlso body.Contains("method=") Then
                SyncLock Store.Gate
                    Billsafe.Handle(ctx, body)
                End SyncLock
            ElseIf Regex.IsMatch(query, "(^|&)mode=") Then
                Dim reply As String
                SyncLock Store.Gate
                    reply = Modes.Gateway(ParseQuery(query))
                End SyncLock
                Send(ctx, 200, If(reply.StartsWith("{"), "application/json", "text/html"), reply)
            Else
                Send(ctx, 404, "text/plain", "Not found: " & path)
            End If
        Catch ex As Exception
            Try
                Send(ctx, 500, "text/plain", ex.ToString())
            Catch
            End Try
        End Try
    End Sub

    ' Splits the raw query. data=, path= and (mode 100) id= take the rest of the line, since the
    ' caller sends them last and unescaped. Values are percent-decoded; '+' stays '+'.
    Function ParseQuery(q As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim i = 0
        While i < q.Length
            Dim amp = q.IndexOf("&"c, i)
            Dim seg = If(amp < 0, q.Substring(i), q.Substring(i, amp - i))
            Dim eq = seg.IndexOf("="c)
            Dim key = If(eq < 0, seg, seg.Substring(0, eq))
            If eq >= 0 AndAlso (key = "data" OrElse key = "path" OrElse (key = "id" AndAlso d.ContainsKey("mode") AndAlso d("mode") = "100")) Then
                d(key) = Uri.UnescapeDataString(q.Substring(i + eq + 1))
                Exit While
            End If
            d(key) = If(eq < 0, "", Uri.UnescapeDataString(seg.Substring(eq + 1)))
            i = If(amp < 0, q.Length, amp + 1)
        End While
        Return d
    End Function

    Sub Send(ctx As HttpListenerContext, status As Integer, contentType As String, body As String)
        Dim bytes = Encoding.UTF8.GetBytes(body)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType & "; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub
End Module
