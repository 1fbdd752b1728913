' Stand-in for the vendor's version check service (the real one is not here):
' GET /Webservice.svc/Mode=1/Anwendung=X/Version=NNN/VersionBis=MMM answers "0" (a JSON string) when
' NNN is at least the newest interface version put in through POST /admin/settings
' {"interfaceVersion":"6.4.3"}, otherwise that newest version.
Module VersionCheck
    Sub Handle(ctx As HttpListenerContext, path As String)
        Dim newest = Setting("interfaceVersion")
        Dim asked = path.Split("/"c).FirstOrDefault(Function(x) x.StartsWith("Version="))
        If newest = "" OrElse asked Is Nothing Then
            Send(ctx, 404, "text/plain", "No interface version known or no version asked")
            Return
        End If
        Dim isCurrent = Val(asked.Substring(8)) >= Val(newest.Replace(".", ""))
        Send(ctx, 200, "application/json", JsonConvert.ToString(If(isCurrent, "0", newest)))
    End Sub
End Module
