Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports jaldeto.Shopware81
Imports Sagede.OfficeLine.Wawi.BelegBasic
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.ProxyData
Imports Sagede.OfficeLine.Interop
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Data.Entities
Imports Sagede.Core.Tools

Module UpdateOrderService

    ''' <summary>
    ''' Sends the tracking code of an ERP document to its shop order. Each check below ends the sub
    ''' without a message: property 71101 is "0", bBestellstatus is not 1, property 71097 is not -1,
    ''' the document has no positive shop order id, or its document type is not counted as
    ''' delivered. Exceptions are shown in a message box.
    ''' </summary>
    Private Sub UpdateTrackingCode(oMandant As Mandant, oBeleg As Beleg)

        Dim connector As New ShopwareConnector
        Dim oConn As IGenericConnection = CType(oMandant.MainDevice, GenericDevice).GenericConnection
        Dim genericLookup As New GenericDataLookup(oConn)
        Dim lpswiWebshopTrackingCode As String
        Dim trackingCode As String

        Try
            ' Property 71101 holds the name of the document user property that carries the
            ' tracking code, and the value "0" turns the feature off.
            lpswiWebshopTrackingCode = ConversionHelper.ToString(oMandant.PropertyManager.GetValue(71101))
            If lpswiWebshopTrackingCode = "0" Then
                connector = Nothing
                Exit Sub
            End If

            connector.InitMandantNET(oMandant, True)

            Dim serialNumber As String = ConversionHelper.ToString(oMandant.License.SerialNumber)
            ' Only one zero is added, so "12345678" becomes "012345678" while a seven-character
            ' number ends up with eight characters.
            If Len(serialNumber) < 9 Then
                serialNumber = "0" & serialNumber
            End If

            If ConversionHelper.ToInt32(ShopwareConnector.bBestellstatus) <> 1 Then
                Exit Sub
            End If

            connector.Berechtigungen(serialNumber, "0")
            connector.InitMandantNET(oMandant, True)

            If ConversionHelper.ToInt32(oMandant.PropertyManager.GetValue(71097)) <> -1 Then
                Exit Sub
            End If

            If ConversionHelper.ToInt32(oBeleg.UserProperty("USER_jaldetoWebshopBestellID")) <= 0 Then
                Exit Sub
            End If

            If Not oBeleg.Belegart.GleichgewichtsStatistikGeliefert Then
                Exit Sub
            End If

            ' The tracking code comes from the user property named by 71101, not from a fixed
            ' field.
            trackingCode = ConversionHelper.ToString(oBeleg.UserProperty(lpswiWebshopTrackingCode))

            connector.UpdateOrderTrackingCodeByOrderNumber(ConversionHelper.ToInt32(oBeleg.UserProperty("USER_jaldetoWebshopBestellID")), trackingCode, True)

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical, "Fehler")



        End Try

    End Sub
End Module

Module UpdateSupplier

    ''' <summary>
    ''' Sends name and link as mode 42 for the shop supplier SupplierID. The reply is only parsed,
    ''' so a failed request or a reply that is not JSON shows an error box, and nothing is written
    ''' locally.
    ''' </summary>
    Public Sub IUpdateSupplier(Name As String, Link As String, SupplierID As Integer)

        Dim Body As String
        Dim URL As String
        Dim myClient As New Net.WebClient
        Dim strCredentials, sString As String

        strCredentials = Tools.GetCredentials()

        If strCredentials = "" Then

            Exit Sub

        End If

        ' The data parameter is the JSON text from add_Supplier, appended to the URL without
        ' further encoding.
        URL = strCredentials & "&mode=42" & "&id=" & SupplierID & "&data=" & CreateSupplier.add_Supplier(Name, Link)

        Try
            Body = (myClient.DownloadString(URL))

            Dim javaScriptSerializer As JavaScriptSerializer = New JavaScriptSerializer()
            Dim response As Dictionary(Of String, Object) = javaScriptSerializer.Deserialize(Of Dictionary(Of String, Object))(Body)

        Catch myexception As Exception

            MsgBox(myexception.Message, MsgBoxStyle.Critical, "Fehler")


        End Try

    End Sub
End Module

Module CreateSupplier

    ''' <summary>
    ''' Mode 40 creates the supplier in the shop. The local row is inserted only after the reply's
    ''' data.id has been read, so a rejected or unreadable reply leaves jaldetoWebshopHersteller
    ''' unchanged.
    ''' </summary>
    Public Sub ICreateSupplier(Name As String, Link As String)

        Dim Body As String = ""
        Dim URL As String
        Dim myClient As New Net.WebClient
        Dim strCredentials, sString As String

        strCredentials = Tools.GetCredentials()
        If strCredentials = "" Then

            Exit Sub

        End If

        URL = strCredentials & "&mode=40" & "&data=" & add_Supplier(Name, Link)

        Try
            Body = (myClient.DownloadString(URL))

            Dim javaScriptSerializer As JavaScriptSerializer = New JavaScriptSerializer()
            Dim response As Dictionary(Of String, Object) = javaScriptSerializer.Deserialize(Of Dictionary(Of String, Object))(Body)

            Dim id As Integer
            id = response("data")("id")
            ' Name fills both Name and Matchcode, Kto stays NULL, and every text passes through
            ' ReplaceHochkomma before it is quoted.
            sString = "INSERT INTO jaldetoWebshopHersteller(HerstellerID,Name,Mandant,Kto,Matchcode,Link)" _
                    & " VALUES(" & id & ",'" & Tools.ReplaceHochkomma(Name) & "'," _
                    & ShopwareConnector._mandant.Id & ",NULL,'" & Tools.ReplaceHochkomma(Name) & "','" _
                    & Tools.ReplaceHochkomma(Link) & "')"

            CType(ShopwareConnector._mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sString)
        Catch myexception As Exception

            ' Body is appended so the raw shop reply is visible; it is still empty when the
            ' request itself failed.
            MsgBox(myexception.Message & vbCrLf & Body, MsgBoxStyle.Critical, "Fehler")

        End Try

    End Sub

    ''' <summary>
    ''' Each key carries a number after ":". That number is matched against ParameterTyp.ByItem,
    ''' which writes "key":"value" followed by a comma, or ByItem2, which writes the pair without
    ''' one. The last pair must therefore match ByItem2, and a number that matches neither drops the
    ''' pair. With name A and link B the result is {"name":"A","link":"B"}.
    ''' </summary>
    Public Function add_Supplier(Name As String, Link As String) As String

        Dim lpParams As New Dictionary(Of String, String)
        Dim lpItems() As String
        Dim lpArt As Integer
        Dim lpString As String = ""
        'Für String
        Dim lpBuilder As New Text.StringBuilder
        Dim lpValues As String

        lpParams.Add("name:1", Tools.ReplaceZeichen(Name, False, False))
        lpParams.Add("link:3", Tools.ReplaceZeichen(Link, False, False))

        For Each ix As String In lpParams.Keys

            lpItems = Split(ix, ":")
            ' A key without ":" makes this line throw.
            lpArt = lpItems(1)

            If lpParams(ix) Is Nothing Then

                lpValues = ""

            Else

                lpValues = lpParams(ix).ToString

            End If

            Select Case lpArt

                Case (Enumerations.ParameterTyp.ByItem)

                    lpString = lpBuilder.Append(Chr(34) & lpItems(0) & Chr(34) & ":" & Chr(34) & lpValues & Chr(34) & ",").ToString

                Case (Enumerations.ParameterTyp.ByItem2)

                    lpString = lpBuilder.Append(Chr(34) & lpItems(0) & Chr(34) & ":" & Chr(34) & lpValues & Chr(34)).ToString


            End Select

        Next

        ' lpString holds the builder's whole text after the latest append, so it stays "" and the
        ' result is "{}" only when no pair matched.
        add_Supplier = "{" & lpString & "}"

    End Function
End Module
