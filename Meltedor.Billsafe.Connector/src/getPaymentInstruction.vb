' Sends a form-style getPaymentInstruction POST to the Billsafe URL using the shared credentials,
' and reads the XML reply into a CBankData. Any failure inside the Try shows a message box and
' returns the object with success False. Fields parsed before the failure stay set.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml


Module getPaymentInstruction

    Public Function IgetPaymentInstruction(transactionId As Integer) As CBankData
        Dim sBetrag As String
        Dim oResult As New CBankData

        ' Login is read outside the Try, so calling this before ReadLoginData raises to the caller
        ' instead of showing the message box.
        Dim request As HttpWebRequest = WebRequest.Create(BillsafeConnector.Login.URL)

        Dim encoding As New ASCIIEncoding()

        ' For transactionId 42, the body ends with "&format=XML&transactionId=42". The credential
        ' values are concatenated as they are.
        Dim request_message As String = "method=getPaymentInstruction&merchant_id=" & BillsafeConnector.Login.MerchantID & "&merchant_license=" & BillsafeConnector.Login.MerchantLicense & "&application_signature=" & BillsafeConnector.Login.ApplicationSignature & "&application_version=1&format=XML&transactionId=" & transactionId & ""
        Dim byteRequestMessage() As Byte = encoding.GetBytes(request_message)
        Dim xmlResult As String
        Dim xmlDoc As New XmlDocument
        Dim ressource As XmlNode = Nothing
        Try
            ' set request method, content type and length
            request.Method = "POST"
            request.ContentType = "text/xml; charset=UTF-8"
            request.ContentLength = byteRequestMessage.Length
            ' write request
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(byteRequestMessage, 0, byteRequestMessage.Length)
            requestStream.Close()

            ' read response
            Dim response As HttpWebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim responseReader As New StreamReader(responseStream)
            xmlResult = responseReader.ReadToEnd()
            response.Close()


            xmlDoc.loadxml(xmlResult)



            ' If the root element or any instruction child is missing, SelectSingleNode returns
            ' Nothing, and the following InnerText access throws into the Catch.
            ressource = xmlDoc.SelectSingleNode("response")


            oResult.Bank = ressource.SelectSingleNode("instruction/bankName").InnerText
            oResult.BIC = ressource.SelectSingleNode("instruction/bic").InnerText
            oResult.IBAN = ressource.SelectSingleNode("instruction/iban").InnerText
            oResult.Referenz = ressource.SelectSingleNode("instruction/reference").InnerText
            sBetrag = ressource.SelectSingleNode("instruction/amount").InnerText
            ' Convert.ToDecimal uses the current culture, so the point of "12.50" becomes that
            ' culture's decimal separator first.
            sBetrag = Replace(sBetrag, ".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
            oResult.Betrag = Convert.ToDecimal(sBetrag)
            ' Decimal Math.Round uses banker's rounding, so 12.505 becomes 12.50 and 12.515
            ' becomes 12.52.
            oResult.Betrag = Math.Round(oResult.Betrag, 2)
            oResult.empfaenger = ressource.SelectSingleNode("instruction/recipient").InnerText
            oResult.success = True
        Catch ex As Exception
            ' ressource is non-Nothing only once parsing has reached the response node, so network
            ' or XML load errors show just the message.
            MsgBox(ex.Message & vbCrLf & If(ressource IsNot Nothing, ressource.InnerXml, ""), vbOKOnly + vbExclamation, "Fehler Billsafe")
            oResult.success = False
        End Try

        Return oResult
    End Function

End Module
