' Sends order changes to the shop, each as one GET request built from the credentials prefix, a
' mode number, the section orders/{id} and a value. After each request the same check reads
' characters 5 through 14 of the reply for No Success, and any other reply counts as success.
' Methods that take an order number first look up the shop's OrderID in jaldetoWebshopBelege for
' the current Mandant; the others expect that OrderID directly. With bDCM set, messages go to
' TextinTextFile instead of message boxes. ISetPaymentStatus also writes back to
' jaldetoWebshopBelege after a successful reply.
Imports Sagede.OfficeLine.Shared
Imports System.Net
Imports Meltedor.ShopwareConnector.Tools
Imports System.Web.Script.Serialization


Module UpdateOrders
    ''' <summary>
    ''' Opens the order update form without waiting for it and returns at once.
    ''' </summary>
    Public Sub IUpdateOrders()
        Dim frmOrders As New frmUpdateOrders
        frmOrders.Show()
    End Sub

    ''' <summary>
    ''' OrderID must already be the shop's order id. It goes into the section path, and the status
    ''' id goes into the id parameter.
    ''' </summary>
    Public Sub IUpdateOrderByID(ByVal OrderID As Integer, ByVal OrderStatusId As Integer)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String
        Dim bPosted As Boolean

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        Try
            sUrl = cred & "&mode=9&section=orders/" & OrderID & "&id=" & OrderStatusId & ""
            sResult = Client.DownloadString(sUrl)
            ' Only a reply whose characters 5 through 14 read No Success counts as failure. Any
            ' other reply ends the method without a message.
            Select Case Mid(sResult, 5, 10)
                Case "No Success"
                    bPosted = False
                    MsgBox("Die Bestellung wurde nicht aktualisiert!", MsgBoxStyle.Exclamation, "Fehler")
                    Exit Sub
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Fehler")
        End Try
    End Sub

    ''' <summary>
    ''' bDCM chooses the path without a user: the failure text and exception messages are written
    ''' through TextinTextFile, and no message box is opened.
    ''' </summary>
    Public Sub IUpdateOrderByOrderNumber(ByVal OrderNumber As Integer, ByVal OrderStatusId As Integer, Optional ByVal bDCM As Boolean = False)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String
        Dim bPosted As Boolean
        Dim oConnection As Sagede.OfficeLine.Data.IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim GDL As New Sagede.OfficeLine.Data.GenericDataLookup(oConnection)
        Dim iBestellID As Integer

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        Try
            ' Maps the local order number, compared with the ID column as text, to the shop's
            ' OrderID for the current Mandant. That id, not OrderNumber, goes into the URL.
            iBestellID = GDL.GetInt32("OrderID", "jaldetoWebshopBelege", "ID ='" & OrderNumber & "' AND Mandant=" & CInt(ShopwareConnector._mandant.Id) & "")

            sUrl = cred & "&mode=9&section=orders/" & iBestellID & "&id=" & OrderStatusId & ""
            sResult = Client.DownloadString(sUrl)
            Select Case Mid(sResult, 5, 10)
                Case "No Success"
                    bPosted = False
                    If bDCM = True Then
                        TextinTextFile("Die Bestellung wurde nicht aktualisiert!", "")
                    Else
                        MsgBox("Die Bestellung wurde nicht aktualisiert!", MsgBoxStyle.Exclamation, "Fehler")
                    End If
                    Exit Sub
            End Select

        Catch ex As Exception
            If bDCM = True Then
                TextinTextFile(ex.Message, "")
            Else
                MsgBox(ex.Message, vbExclamation, "Fehler")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup and error routing as IUpdateOrderByOrderNumber, but it uses mode 97 and puts the
    ''' tracking code in the id parameter.
    ''' </summary>
    Public Sub IUpdateOrderTrackingCodeByOrderNumber(ByVal OrderNumber As Integer, ByVal TrackingCode As String, Optional ByVal bDCM As Boolean = False)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String
        Dim bPosted As Boolean
        Dim oConnection As Sagede.OfficeLine.Data.IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim GDL As New Sagede.OfficeLine.Data.GenericDataLookup(oConnection)
        Dim iBestellID As Integer

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        Try
            iBestellID = GDL.GetInt32("OrderID", "jaldetoWebshopBelege", "ID ='" & OrderNumber & "' AND Mandant=" & CInt(ShopwareConnector._mandant.Id) & "")

            sUrl = cred & "&mode=97&section=orders/" & iBestellID & "&id=" & TrackingCode & ""
            sResult = Client.DownloadString(sUrl)
            Select Case Mid(sResult, 5, 10)
                Case "No Success"
                    bPosted = False
                    If bDCM = True Then
                        TextinTextFile("Die Bestellung wurde nicht aktualisiert!", "")
                    Else
                        MsgBox("Die Bestellung wurde nicht aktualisiert!", MsgBoxStyle.Exclamation, "Fehler")
                    End If
                    Exit Sub
            End Select

        Catch ex As Exception
            If bDCM = True Then
                TextinTextFile(ex.Message, "")
            Else
                MsgBox(ex.Message, vbExclamation, "Fehler")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' OrderID is the shop order id here and also the OrderID column of jaldetoWebshopBelege. bMsg
    ''' silences only the success message; failures and exceptions always show a box.
    ''' </summary>
    Public Sub ISetPaymentStatus(ByVal PaymentStatusID As Integer, ByVal OrderID As Integer, Optional ByVal bMsg As Boolean = True)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String
        Dim bPosted As Boolean

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        Try
            ' Mode 96 carries the payment status id. The OrderID in the section is the same value
            ' the local WHERE clause below uses.
            sUrl = cred & "&mode=96&section=orders/" & OrderID & "&id=" & PaymentStatusID & ""
            sResult = Client.DownloadString(sUrl)
            Select Case Mid(sResult, 5, 10)
                Case "No Success"
                    bPosted = False
                    MsgBox("Die Bestellung wurde nicht aktualisiert!", MsgBoxStyle.Exclamation, "Fehler | " & OrderID)
                    Exit Sub
                Case Else
                    'wenn Zahlungsstatus = 12 dann auf komplett bezahlt setzen
                    Dim strSQL As String
                    ' Runs only after the shop reply passed the check. Status 12 alone changes the
                    ' local row, and any other status id leaves jaldetoWebshopBelege as it is. If
                    ' this statement fails, the Catch reports it after the shop has already been
                    ' updated.
                    If PaymentStatusID = 12 Then
                        strSQL = "UPDATE jaldetoWebshopBelege SET paymentstatus='" & "Komplett bezahlt" & "' WHERE OrderID=" & OrderID & " AND Mandant=" & CInt(ShopwareConnector._mandant.Id) & ""
                        ShopwareConnector._mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSQL)
                    End If
                    If bMsg = True Then MsgBox("Zahlungsstatus erfolgreich aktualisiert!", MsgBoxStyle.Information, "Zahlungsstatus | " & OrderID)
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Fehler")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike ISetPaymentStatus, the success message always appears, and there is no option to
    ''' silence it.
    ''' </summary>
    Public Sub ISetPaymentClearedDate(ByVal BezahltAm As Date, ByVal OrderID As Integer)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String
        Dim bPosted As Boolean
        Dim sDatum As String

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        Try
            ' Convert.ToString uses the current culture, and Left keeps the first ten characters.
            ' With a day.month.four-digit-year format that is exactly the date part, and the time
            ' is dropped. What the shop receives therefore depends on the machine's date format.
            sDatum = Convert.ToString(BezahltAm)
            sUrl = cred & "&mode=95&section=orders/" & OrderID & "&clearedDate=" & Left(sDatum, 10) & ""
            sResult = Client.DownloadString(sUrl)
            Select Case Mid(sResult, 5, 10)
                Case "No Success"
                    bPosted = False
                    MsgBox("Die Bestellung wurde nicht aktualisiert!", MsgBoxStyle.Exclamation, "Fehler")
                    Exit Sub
                Case Else
                    MsgBox("Zahlungsstatus erfolgreich aktualisiert!", MsgBoxStyle.Information, "Bezahlt Am")
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Fehler")
        End Try
    End Sub

    ''' <summary>
    ''' UpdateString goes into the id parameter exactly as passed, so the caller builds its whole
    ''' content. A No Success reply ends the method without any message in either mode; only
    ''' exceptions are reported.
    ''' </summary>
    Public Sub ISetPosShipped(ByVal UpdateString As String, ByVal OrderID As Integer, Optional ByVal bDCM As Boolean = False)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String
        Dim bPosted As Boolean

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        Try
            sUrl = cred & "&mode=100&section=orders/" & OrderID & "&id=" & UpdateString
            sResult = Client.DownloadString(sUrl)
            Select Case Mid(sResult, 5, 10)
                Case "No Success"
                    bPosted = False
                    Exit Sub
            End Select

        Catch ex As Exception
            If bDCM = True Then
                TextinTextFile(ex.Message, "")
            Else
                MsgBox(ex.Message, vbExclamation, "Fehler")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same request as ISetPosShipped, mode 100 with UpdateString. What the shop changes
    ''' depends only on what the caller put into UpdateString.
    ''' </summary>
    Public Sub ISetPosSerienNr(ByVal UpdateString As String, ByVal OrderID As Integer, Optional ByVal bDCM As Boolean = False)
        Dim Client As New WebClient
        Dim sResult As String
        Dim sUrl As String
        Dim bPosted As Boolean

        Dim cred As String = Meltedor.ShopwareConnector.Tools.GetCredentials
        If cred = "" Then Exit Sub

        Try
            sUrl = cred & "&mode=100&section=orders/" & OrderID & "&id=" & UpdateString
            sResult = Client.DownloadString(sUrl)
            Select Case Mid(sResult, 5, 10)
                Case "No Success"
                    bPosted = False
                    Exit Sub
            End Select

        Catch ex As Exception
            If bDCM = True Then
                TextinTextFile(ex.Message, "")
            Else
                MsgBox(ex.Message, vbExclamation, "Fehler")
            End If
        End Try
    End Sub


End Module
