Imports Meltedor.Billsafe.Connector

Public Class BillsafeTests
    Private ReadOnly Url As String = Gateway & "/billsafe"

    <Fact>
    Public Sub PaymentInstructionIsReadFromTheReply()
        ' Seeds the reply for transaction 4711 through the admin endpoint; the amount arrives as
        ' the string "59.95", so the connector must turn it into a Decimal on its own.
        Admin("/admin/billsafe", "{""transactionId"":4711,""merchant_id"":""M1"",""merchant_license"":""L1"",""recipient"":""Billsafe GmbH"",""iban"":""DE02120300000000202051"",""bic"":""BYLADEM1001"",""bankName"":""DKB"",""amount"":""59.95"",""reference"":""BS-4711""}")
        Dim connector As New BillsafeConnector
        ' Login must be complete before getPaymentInstruction is called; ReadLoginData reports
        ' that as its Boolean, and the last test shows it giving False.
        Assert.True(connector.ReadLoginData(Url, "M1", "L1", "Signatur"))

        Dim data = connector.getPaymentInstruction(4711)

        Assert.True(data.success)
        Assert.Equal({"Billsafe GmbH", "DE02120300000000202051", "BYLADEM1001", "DKB", "BS-4711"}, {data.empfaenger, data.IBAN, data.BIC, data.Bank, data.Referenz})
        Assert.Equal(59.95D, data.Betrag)

        ' Where the point is the decimal separator, the amount is read the same.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is changed on the running thread only and put back in Finally, so a failed
        ' assertion cannot leave en-US behind for later tests on that thread.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Assert.Equal(59.95D, connector.getPaymentInstruction(4711).Betrag)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub UnknownTransactionFailsWithItsMessage()
        Dim connector As New BillsafeConnector
        connector.ReadLoginData(Url, "M1", "L1", "Signatur")
        ' Dialogs gathers the message boxes raised inside the Using block in Seen; ID 999999 was
        ' never seeded, so exactly one box, the failure message, must appear.
        Using dialogs As New Dialogs
            Assert.False(connector.getPaymentInstruction(999999).success)
            Assert.Single(dialogs.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub LoginWithAnEmptyFieldIsNotComplete()
        ' Only the license is empty here; URL, merchant and signature are filled, yet the login
        ' must still count as incomplete.
        Assert.False(New BillsafeConnector().ReadLoginData(Url, "M1", "", "Signatur"))
    End Sub
End Class
