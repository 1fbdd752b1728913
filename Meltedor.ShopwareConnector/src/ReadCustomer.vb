Imports System.Net
Imports System.Web
Imports System.Web.Script.Serialization


Module ReadCustomer
    Public Function IReadCustomer(customerID As Integer) As String
        Dim client = New WebClient()
        Dim json As String
        Dim URL As String
        Dim creds As String

        Dim jss = New JavaScriptSerializer()

        creds = GetCredentials()
        'Anhand der Kunden-ID im Shop die Shopware-Kundennummer auslesen. Die Shopware-Kundennummer bitte immer gleich der OL-Kundennummer setzen!
        'Spezifizieren über jaldetoKundennummer!!!!
        URL = creds & "&mode=8&section=customers/" & customerID 'Nur den Kunden mit der ID=customerID auslesen
        json = client.DownloadString(URL)

        Try
            Dim values = jss.Deserialize(Of Dictionary(Of String, Object))(json)

            Return values.Item("data")("billing")("number").ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Function IReadCustomerAttr(icustomerID As Integer, iAttr As Integer) As String
        Dim client = New WebClient()
        Dim json As String
        Dim URL As String
        Dim creds As String

        Dim jss = New JavaScriptSerializer()

        creds = GetCredentials()
        'Anhand der Kunden-ID im Shop das Attributfeld des Kunden auslesen.
        URL = creds & "&mode=8&section=customers/" & icustomerID 'Nur den Kunden mit der ID=customerID auslesen
        json = client.DownloadString(URL)

        Try
            Dim values = jss.Deserialize(Of Dictionary(Of String, Object))(json)

            Return values.Item("data")("attribute")("attr" & iAttr).ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

End Module
