' Imports orders from a Shopware web service into the staging tables jaldetoWebshopBelege (one
' header row per order) and jaldetoWebshopBelegePositionen (one row per order line).
' ReadOpenOrders downloads the open-order list in mode 7, converts the JSON to XML and saves it as
' Orders.xml in the directory from property 71067. GetIDsOpenOrders then reads the order IDs back
' from that file into the array that IReadOrders checks before it opens the import form.
' ImportOrder2 turns one order, from Order.xml or a passed XmlDocument, into staged rows and
' deletes them again if a step fails. The payment-status methods refresh staged orders that are
' not yet erzeugt through mode 8 requests, and in service mode messages go to log tables or log
' files instead of message boxes.
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Devices.Main
Imports Sagede.OfficeLine.Data.Entities.Main
Imports jaldeto.Shopware81
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Sagede.Shared.Core
Imports Sagede.Core.Tools
Imports System.Xml
Imports System.ComponentModel

''' <summary>
''' Every member uses the module-level _mandant for its database connection and property values.
''' bSQLLog decides whether service-mode messages go to the jaldetoWebshopServiceLog tables or to
''' the files at sPathServiceLog and sPathServiceLogDetail.
''' </summary>
Module ImportOrders

    ''' <summary>
    ''' Interactive entry point. It fetches the open order IDs and then shows frmImportOrders, or
    ''' reports that there are no new orders.
    ''' </summary>
    Sub IReadOrders()

        Dim form_res As New frmImportOrders
        Dim mycredentials As String = Tools.GetCredentials

        ' An empty credential string ends the method without a message and without any web
        ' request.
        If mycredentials = "" Then
            Exit Sub
        End If

        'In dieser Methode wird eine Liste der IDs aller noch nicht ausgelieferten Bestellungen erzeugt
        ReadOpenOrders(mycredentials, form_res.OrderIDs)
        ' Nothing here means that no ID list was produced, for example because the mode 7 response
        ' could not be parsed, so nothing is shown.
        If form_res.OrderIDs Is Nothing Then
            Exit Sub
        End If

        ' GetIDsOpenOrders marks "no orders" with a one-element array whose only entry is Nothing.
        ' A single real ID also gives length 1, so the element itself has to be tested.
        If form_res.OrderIDs.Length = 1 Then

            If form_res.OrderIDs(0) = Nothing Then

                MsgBox("Keine neuen Bestellungen!", MsgBoxStyle.Information, "Bestellungen abrufen")
            Else

                ' In both non-empty branches the array is cleared before the dialog opens. The
                ' list read here only decides whether the dialog is needed at all.
                form_res.OrderIDs = Nothing
                form_res.ShowDialog()
            End If
        Else

            form_res.OrderIDs = Nothing
            form_res.ShowDialog()
        End If

    End Sub
    ''' <summary>
    ''' Refreshes the payment status of every staged order of the current Mandant whose Erzeugt flag
    ''' is still 0. It sends one web request per order through IUpdatePaymentStatusByOrderID and
    ''' declares no return type, so it returns Nothing.
    ''' </summary>
    Public Function IUpdateOpenOrdersPaymentStatus()


        Dim strsql As String = "SELECT OrderID FROM jaldetoWebshopBelege WHERE Erzeugt=0 AND Mandant=" &
                    CStr(_mandant.Id) & ""

        Dim rs As IGenericRecordset
        rs = New GenericRecordset(_mandant.MainDevice)

        rs.Open(strsql, False)
        ' The Finally closes the recordset even when a per-order download throws. A failed
        ' download stops the loop, while a parse or update failure only shows a message and the
        ' loop continues.
        Try
            Do Until rs.EOF
                IUpdatePaymentStatusByOrderID(CInt(rs("OrderID")))
                rs.MoveNext()
            Loop
        Finally
            rs.Close()
        End Try
        rs = Nothing

    End Function

    ''' <summary>
    ''' Fetches one order in mode 8 and copies its payment status text into the staged header row.
    ''' It returns False when credentials are missing or parsing or the update fails.
    ''' </summary>
    Public Function IUpdatePaymentStatusByOrderID(orderID As Integer) As Boolean
        Dim webClient As New System.Net.WebClient
        Dim result As String
        Dim strUrlGesamt As String
        Dim strAuthentifizierung As String
        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
        strAuthentifizierung = Tools.GetCredentials()

        If strAuthentifizierung = "" Then
            Return False
        End If

        ' For orderID 57 the request is the credential URL followed by
        ' "&mode=8&section=orders/57". The download sits outside the Try, so network errors
        ' propagate to the caller.
        strUrlGesamt = strAuthentifizierung & "&mode=8&section=orders/" & CStr(orderID)
        result = webClient.DownloadString(strUrlGesamt)

        Dim payment_status As String
        Dim strSql As String
        Try
            ' The JSON becomes nested Dictionary(Of String, Object) values. The chained indexing
            ' below walks data, then paymentStatus, then description or name through late binding,
            ' and a missing key throws into the Catch.
            Dim dict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(result)
            ' Property 71088 above -5 selects the description text and -5 or lower selects the
            ' name. ImportOrder2 applies the same rule, so both paths fill paymentstatus from the
            ' same field.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) > -5 Then
                payment_status = dict("data")("paymentStatus")("description").ToString()
            Else
                payment_status = dict("data")("paymentStatus")("name").ToString()
            End If

            ' Single quotes are doubled so that the status can sit inside the SQL string literal:
            ' "it's" becomes "it''s". The WHERE clause matches the shop OrderID together with the
            ' Mandant.
            strSql = "UPDATE jaldetoWebshopbelege SET paymentstatus= '" & Replace(payment_status, "'", "''") & "'" &
               " WHERE OrderID = " & CStr(orderID) & " AND Mandant=" &
          CStr(_mandant.Id) & ""


            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Stages one order. With bService False, problems are shown in message boxes, otherwise they
    ''' are logged. It returns True only when the header and all positions were written; on failure
    ''' after the header insert, the staged rows for that order number are deleted.
    ''' </summary>
    Function ImportOrder2(Optional ByVal bService As Boolean = False, Optional ByVal xml As XmlDocument = Nothing) As Boolean

        Dim genericConnection = _mandant.MainDevice.GenericConnection
        Dim GenericLookup = New GenericDataLookup(genericConnection)

        ' Without a passed document the order is read from Order.xml in the directory given by
        ' property 71067. A load failure there happens before any Try and propagates to the
        ' caller.
        Dim sFile As String = Convert.ToString(_mandant.PropertyManager.GetValue(71067)) & "Order.xml"


        If xml Is Nothing Then
            xml = New System.Xml.XmlDocument
            xml.Load(sFile)
        End If

        'Definition verschiedener Recordsets und eines GenericDevices
        Dim strSql As String
        Dim strSql2 As String
        ' The conditions 1=2 and 2=1 are never true, so these recordsets open empty and serve only
        ' as insert targets for AddNew and Update.
        strSql = "SELECT * FROM jaldetoWebshopBelege WHERE 1=2"
        strSql2 = "SELECT * FROM jaldetoWebshopBelegePositionen WHERE 1=2"

        Dim rs1 As IGenericRecordset
        rs1 = New GenericRecordset(_mandant.MainDevice)
        rs1.Open(strSql, False)

        Dim rs2 As IGenericRecordset
        rs2 = New GenericRecordset(_mandant.MainDevice)
        rs2.Open(strSql2, False)

        Dim xml_node As XmlNode
        Dim xml_note As XmlNode
        Dim xml_listNode As XmlNodeList
        Dim iListNumber As Integer

        Try
            ' The order object must sit under RootNode/data. If it is missing, xml_node is
            ' Nothing, the next call throws, and the outer Catch reports a general error without a
            ' rollback, because nothing was written yet.
            xml_node = _
                xml.SelectSingleNode("RootNode")("data")


            iListNumber = xml_node.SelectNodes("details").Count
            ' Errors from here on reach the inner Catch, which also deletes already staged rows by
            ' order number.
            Try
                rs1.AddNew()
                rs1("Mandant") = _mandant.Id
                ' OrderID holds the shop's internal id and ID holds the order number. ID is the
                ' key that links the positions and is used by the rollback, while OrderID is used
                ' for the mode 8 status refresh.
                rs1("OrderID") = ConversionHelper.ToInt32(xml_node("id").InnerText)
                rs1("ID") = ConversionHelper.ToInt32(xml_node("number").InnerText)
                rs1("Ordertime") = xml_node("orderTime").InnerText
                rs1("Waehrung") = ConversionHelper.ToString(xml_node("currency").InnerText)
                rs1("Firma") = xml_node("billing")("company").InnerText
                ' Shop salutation codes "mr" and "ms" become Herr and Frau, and any other value is
                ' stored unchanged. The shipping address uses the same mapping.
                If xml_node("billing")("salutation").InnerText = "mr" Then
                    rs1("Anrede") = "Herr"
                ElseIf xml_node("billing")("salutation").InnerText = "ms" Then
                    rs1("Anrede") = "Frau"
                Else
                    rs1("Anrede") = xml_node("billing")("salutation").InnerText
                End If

                rs1("Nachname") = xml_node("billing")("lastName").InnerText
                rs1("Vorname") = xml_node("billing")("firstName").InnerText
                ' Street rules by property 71088: at -3, street only. Above -4 but not -3 (for
                ' example -1), street and streetNumber joined by a space, so "Hauptstr" and "5"
                ' give "Hauptstr 5". At -4 or below, street only.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) = -3 Then
                    rs1("Straße") = xml_node("billing")("street").InnerText
                Else
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) > -4 Then
                        rs1("Straße") = xml_node("billing")("street").InnerText & " " & xml_node("billing")("streetNumber").InnerText
                    Else
                        rs1("Straße") = xml_node("billing")("street").InnerText
                    End If
                End If

                rs1("Land") = xml_node("billing")("country")("name").InnerText
                ' GetNKS4PLZ restores a leading zero that German four-digit postcodes may have
                ' lost. The country name is passed along because padding happens only for
                ' Deutschland.
                rs1("PLZ") = GetNKS4PLZ(xml_node("billing")("zipCode").InnerText, xml_node("billing")("country")("name").InnerText)
                rs1("Ort") = xml_node("billing")("city").InnerText

                ' The additional address lines are read only when property 71088 is -3 or lower.
                ' For higher values these XML elements are never read.
                If Not (ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) > -3) Then
                    rs1("AdressZusatz1") = xml_node("billing")("additionalAddressLine1").InnerText
                    rs1("AdressZusatz2") = xml_node("billing")("additionalAddressLine2").InnerText
                End If

                rs1("lFirma") = xml_node("shipping")("company").InnerText
                If xml_node("shipping")("salutation").InnerText = "mr" Then
                    rs1("lAnrede") = "Herr"
                ElseIf xml_node("shipping")("salutation").InnerText = "ms" Then
                    rs1("lAnrede") = "Frau"
                Else
                    rs1("lAnrede") = xml_node("shipping")("salutation").InnerText
                End If

                rs1("lNachname") = xml_node("shipping")("lastName").InnerText
                rs1("lVorname") = xml_node("shipping")("firstName").InnerText
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) = -3 Then
                    rs1("lStraße") = xml_node("shipping")("street").InnerText
                Else
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) > -4 Then
                        rs1("lStraße") = xml_node("shipping")("street").InnerText & " " & xml_node("shipping")("streetNumber").InnerText
                    Else
                        rs1("lStraße") = xml_node("shipping")("street").InnerText
                    End If
                End If

                rs1("lLand") = xml_node("shipping")("country")("name").InnerText
                rs1("lPLZ") = GetNKS4PLZ(xml_node("shipping")("zipCode").InnerText, xml_node("shipping")("country")("name").InnerText)
                rs1("lOrt") = xml_node("shipping")("city").InnerText

                If Not (ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) > -3) Then
                    rs1("lAdressZusatz1") = xml_node("shipping")("additionalAddressLine1").InnerText
                    rs1("lAdressZusatz2") = xml_node("shipping")("additionalAddressLine2").InnerText
                End If


                rs1("ustid") = xml_node("billing")("vatId").InnerText
                rs1("Tel") = xml_node("billing")("phone").InnerText
                ' Fax is read only when property 71088 is above -4. The birthday further down is
                ' read only at -4 or below, so no value of the property reads both.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) > -4 Then
                    rs1("Fax") = xml_node("billing")("fax").InnerText
                End If

                rs1("Betrag") = ConversionHelper.ToDouble(xml_node("invoiceAmount").InnerText, True)
                rs1("customerid") = ConversionHelper.ToInt32(xml_node("customerId").InnerText)
                rs1("paymentid") = ConversionHelper.ToInt32(xml_node("paymentId").InnerText)
                rs1("transactionid") = ConversionHelper.ToString(xml_node("transactionId").InnerText)
                rs1("Invoice_Shipping") = ConversionHelper.ToDouble(xml_node("invoiceShipping").InnerText, True)
                rs1("TrackingCode") = ConversionHelper.ToString(xml_node("trackingCode").InnerText, True)
                rs1("Email") = xml_node("customer")("email").InnerText
                rs1("customercomment") = xml_node("customerComment").InnerText
                rs1("payment_description") = xml_node("payment")("description").InnerText
                ' The locale id of languageSubShop is kept in iLanguageID. The position loop uses
                ' it to find the WebshopID in jaldetoWebshop, which selects the article mapping.
                rs1("ShopID") = ConversionHelper.ToInt32(xml_node("languageSubShop")("locale")("id").InnerText)
                Dim iLanguageID As Integer = ConversionHelper.ToInt32(xml_node("languageSubShop")("locale")("id").InnerText)

                rs1("Shopname") = xml_node("shop")("name").InnerText

                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) > -5 Then
                    rs1("paymentstatus") = xml_node("paymentStatus")("description").InnerText
                Else
                    rs1("paymentstatus") = xml_node("paymentStatus")("name").InnerText
                End If

                ' Bank details are read only when property 71088 is below -1, and only for the
                ' payment descriptions SEPA and Lastschrift. Each element is tested for presence,
                ' but a missing paymentInstances element throws and rolls the order back.
                If _mandant.PropertyManager.GetValue(71088) < -1 Then
                    If xml_node("payment")("description").InnerText = "SEPA" Then
                        If Not IsNothing(xml_node("paymentInstances")("iban")) Then

                            rs1("IBAN") = xml_node("paymentInstances")("iban").InnerText
                        End If
                        If Not IsNothing(xml_node("paymentInstances")("bic")) Then

                            rs1("BIC") = xml_node("paymentInstances")("bic").InnerText
                        End If
                        If Not IsNothing(xml_node("paymentInstances")("bankName")) Then

                            rs1("bankname") = xml_node("paymentInstances")("bankName").InnerText
                        End If
                    ElseIf xml_node("payment")("description").InnerText = "Lastschrift" Then
                        ' For Lastschrift, the account number is stored in the IBAN column and the
                        ' bank code in the BIC column. Both payment types therefore fill the same
                        ' three columns.
                        If Not IsNothing(xml_node("paymentInstances")("accountNumber")) Then

                            rs1("IBAN") = xml_node("paymentInstances")("accountNumber").InnerText
                        End If
                        If Not IsNothing(xml_node("paymentInstances")("bankCode")) Then

                            rs1("BIC") = xml_node("paymentInstances")("bankCode").InnerText
                        End If
                        If Not IsNothing(xml_node("paymentInstances")("bankName")) Then

                            rs1("bankname") = xml_node("paymentInstances")("bankName").InnerText
                        End If
                    End If
                End If


                rs1("groupKey") = ConversionHelper.ToString(xml_node("customer")("groupKey").InnerText)

                rs1("Attr1") = ConversionHelper.ToString(xml_node("attribute")("attribute1").InnerText)
                rs1("Attr2") = ConversionHelper.ToString(xml_node("attribute")("attribute2").InnerText)

                If _mandant.PropertyManager.GetValue(71088) <= -4 Then

                    rs1("birthday") = ConversionHelper.ToDateTime(xml_node("customer")("birthday").InnerText)
                End If


                ' A new row starts with erzeugt 0. That is the flag IUpdateOpenOrdersPaymentStatus
                ' selects on, so the order takes part in status refreshes.
                rs1("erzeugt") = 0

                ' A missing dispatch element makes the expression throw, and the Catch then stores
                ' an empty Versandtext instead of aborting the order.
                Try
                    If Not IsNothing(xml_node("dispatch")("name").InnerText) Then
                        rs1("Versandtext") = ConversionHelper.ToString(xml_node("dispatch")("name").InnerText)
                    Else
                        rs1("Versandtext") = ""
                    End If
                Catch ex As Exception
                    rs1("Versandtext") = ""
                End Try

                ' With property 71121 = -1 the customer is assigned to an ERP account by name
                ' prefix. Firma is used, or Nachname when Firma is empty. The first row of
                ' jaldetoWebshopDummykunden whose Zeichen starts that name wins.
                If ConversionHelper.ToInt16(_mandant.PropertyManager.GetValue(71121)) = -1 Then
                    Dim sFirma1 As String = ""
                    Dim strFinalKto As String = ""
                    ' Property 71122 provides the fallback account, used only when no Dummykunden
                    ' prefix matched.
                    Dim strDefaultKto As Object = _mandant.PropertyManager.GetValue(71122)


                    Dim rsList1 As IGenericRecordset

                    Dim sqlStr100 As String = "SELECT * FROM jaldetoWebshopDummykunden WHERE Mandant =" & CStr(_mandant.Id)
                    If rs1("Firma") = "" Then
                        sFirma1 = CStr(rs1("Nachname"))
                    Else
                        sFirma1 = CStr(rs1("Firma"))
                    End If

                    rsList1 = New GenericRecordset(_mandant.MainDevice)
                    rsList1.Open(sqlStr100, False)

                    Do Until rsList1.EOF
                        If sFirma1.StartsWith(ConversionHelper.ToString(rsList1("Zeichen"))) Then
                            strFinalKto = ConversionHelper.ToString(rsList1("Kto"))
                            Exit Do
                        End If
                        rsList1.MoveNext()
                    Loop
                    If strFinalKto = "" Then
                        strFinalKto = CStr(strDefaultKto)
                    End If
                    rsList1.Close()
                    ' The customer assignment is passed through ShopwareFunctions with the chosen
                    ' account, the shop customerid and the paymentid already set on the header
                    ' row.
                    If strFinalKto <> "" Then
                        Dim xJaldeto As New ShopwareFunctions
                        xJaldeto.InitMandantNET(_mandant)
                        xJaldeto.SetKundenzuordnung(strFinalKto, CInt(rs1("customerid")), CInt(rs1("paymentid")))
                    End If

                End If

                ' State and country ids are optional: any failure in this block is swallowed,
                ' which leaves the affected fields unset while the import continues.
                Try
                    rs1("stateId") = ConversionHelper.ToInt32(xml_node("billing")("stateId").InnerText)
                    rs1("countryId") = ConversionHelper.ToInt32(xml_node("billing")("countryId").InnerText)

                    rs1("lstateId") = ConversionHelper.ToInt32(xml_node("shipping")("stateId").InnerText)
                    rs1("lcountryId") = ConversionHelper.ToInt32(xml_node("shipping")("countryId").InnerText)


                    ' State names are looked up only when property 71147 is neither empty nor "0",
                    ' and only for a positive stateId. Each lookup is a separate mode 20 web
                    ' request through GetBundesland.
                    If (ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71147)) <> "" And ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71147)) <> "0") Then

                        If ConversionHelper.ToInt32(rs1("stateId")) > 0 Then
                            rs1("Bundesland") = GetBundesland(ConversionHelper.ToInt32(rs1("countryId")), ConversionHelper.ToInt32(rs1("stateId")))
                        End If

                        If ConversionHelper.ToInt32(rs1("lstateId")) > 0 Then
                            rs1("lBundesland") = GetBundesland(ConversionHelper.ToInt32(rs1("lcountryId")), ConversionHelper.ToInt32(rs1("lstateId")))
                        End If
                    End If

                Catch ex As Exception

                End Try

                ' The length checks run before rs1.Update, so an order that fails one of them
                ' writes no header, no positions and no PayPal Plus row. Only the first field that
                ' is too long is reported.
                Dim sField As String = ""
                Dim iZeichen As Integer = 0

                If Len(ConversionHelper.ToString(rs1("Firma"))) > 50 Then
                    sField = "Firma"
                    iZeichen = 50
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    ' The jump skips the inner Catch, so no rollback runs; it only closes both
                    ' recordsets and returns False.
                    GoTo ErrorHandling
                End If

                If Len(ConversionHelper.ToString(rs1("Vorname"))) > 50 Then
                    sField = "Vorname"
                    iZeichen = 50
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                If Len(ConversionHelper.ToString(rs1("Nachname"))) > 50 Then
                    sField = "Nachname"
                    iZeichen = 50
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                ' The 64-character limit applies to the stored value, so in modes that append
                ' streetNumber the house number counts toward it.
                If Len(ConversionHelper.ToString(rs1("Straße"))) > 64 Then
                    sField = "Straße"
                    iZeichen = 64
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                If Len(ConversionHelper.ToString(rs1("Ort"))) > 50 Then
                    sField = "Ort"
                    iZeichen = 50
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                If Len(ConversionHelper.ToString(rs1("lFirma"))) > 50 Then
                    sField = "Firma der Lieferadresse"
                    iZeichen = 50
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                If Len(ConversionHelper.ToString(rs1("lVorname"))) > 50 Then
                    sField = "Vorname der Lieferadresse"
                    iZeichen = 50
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                If Len(ConversionHelper.ToString(rs1("lNachname"))) > 50 Then
                    sField = "Nachname der Lieferadresse"
                    iZeichen = 50
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                If Len(ConversionHelper.ToString(rs1("lStraße"))) > 64 Then
                    sField = "Straße der Lieferadresse"
                    iZeichen = 64
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                If Len(ConversionHelper.ToString(rs1("lOrt"))) > 50 Then
                    sField = "Ort der Lieferadresse"
                    iZeichen = 50
                    If bService = False Then
                        MsgBox("Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnte nicht importiert werden!" & vbNewLine & vbNewLine &
                           "Das Feld " & sField & " ist größer als " & iZeichen & " Zeichen.", MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                    Else
                        InsertServiceLog(ConversionHelper.ToInt32(rs1("ID")), sField, iZeichen)
                    End If

                    GoTo ErrorHandling
                End If

                ' With property 72200 at -1, PayPal Plus payment instructions are stored in
                ' jaldetoWebshopPayPalPlus, keyed by Mandant and the shop order number.
                If _mandant.PropertyManager.GetValue(72200) = -1 Then
                    Try

                        ' When the JSON value is the boolean false, the converted element's text
                        ' is "false", so orders without instructions are skipped here.
                        If ConversionHelper.ToString(xml_node("paypalPlusPaymentInstruction").InnerText) <> "false" Then

                            Dim sReference_number As String = ConversionHelper.ToString(xml_node("paypalPlusPaymentInstruction")("reference_number").InnerText)
                            Dim sInstruction_type As String = ConversionHelper.ToString(xml_node("paypalPlusPaymentInstruction")("instruction_type").InnerText)
                            Dim sBank_name As String = ConversionHelper.ToString(xml_node("paypalPlusPaymentInstruction")("bank_name").InnerText)
                            Dim sAccount_holder_name As String = ConversionHelper.ToString(xml_node("paypalPlusPaymentInstruction")("account_holder_name").InnerText)
                            Dim sInternational_bank_account_number As String = ConversionHelper.ToString(xml_node("paypalPlusPaymentInstruction")("international_bank_account_number").InnerText)
                            Dim sBank_identifier_code As String = ConversionHelper.ToString(xml_node("paypalPlusPaymentInstruction")("bank_identifier_code").InnerText)
                            Dim sAmount_value As Decimal = ConversionHelper.ToDouble(xml_node("paypalPlusPaymentInstruction")("amount_value").InnerText, True)
                            Dim sAmount_currency As String = ConversionHelper.ToString(xml_node("paypalPlusPaymentInstruction")("amount_currency").InnerText)
                            Dim sPayment_due_date As Date = ConversionHelper.ToDateTime(xml_node("paypalPlusPaymentInstruction")("payment_due_date").InnerText)


                            Dim strSql3 As String
                            Dim rs3 As GenericRecordset
                            strSql3 = "SELECT * FROM jaldetoWebshopPayPalPlus WHERE 2=1"
                            rs3 = New GenericRecordset(_mandant.MainDevice)
                            rs3.Open(strSql3, False)

                            rs3.AddNew()
                            rs3("Mandant") = _mandant.Id
                            rs3("Ordernumber") = ConversionHelper.ToInt32(rs1("ID"))
                            rs3("reference_number") = sReference_number
                            rs3("instruction_type") = sInstruction_type
                            rs3("bank_name") = sBank_name
                            rs3("account_holder_name") = sAccount_holder_name
                            rs3("international_bank_account_number") = sInternational_bank_account_number
                            rs3("bank_identifier_code") = sBank_identifier_code
                            rs3("amount_value") = sAmount_value
                            rs3("amount_currency") = sAmount_currency
                            rs3("payment_due_date") = sPayment_due_date
                            rs3.Update()

                            rs3.Close()
                            rs3 = Nothing

                        End If

                    Catch ex As Exception
                        ' A failure in this block is only reported or logged, and the order import
                        ' continues to the header update.
                        If bService = False Then
                            MsgBox("Die PayPal Plus Zahlungsinformationen der Bestellung " & ConversionHelper.ToInt32(rs1("ID")) & " konnten nicht importiert werden!" & vbNewLine & vbNewLine &
                           ex.Message, MsgBoxStyle.Information, "Import Bestellung " & ConversionHelper.ToInt32(rs1("ID")))
                        Else
                            InsertServiceLogPayPalPlus(ConversionHelper.ToInt32(rs1("ID")), ex)
                        End If
                    End Try
                End If

                ' The header is written before the positions. A later failure in the loop
                ' therefore needs the DELETE rollback in the inner Catch to remove it.
                rs1.Update()

                xml_listNode = _
           xml_node.SelectNodes("details")
                ' Positions are numbered from 1 in the order of the details elements.
                Dim iICount As Integer = 1
                Dim sBestnum As String = ""

                For Each xml_note In xml_listNode

                    rs2.AddNew()
                    rs2("Mandant") = _mandant.Id
                    ' Each position takes the order number from its own detail element. That
                    ' number matches the header ID and is the key the rollback deletes by.
                    rs2("ID") = xml_note("number").InnerText

                    rs2("mode") = xml_note("mode").InnerText
                    rs2("Bezeichnung") = xml_note("articleName").InnerText
                    rs2("DetailID") = ConversionHelper.ToInt32(xml_note("id").InnerText)
                    rs2("Position") = iICount

                    Dim JaldeToStr As String
                    Dim position As Integer
                    Dim overallposition As Integer
                    Dim iWebshopid As Integer

                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                        ' With property 71125 = -1 the shop article number is read as
                        ' number_Auspraegung_Gruppierung. For "ABC_12_7": overallposition = 4,
                        ' JaldeToStr = "ABC", position = 7, Auspraegung = Mid(5, 2) = "12",
                        ' Gruppierung = Mid(8, 1) = "7".
                        overallposition = InStr(1, xml_note("articleNumber").InnerText, "_", vbTextCompare)
                        If overallposition <> 0 Then
                            JaldeToStr = Mid(xml_note("articleNumber").InnerText, 1, overallposition - 1)
                            ' The WebshopID for the order's locale selects which rows of
                            ' jaldetoWebshopArtikel apply to the mapping lookup.
                            iWebshopid = ConversionHelper.ToInt32(GenericLookup.GetInt32("WebshopID", "jaldetoWebshop", "Mandant=" & CStr(_mandant.Id) & " AND ShopID=" & CStr(iLanguageID) & ""))

                            ' If the shop number is mapped in jaldetoWebshopArtikel, Ordernumber keeps
                            ' the shop number and JaldeToStr becomes the ERP Artikelnummer. Otherwise
                            ' the shop number is used unchanged as Bestellnummer.
                            If ConversionHelper.ToString(GenericLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & CStr(_mandant.Id) & " AND WebshopID=" & iWebshopid & " AND Ordernumber='" & Replace(JaldeToStr, "'", "''") & "'")) <> "" Then
                                rs2("Ordernumber") = JaldeToStr
                                JaldeToStr = ConversionHelper.ToString(GenericLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & CStr(_mandant.Id) & " AND WebshopID=" & iWebshopid & " AND Ordernumber='" & Replace(JaldeToStr, "'", "''") & "'"))
                            End If

                            rs2("Bestellnummer") = JaldeToStr
                            position = InStr(overallposition + 1, xml_note("articleNumber").InnerText, "_", vbTextCompare)


                            ' With a second underscore, both AuspraegungID and GruppierungID come
                            ' from the article number. With only one, for example "ABC_12", only
                            ' AuspraegungID is set to the converted "12".
                            If position <> 0 Then
                                Dim Auspraegung As String = CStr(ConversionHelper.ToInt32(Mid(xml_note("articleNumber").InnerText, overallposition + 1, position - overallposition - 1)))
                                Dim Gruppierung As String = CStr(ConversionHelper.ToInt32(Mid(xml_note("articleNumber").InnerText, position + 1, Len(xml_note("articleNumber").InnerText) - position)))
                                rs2("AuspraegungID") = Auspraegung
                                rs2("GruppierungID") = Gruppierung
                            Else
                                Dim AuspraegungSwl As String = CStr(ConversionHelper.ToInt32(Mid(xml_note("articleNumber").InnerText, overallposition + 1)))
                                rs2("AuspraegungID") = AuspraegungSwl
                            End If
                        Else
                            ' Without an underscore, up to 50 characters of the shop number are
                            ' mapped as a whole, and both variant IDs are 0.
                            JaldeToStr = Mid(xml_note("articleNumber").InnerText, 1, 50)
                            iWebshopid = ConversionHelper.ToInt32(GenericLookup.GetInt32("WebshopID", "jaldetoWebshop", "Mandant=" & CStr(_mandant.Id) & " AND ShopID=" & CStr(iLanguageID) & ""))

                            If ConversionHelper.ToString(GenericLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & CStr(_mandant.Id) & " AND WebshopID=" & iWebshopid & " AND Ordernumber='" & Replace(JaldeToStr, "'", "''") & "'")) <> "" Then
                                rs2("Ordernumber") = JaldeToStr
                                JaldeToStr = ConversionHelper.ToString(GenericLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & CStr(_mandant.Id) & " AND WebshopID=" & iWebshopid & " AND Ordernumber='" & Replace(JaldeToStr, "'", "''") & "'"))
                            End If
                            rs2("Bestellnummer") = JaldeToStr
                            rs2("AuspraegungID") = 0
                            rs2("GruppierungID") = 0
                        End If
                    Else
                        ' Outside mode 71125 the whole shop number, up to 50 characters, is mapped
                        ' first and split afterwards. The mapping key therefore includes any
                        ' suffix, unlike the mode above, which maps only the part before the first
                        ' underscore.
                        JaldeToStr = Mid(xml_note("articleNumber").InnerText, 1, 50)
                        iWebshopid = ConversionHelper.ToInt32(GenericLookup.GetInt32("WebshopID", "jaldetoWebshop", "Mandant=" & CStr(_mandant.Id) & " AND ShopID=" & CStr(iLanguageID) & ""))

                        If ConversionHelper.ToString(GenericLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & CStr(_mandant.Id) & " AND WebshopID=" & iWebshopid & " AND Ordernumber='" & Replace(JaldeToStr, "'", "''") & "'")) <> "" Then
                            rs2("Ordernumber") = JaldeToStr
                            JaldeToStr = ConversionHelper.ToString(GenericLookup.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & CStr(_mandant.Id) & " AND WebshopID=" & iWebshopid & " AND Ordernumber='" & Replace(JaldeToStr, "'", "''") & "'"))
                        End If


                        overallposition = InStr(1, JaldeToStr, "_", vbTextCompare)
                        If overallposition <> 0 Then

                            ' overallposition is searched in JaldeToStr, which may already hold the
                            ' ERP Artikelnummer from the lookup above. For an unmapped "ABC_12" this
                            ' gives AuspraegungID "12" and Bestellnummer "ABC".
                            rs2("AuspraegungID") = Mid(JaldeToStr, overallposition + 1, Len(JaldeToStr) - overallposition)
                            JaldeToStr = Mid(JaldeToStr, 1, overallposition - 1)
                        Else
                            rs2("AuspraegungID") = 0
                        End If
                        rs2("Bestellnummer") = JaldeToStr
                        rs2("GruppierungID") = 0
                    End If

                    ' The position name is Bezeichnung1 of the ERP article whose Artikelnummer
                    ' equals the final Bestellnummer. After mapping, that is the ERP number, not
                    ' the shop number.
                    rs2("name") = GenericLookup.GetString("Bezeichnung1", "KHKArtikel", "Mandant =" & CStr(_mandant.Id) & " AND Artikelnummer ='" & Replace(ConversionHelper.ToString(rs2("Bestellnummer")), "'", "''") & "'")


                    rs2("Preis") = ConversionHelper.ToDouble(xml_note("price").InnerText, True)
                    rs2("Menge") = ConversionHelper.ToDouble(xml_note("quantity").InnerText, True)

                    rs2("Attribute1") = ConversionHelper.ToString(xml_note("attribute")("attribute1").InnerText, True)
                    rs2("Attribute2") = ConversionHelper.ToString(xml_note("attribute")("attribute2").InnerText, True)
                    rs2("Attribute3") = ConversionHelper.ToString(xml_note("attribute")("attribute3").InnerText, True)

                    rs2("Bestellnummer") = JaldeToStr & sBestnum
                    rs2.Update()

                    iICount = iICount + 1
                Next

                ' In service mode a successful order is written to the detail log, either as a row
                ' in jaldetoWebshopServiceLogDetail or as a line in the detail log file.
                If bService = True Then
                    If bSQLLog = True Then
                        strSql = "INSERT INTO jaldetoWebshopServiceLogDetail(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now() & "','Bestellung " & rs1("Id") & "')"

                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
                    Else
                        Tools.WriteServiceLog(sPathServiceLogDetail, "Bestellungen", "Bestellung " & rs1("Id") & "")
                    End If
                End If

            Catch ex As Exception
                ' Any error after the header values started being set ends here. The error is
                ' reported, then all staged rows with this order number and Mandant are deleted
                ' before False is returned.
                If bService = False Then
                    MsgBox("Fehler beim Verarbeiten der Bestellung " & rs1("Id") & "" & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Fehler")
                Else
                    If bSQLLog = True Then
                        strSql = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now() & "','Bestellung " & rs1("Id") & ": " & Replace(ex.Message, "'", "''") & "')"
                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
                    Else
                        Tools.WriteServiceLog(sPathServiceLog, "Bestellungen", "Bestellung " & rs1("Id") & ": " & ex.Message & "")
                    End If
                End If


                ' Rollback deletes by order number and Mandant, so every staged header and
                ' position row with this ID is removed, not only the rows written in this run. The
                ' jaldetoWebshopPayPalPlus row written earlier is not deleted here.
                strSql = "DELETE FROM jaldetoWebshopBelege WHERE ID=" & rs1("ID") & " AND Mandant=" &
              _mandant.Id & ""
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)

                strSql = "DELETE FROM jaldetoWebshopBelegePositionen WHERE ID=" & rs1("ID") & " AND Mandant=" &
             _mandant.Id & ""
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)

                ' The recordsets are closed on each exit path (this Catch, the outer Catch,
                ' success and ErrorHandling), because the function returns from each one
                ' separately.
                rs1.Close()
                rs2.Close()

                Return False
            End Try

        Catch ex As Exception
            ' Reached when the XML shape fails before the header is filled, for example when
            ' RootNode or data is missing. Nothing has been staged at that point, so no delete is
            ' needed.
            If bService = False Then
                MsgBox("Fehler" & vbNewLine & ex.Message)
            Else
                If bSQLLog = True Then
                    strSql = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now() & "','" & Replace(ex.Message, "'", "''") & "')"

                    _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
                Else
                    Tools.WriteServiceLog(sPathServiceLog, "Bestellungen", ex.Message)
                End If
            End If

            rs1.Close()
            rs2.Close()
            Return False
        End Try

        rs1.Close()
        rs2.Close()
        Return True

' Target of the length checks. It releases the recordsets without an Update, so the unsaved AddNew
' row is dropped.
ErrorHandling:
        rs1.Close()
        rs2.Close()
        Return False
    End Function

    'Funktion zum Einfügen des Logs
    Private Sub InsertServiceLog(ByVal iBestellID As Integer, sFeld As String, iZeichen As Integer)
        Dim strSql As String

        ' The message names the order number, the field and its character limit, in the same
        ' wording as the interactive message box.
        Dim sText As String = "Bestellung " & CStr(iBestellID) & ": Das Feld " & sFeld & " ist größer als " & CStr(iZeichen) & " Zeichen."""

        ' The log goes to the jaldetoWebshopServiceLog table when bSQLLog is True, otherwise to
        ' the service log file.
        If bSQLLog = True Then
            strSql = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now() & "','" & sText & "')"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
        Else
            Tools.WriteServiceLog(sPathServiceLog, "Bestellungen", sText)
        End If
    End Sub

    ''' <summary>
    ''' Logs a failed PayPal Plus import in service mode with the order number and the exception
    ''' text.
    ''' </summary>
    Private Sub InsertServiceLogPayPalPlus(ByVal iBestellID As Integer, ByVal ex As Exception)
        Dim strSql As String

        Dim sText As String = "Die PayPal Plus Zahlungsinformationen der Bestellung " & CStr(iBestellID) & " konnten nicht importiert werden!" & vbNewLine & vbNewLine &
                           ex.Message

        If bSQLLog = True Then
            ' Quotes in the exception text are doubled so that the message can sit inside the SQL
            ' literal.
            strSql = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now() & "','" & Replace(sText, "'", "''") & "')"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
        Else
            Tools.WriteServiceLog(sPathServiceLog, "Bestellungen", sText)
        End If
    End Sub


    ''' <summary>
    ''' Prefixes "0" to a four-digit postcode when the country name is exactly Deutschland: "1067"
    ''' becomes "01067". Other lengths and countries are returned unchanged.
    ''' </summary>
    Function GetNKS4PLZ(ByVal PLZ As String, ByVal Land As String) As String
        If Land = "Deutschland" Then
            If Len(PLZ) = 4 Then
                PLZ = "0" & PLZ
            End If
        End If

        GetNKS4PLZ = PLZ

    End Function

    'Prozedur ReadOpenOrders: Auslesen aller offenen Bestellungen aus dem Shopware-System
    Sub ReadOpenOrders(ByVal mycredentials As String, ByRef OrderIDs As String(), Optional ByVal bService As Boolean = False)

        Dim webClient As New System.Net.WebClient
        Dim result As String

        Dim strUrl As String

        'Auslesen aller aktuellen Daten (Mode=7) unter Angabe der Authentifizierungsdaten; es erfolgt eine Zwischensicherung der Daten in der Datei "Orders.xml"
        strUrl = mycredentials & "&mode=7"
        ' The download happens before the Try, so a network failure propagates to the caller and
        ' OrderIDs is left untouched.
        result = webClient.DownloadString(strUrl)

        Dim strOrderSql As String
        ' In service mode the raw mode 7 response is logged to the detail log, with quotes
        ' replaced by Tools.ReplaceHochkomma.
        If bService = True Then
            If bSQLLog = True Then
                strOrderSql = "INSERT INTO jaldetoWebshopServiceLogDetail(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now() & "','" & Tools.ReplaceHochkomma("mode=7" & vbNewLine & result) & "')"
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strOrderSql)
            Else
                Tools.WriteServiceLog(sPathServiceLogDetail, "Bestellungen", CStr(Tools.ReplaceHochkomma("mode=7" & vbNewLine & result)))
            End If
        End If


        Dim xmlDoc As New XmlDocument
        Dim xmlRoot As XmlElement = xmlDoc.CreateElement("RootNode")

        Try

            ' DeserializeXmlNode places the top-level JSON properties under RootNode. An array
            ' becomes repeated elements of the same name, so each order object becomes its own
            ' child of RootNode.
            xmlDoc = JsonConvert.DeserializeXmlNode(result, "RootNode")
            xmlDoc.Save(Convert.ToString(_mandant.PropertyManager.GetValue(71067)) & "Orders.xml")
            ' The IDs are read back from the saved Orders.xml file rather than from xmlDoc. The
            ' file must therefore be saved first, and the same 71067 path must be used in both
            ' places.
            GetIDsOpenOrders(OrderIDs, bService)
        Catch ex As Exception
            If bService = False Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Fehler")
            Else
                If bSQLLog = True Then
                    ' The log insert passes the time and the exception text as parameters @p0 and
                    ' @p1 through ExecuteSQL.
                    ExecuteSQL("INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen',@p0,@p1)", Now(), ex.Message)
                Else
                    Tools.WriteServiceLog(sPathServiceLog, "Bestellungen", ex.Message)
                End If
            End If

        End Try



    End Sub

    ' Prozedur GetIDsOpenOrders: Einlesen der IDs aller Bestellungen aus der Datei "Orders.xml"
    Sub GetIDsOpenOrders(ByRef OrderIDs As String(), Optional ByVal bService As Boolean = False)
        Dim sFile As String
        Dim xml As XmlDocument
        Dim xml_node As XmlNode
        Dim xml_listNode As XmlNodeList
        Dim iCount As Integer = 0

        ' This path must match the one ReadOpenOrders saves to, since both build it from property
        ' 71067 and "Orders.xml".
        sFile = Convert.ToString(_mandant.PropertyManager.GetValue(71067)) & "Orders.xml"

        xml = New XmlDocument
        ' The load sits outside the Try, so a missing or malformed Orders.xml propagates to the
        ' caller.
        xml.Load(sFile)

        Try
            xml_node = xml.SelectSingleNode("RootNode")

            xml_listNode = xml_node.ChildNodes

            For Each xml_node In xml_listNode
                ' Only children whose first child element is named id count as orders. Children
                ' holding plain values have a text node first, so they are skipped.
                If xml_node.FirstChild.Name = "id" Then
                    ' The array grows by one element per order: three orders fill indices 0 to 2,
                    ' each holding the id text.
                    ReDim Preserve OrderIDs(iCount)
                    OrderIDs(iCount) = xml_node.FirstChild.InnerText
                    iCount += 1
                End If

            Next


            ' With no orders the array is resized to one element. If it was Nothing, that element
            ' is Nothing, which is the sentinel IReadOrders tests for.
            If iCount = 0 Then
                ReDim Preserve OrderIDs(iCount)
            End If
        Catch ex As Exception
            If bService = False Then
                MsgBox("Knoten in der XML-Datei nicht gefunden", MsgBoxStyle.Critical, "Orders.xml")
            Else
                Dim strSql As String
                If bSQLLog = True Then
                    strSql = "INSERT INTO jaldetoWebshopServiceLogDetail(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now() & "','Knoten in der XML-Datei nicht gefunden')"

                    _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
                Else
                    Tools.WriteServiceLog(sPathServiceLogDetail, "Bestellungen", "Knoten in der XML-Datei nicht gefunden")
                End If
            End If

        End Try

    End Sub

	''' <summary>
	''' Returns the state name for a country and state id by requesting the country in mode 20 and
	''' searching its states. It returns an empty string when no state matches or parsing fails.
	''' </summary>
	Public Function GetBundesland(ByVal iCountryID As Integer, ByVal iStateID As Integer)

		Dim strBundesland As String = ""

		Dim webClient As New System.Net.WebClient
		Dim result As String
		Dim strUrlGesamt As String
		Dim strAuthentifizierung As String
		strAuthentifizierung = Tools.GetCredentials()

		If strAuthentifizierung = "" Then
			Return False
		End If

		' For country 2 the request ends in "&mode=20&section=countries/2". A download failure is
		' outside the Try and propagates, and ImportOrder2 swallows it in its state block.
		strUrlGesamt = strAuthentifizierung & "&mode=20" & "&section=countries/" & CStr(iCountryID)

		result = webClient.DownloadString(strUrlGesamt)
		Dim xmlDoc As New XmlDocument
		Dim xml_states As XmlNodeList
		Dim xmlRoot As XmlElement = xmlDoc.CreateElement("RootNode")

		Try

			xmlDoc = JsonConvert.DeserializeXmlNode(result, "RootNode")


			Try
				' GetElementsByTagName finds states elements at any depth. Each entry of the JSON
				' states array became one such element.
				xml_states = xmlDoc.GetElementsByTagName("states")

				For x = 0 To xml_states.Count - 1
					' The first states element whose id equals iStateID supplies the name, and the
					' loop stops there.
					If ConversionHelper.ToInt32(xml_states(x)("id").InnerText) = iStateID Then
						strBundesland = ConversionHelper.ToString(xml_states(x)("name").InnerText)
						Exit For
					End If
				Next

			Catch ex As Exception

			End Try

		Catch ex As Exception

		End Try
		xmlDoc = Nothing
		xml_states = Nothing

		' Errors in either Try leave strBundesland as the empty string it started with.
		Return strBundesland

	End Function


End Module
