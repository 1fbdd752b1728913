' Stand-in for the Billsafe payment service (the real one is not here): getPaymentInstruction for
' transactions put in through POST /admin/billsafe
' ({"transactionId":N,"merchant_id":..,"merchant_license":..,"recipient","iban","bic","bankName","amount","reference"}).
Imports System.Security

Module Billsafe
    Sub Handle(ctx As HttpListenerContext, body As String)
        Dim f As New Dictionary(Of String, String)
        For Each pair In body.Split("&"c)
            Dim eq = pair.IndexOf("="c)
            If eq > 0 Then f(pair.Substring(0, eq)) = Uri.UnescapeDataString(pair.Substring(eq + 1).Replace("+", " "))
        Next
        Dim merchantTx = Col("billsafe").OfType(Of JObject).Where(Function(t) S(t("merchant_id")) = Arg(f, "merchant_id") AndAlso
            S(t("merchant_license")) = Arg(f, "merchant_license")).ToList()
        Dim tx = merchantTx.FirstOrDefault(Function(t) S(t("transactionId")) = Arg(f, "transactionId"))
        Dim xml As String
        If Arg(f, "method") <> "getPaymentInstruction" Then
            xml = Failure("102", "Unknown method " & Arg(f, "method"))
        ElseIf merchantTx.Count = 0 OrElse Arg(f, "merchant_id") = "" Then
            xml = Failure("101", "Invalid merchant credentials")
        ElseIf tx Is Nothing Then
            xml = Failure("215", "Transaction " & Arg(f, "transactionId") & " not found")
        Else
            Dim amount = Dec(S(tx("amount"))).ToString("0.00", CultureInfo.InvariantCulture)
            xml = "<response><ack>OK</ack><instruction>" &
                String.Concat({"recipient", "iban", "bic", "bankName"}.Select(Function(k) Tag(k, S(tx(k))))) &
                Tag("amount", amount) & Tag("currencyCode", "EUR") & Tag("reference", S(tx("reference"))) &
                "</instruction></response>"
        End If
        Send(ctx, 200, "text/xml", "<?xml version=""1.0"" encoding=""UTF-8""?>" & xml)
    End Sub

    Function Failure(code As String, message As String) As String
        Return "<response><ack>ERROR</ack><errorList>" & Tag("code", code) & Tag("message", message) & "</errorList></response>"
    End Function

    Function Tag(name As String, value As String) As String
        Return "<" & name & ">" & SecurityElement.Escape(value) & "</" & name & ">"
    End Function
End Module
