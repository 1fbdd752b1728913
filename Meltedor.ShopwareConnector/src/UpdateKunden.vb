Imports System.Net
Imports Meltedor.ShopwareConnector.Tools
Imports System.Web.Script.Serialization

Module UpdateKunden
    Public Sub IUpdateKunde(ByVal Kto As String, ByVal Adresse As Integer, ByVal CustomerID As Integer, ByVal Zahlungsart As Integer)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        ' The data is built outside the Try, so an exception from add_Kunde reaches the caller.
        sUrl = cred & "&mode=81&id=" & CustomerID & "&data=" & CreateKunde.add_Kunde(Kto, CStr(Adresse), True, Zahlungsart)

        Try
            sResult = Client.DownloadString(sUrl)
            Dim serializer As New JavaScriptSerializer()
            ' Errors from the request or from parsing the reply are shown in a message.
            Dim arrJSONDecode As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(sResult)

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Fehler")
        End Try
    End Sub

    Public Sub IUpdateKundengruppe(ByVal Kuerzel As String, ByVal CustomerGroupID As Integer)
        Dim Client As New WebClient
        Dim sResult As String = ""
        Dim sUrl As String

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        sUrl = cred & "&mode=83&id=" & CustomerGroupID & "&data=" & CreateKunde.add_Kundengruppe(Kuerzel, "")
        Try
            sResult = Client.DownloadString(sUrl)

            Dim serializer As New JavaScriptSerializer()
            Dim arrJSONDecode As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(sResult)
            ' The reply must be a JSON object whose "data" entry has an "id". Otherwise the Catch
            ' shows the raw reply, or the exception message when the request itself failed.
            CustomerGroupID = CInt(arrJSONDecode("data")("id"))

        Catch ex As Exception
            MsgBox(If(sResult = "", ex.Message, sResult), vbCritical, "Fehler")
        End Try
    End Sub


End Module
