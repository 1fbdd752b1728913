' Reacts to the host's save events for purchase documents, sales documents and direct stock
' bookings, and mirrors the results to an online shop through ShopwareConnector. Entry picks the
' event from context.ListId, stores the context, document, client and booking in fields, and then
' calls the helper methods in a fixed order. Most helpers read the document and client again from
' the stored context before they work. Shop access depends on client properties and on the shared
' flags bLager and bBestellstatus, which are checked after Berechtigungen runs with the padded
' license serial number. Progress and errors go to a log file for each event type, or to message
' boxes in debug mode.
Imports Sagede.OfficeLine.Shared.Customizing
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Data
Imports OLSysTool81
Imports System.Text
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports Sagede.OfficeLine.Wawi.BelegBasic
Imports Sagede.OfficeLine.Wawi.LagerEngine

Public Class DCM
    Implements IDcmCallback

    ''' <summary>
    ''' Context of the current callback. Entry sets it first, and most helpers cast it again to
    ''' reach the document and the client, so none of them can run before Entry has stored it.
    ''' </summary>
    Dim _context As IDcmContext
    ''' <summary>
    ''' Client of the current save. Its MainDevice, PropertyManager and License feed every query,
    ''' every switch and every permission check in this class. Entry sets it, and most helpers read
    ''' it again from _context.
    ''' </summary>
    Dim _mandant As Mandant
    ''' <summary>
    ''' Holds the engine document context when the host passes one. The helpers test it for Nothing
    ''' to decide whether they read the document again.
    ''' </summary>
    Dim _dcmContextBeleg As Sagede.OfficeLine.Wawi.BelegEngine.DcmContextBeleg
    ''' <summary>
    ''' Holds the proxy context, which is only used when reading the Beleg of the first cast fails
    ''' in Entry.
    ''' </summary>
    Dim _dcmContextBelegProxy As Sagede.OfficeLine.Wawi.BelegProxyEngine.DcmContextBelegProxyAfterSave
    ''' <summary>
    ''' Document being saved. Helpers replace it only when _dcmContextBeleg is set, so with a proxy
    ''' context the value read in Entry stays in use.
    ''' </summary>
    Dim _beleg As Beleg
    ''' <summary>
    ''' When True, progress and error messages appear as message boxes instead of going to the log
    ''' file. It is only ever set to True, from property 71092 in the two document branches, so it
    ''' stays True for later calls on the same instance.
    ''' </summary>
    Dim IsDebugMode As Boolean = False
    ''' <summary>
    ''' Log file name passed to every TextinFile call. Entry replaces this default with DCM_EK.txt,
    ''' DCM_VK.txt or DCM_Lager.txt depending on the event.
    ''' </summary>
    Dim _Datei As String = "DCM.txt"
    ''' <summary>
    ''' Stock booking context for LagerbuchungSaveDirect. UpdateInstockLagerplatzBuchung takes the
    ''' article number and variant handle from its LagerplatzBuchung.
    ''' </summary>
    Dim _Buchung As Sagede.OfficeLine.Wawi.LagerEngine.DcmContextLagerbuchung


    ''' <summary>
    ''' Status numbers sent to the shop through UpdateOrderByOrderNumber. GetState maps client
    ''' properties 73010 to 73016 onto the first seven members in order. StateOhne means "no mapping
    ''' found", and UpdateState checks for it before most sends.
    ''' </summary>
    Public Enum State As Integer
        StateInBearbeitung = 1
        StateKomplettAbgeschlossen = 2
        StateTeilweiseAbgeschlossen = 3
        StateStorniert = 4
        StateLieferBereit = 5
        StateTeilweiseAusgeliefert = 6
        StateKomplettAusgeliefert = 7
        StateOhne = 10
    End Enum

    ''' <summary>
    ''' Host callback for each registered save. ListId selects one of three branches, and other list
    ''' IDs do nothing. Exceptions that escape a branch are logged to the current _Datei before the
    ''' function returns.
    ''' </summary>
    Public Function Entry(context As IDcmContext) As Boolean Implements IDcmCallback.Entry

        _context = context
        ' A fresh connector instance belongs to this call only. Each helper creates its own
        ' instance and initialises it for the client again.
        Dim c As New ShopwareConnector.ShopwareConnector

        Try
            Select Case context.ListId

                ' Purchase documents only trigger the stock push. It runs when the document type
                ' affects disposition and property 71135 is exactly -1.
                Case DcmDefinitionManager.DcmListId.EKBelegSave
                    _Datei = "DCM_EK.txt"
                    'Beleg nach dem Speichenr
                    Try
                        ' The context is either DcmContextBeleg or DcmContextBelegProxyAfterSave.
                        ' For the proxy the cast gives Nothing, and reading its Beleg selects the
                        ' proxy type; the later steps then keep the Beleg read here.
                        _dcmContextBeleg = TryCast(_context, Sagede.OfficeLine.Wawi.BelegEngine.DcmContextBeleg)
                        _beleg = _dcmContextBeleg.Beleg
                    Catch ex As Exception
                        _dcmContextBelegProxy = CType(_context, Sagede.OfficeLine.Wawi.BelegProxyEngine.DcmContextBelegProxyAfterSave)
                        _beleg = _dcmContextBelegProxy.Beleg
                    End Try
                    _mandant = CType(_context, Sagede.OfficeLine.Engine.DcmContextEngine).Mandant

                    ' Debug mode is read before any logging so that the messages below already use
                    ' the right channel.
                    If CType(_mandant.PropertyManager.GetValue(71092), Int32) = -1 Then IsDebugMode = True

                    If IsDebugMode Then
                        MsgBox("Entry Shopware DCM")
                    Else
                        ' Outside debug mode the connector is initialised for the client and the
                        ' log for this event is started. The formatted document number is written
                        ' first so that the later lines can be tied to a document.
                        c.InitMandantNET(_mandant, True)
                        c.StartTextinFile(_Datei)
                        c.TextinFile("Belegnummer: " & _beleg.BelegnummerFormatiert, _Datei)
                        c.TextinFile("Entry Shopware DCM", _Datei)
                    End If

                    If _beleg.Belegart.Disposition Then
                        If CType(_mandant.PropertyManager.GetValue(71135), Int32) = -1 Then
                            UpdateInstock()
                        End If
                    End If
                ' Sales documents run the helpers in this order: tracking code, serial numbers,
                ' stock, order status and payment settlement. The stock push accepts any negative
                ' 71135 here, while the purchase branch needs exactly -1. Most helpers catch their
                ' own errors, so a failure in one usually does not stop the next one.
                Case DcmDefinitionManager.DcmListId.VKBelegSave
                    _Datei = "DCM_VK.txt"
                    'Beleg nach dem Speichenr
                    Try
                        _dcmContextBeleg = TryCast(_context, Sagede.OfficeLine.Wawi.BelegEngine.DcmContextBeleg)
                        _beleg = _dcmContextBeleg.Beleg
                    Catch ex As Exception
                        _dcmContextBelegProxy = CType(_context, Sagede.OfficeLine.Wawi.BelegProxyEngine.DcmContextBelegProxyAfterSave)
                        _beleg = _dcmContextBelegProxy.Beleg
                    End Try
                    _mandant = CType(_context, Sagede.OfficeLine.Engine.DcmContextEngine).Mandant

                    If CType(_mandant.PropertyManager.GetValue(71092), Int32) = -1 Then IsDebugMode = True

                    If IsDebugMode Then
                        MsgBox("Entry Shopware DCM")
                    Else
                        c.InitMandantNET(_mandant, True)
                        c.StartTextinFile(_Datei)
                        c.TextinFile("Belegnummer: " & _beleg.BelegnummerFormatiert, _Datei)
                        c.TextinFile("Entry Shopware DCM", _Datei)
                    End If

                    If IsDebugMode Then
                        MsgBox("DcmDefinitionManager.DcmListId.VKBelegSave Shopware DCM")
                    Else
                        c.TextinFile("DcmDefinitionManager.DcmListId.VKBelegSave Shopware DCM", _Datei)
                    End If
                    ' The tracking code and the serial numbers are sent before UpdateState,
                    ' because UpdateState can leave early through its Cancel label.
                    UpdateTrackingCode()
                    UpdateSeriennummer()
                    If _beleg.Belegart.Disposition Then
                        If CType(_mandant.PropertyManager.GetValue(71135), Int32) < 0 Then
                            UpdateInstock()
                        End If
                    End If
                    ' An early exit from UpdateState through Cancel does not skip
                    ' Zahlungsausgleich, which still runs afterwards. An exception that
                    ' Zahlungsausgleich does not catch reaches the handler at the end of Entry.
                    UpdateState()

                    'Zahlungsausgleich
                    Zahlungsausgleich()

                ' Direct stock bookings take the client from the booking context. Property 71092
                ' is not read in this branch, so debug mode only applies if an earlier call on
                ' this instance set it.
                Case DcmDefinitionManager.DcmListId.LagerbuchungSaveDirect
                    _Datei = "DCM_Lager.txt"
                    ' Exceptions in this branch end in the empty handler below, so they are
                    ' neither logged nor shown.
                    Try

                        _Buchung = CType(_context, Sagede.OfficeLine.Wawi.LagerEngine.DcmContextLagerbuchung)
                        _mandant = CType(_Buchung, Sagede.OfficeLine.Engine.DcmContextEngine).Mandant

                        If IsDebugMode Then
                            MsgBox("Entry Shopware DCM")
                        Else
                            c.InitMandantNET(_mandant, True)
                            c.StartTextinFile(_Datei)
                            c.TextinFile("Lagerplatzbuchung: " & _Buchung.LagerplatzBuchung.BuchungsHandle, _Datei)
                            c.TextinFile("Entry Shopware DCM", _Datei)
                        End If

                        ' dtAppDate is shared on the connector type. When its text equals the
                        ' default DateTime value as rendered in this date format, it is set to
                        ' today, so that the week number computed in
                        ' UpdateInstockLagerplatzBuchung works on a real date. The comparison
                        ' depends on the current culture's date format.
                        If Convert.ToString(ShopwareConnector.ShopwareConnector.dtAppDate) = "01.01.0001 00:00:00" Then
                            ShopwareConnector.ShopwareConnector.dtAppDate = Now.Date
                        End If
                        UpdateInstockLagerplatzBuchung()
                    Catch ex As Exception

                    End Try
            End Select
        Catch ex As Exception
            ' The connector is initialised again before logging because a failure may come before
            ' the branch initialised its own instance. In debug mode the error is not shown at
            ' all.
            If Not IsDebugMode Then
                c.InitMandantNET(_mandant, True)
                c.TextinFile("Fehler: " & ex.Message, _Datei)
            End If
        End Try


        ' This line is also reached after a handled failure, so the host sees success for the
        ' save.
        Return True
    End Function

    'Neu Funktion für Seriennr
    Private Sub UpdateSeriennummer()
        ' Sends the serial numbers of a sales document's article positions to the shop order as
        ' attribute6 of each order detail, in one SetPosSerienNr request. It runs only when
        ' property 71365 is -1, -2 or -3, bBestellstatus is 1 after Berechtigungen, and the
        ' document carries a positive USER_jaldetoWebshopBestellID.
        Dim c As New ShopwareConnector.ShopwareConnector
        Dim DL As GenericDataLookup
        Dim Conn As IGenericConnection

        Dim sSql As String = ""
        Dim Seriennummer As String = ""
        Dim sSeriennummern As String = ""
        Dim iBestellID As Integer = 0
        Dim iOrderDetailID As Integer = 0
        Dim OrderID As Integer = 0
        Dim Updatestring As String = ""
        Dim UpdatestringMain As String = ""
        Dim i2 As Integer = 0
        Dim iCount As Integer = 0
        ' Collects the shop detail IDs of the positions that were sent, growing with ReDim
        ' Preserve. Index 0 starts as 0, and the check after the loop relies on that to tell
        ' whether anything was collected.
        Dim iDetailID(0) As Integer
        Dim sSql2 As String = ""
        Dim sDetailIDs As String = ""
        Dim ds2 As IGenericRecordset

        Conn = CType(_mandant.MainDevice, GenericDevice).GenericConnection
        DL = New GenericDataLookup(Conn)

        ' The document is read again only from an engine context. With the proxy context the
        ' document read in Entry stays in use.
        If _dcmContextBeleg IsNot Nothing Then _beleg = _dcmContextBeleg.Beleg
        _mandant = CType(_context, DcmContextEngine).Mandant


        Try
            c.InitMandantNET(_mandant, True)
            'Berechtigung auslesen
            If CType(_mandant.PropertyManager.GetValue(71365), Int32) = -1 Or CType(_mandant.PropertyManager.GetValue(71365), Int32) = -2 Or CType(_mandant.PropertyManager.GetValue(71365), Int32) = -3 Then
                ' The serial number is padded with one leading zero when it is shorter than 9
                ' characters. An 8-character serial becomes 9 characters, but a 7-character serial
                ' becomes only 8, because the padding happens once.
                Seriennummer = _mandant.License.SerialNumber
                If Len(Seriennummer) < 9 Then
                    Seriennummer = "0" & Seriennummer
                End If
                If Not IsDebugMode Then
                    c.TextinFile("AfterReadSerialNumber UpdateSeriennummer Shopware DCM", _Datei)
                Else
                    MsgBox("AfterReadSerialNumber UpdateSeriennummer Shopware DCM")
                End If

                c.Berechtigungen(Seriennummer, "0")
                If Not IsDebugMode Then
                    c.TextinFile("AfterBerechtigungen UpdateSeriennummer Shopware DCM", _Datei)
                Else
                    MsgBox("AfterBerechtigungen UpdateSeriennummer Shopware DCM")
                End If
                If Not IsDebugMode Then
                    c.TextinFile("AfterInitMandant UpdateSeriennummer Shopware DCM", _Datei)
                Else
                    MsgBox("AfterInitMandant UpdateSeriennummer Shopware DCM")
                End If
                ' The connector is initialised a second time once the order-status permission is
                ' confirmed, before any shop lookups are made.
                If CType(ShopwareConnector.ShopwareConnector.bBestellstatus, Int32) = 1 Then
                    c.InitMandantNET(_mandant, True)

                    If CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32) > 0 Then

                        ' 71365 decides which document types send serial numbers. With -1 the type
                        ' must count as delivered or invoiced, with -2 it must count as invoiced,
                        ' and with -3 it must count as delivered. Any other type leaves without a
                        ' request.
                        Select Case CType(_mandant.PropertyManager.GetValue(71365), Int32)
                            Case 0
                                Exit Sub

                            Case -1
                                If Not _beleg.Belegart.GleichgewichtsStatistikGeliefert And Not _beleg.Belegart.GleichgewichtsStatistikBerechnet Then
                                    Exit Sub
                                End If

                            Case -2
                                If Not _beleg.Belegart.GleichgewichtsStatistikBerechnet Then
                                    Exit Sub
                                End If

                            Case -3
                                If Not _beleg.Belegart.GleichgewichtsStatistikGeliefert Then
                                    Exit Sub
                                End If
                        End Select

                        ' OrderID is the shop's order ID used in the request. iBestellID is the
                        ' local ID that keys jaldetoWebshopBelegePositionen.
                        OrderID = CType(DL.GetInt32("OrderID", "jaldetoWebshopBelege", "Mandant=" & _mandant.Id & " AND ID=" & CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32) & ""), Int32)
                        ' iBestellID holds the local order ID from USER_jaldetoWebshopBestellID.
                        iBestellID = CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32)

                        For Each p As BelegPosition In _beleg.Positionen
                            sSeriennummern = ""
                            Updatestring = ""
                            ' Only positions of type 1 are sent, and only when their article is
                            ' listed in jaldetoWebshopArtikel for this client. Apostrophes are doubled
                            ' for the SQL literal.
                            If p.Positionstyp = Sagede.OfficeLine.Wawi.Tools.Positionstyp.Artikelposition Then
                                If CType(DL.GetString("Artikelnummer", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(p.Artikelnummer, "'", "''") & "'"), String) <> "" Then

                                    ' This expression is passed as the field argument of GetString
                                    ' and reads from the table alias S named there. For a position
                                    ' with serials A1 and B2 it returns "A1;B2", because STUFF
                                    ' removes the leading semicolon left by FOR XML PATH.
                                    sSql = "STUFF((SELECT ';' + Seriennummer FROM KHKVKBelegePositionenSerienNr WHERE BelPosID=S.BelPosID FOR XML PATH('')),1,1,'')"

                                    sSeriennummern = CType(DL.GetString(sSql, "KHKVKBelegePositionenSerienNr S", "Mandant=" & _mandant.Id & " AND BelPosID=" & p.Handle & ""), String)

                                    '' Nummer auslesen:
                                    iOrderDetailID = DL.GetInt32("DetailID", "jaldetoWebshopBelegePositionen", "Mandant = " & _mandant.Id & " AND ID = " & iBestellID & " AND Bestellnummer = '" & Replace(p.Artikelnummer, "'", "''") & "' AND AuspraegungID= " & p.AuspraegungsHandle & "")
                                    ' The detail ID just looked up by order, article number and
                                    ' variant handle is recorded for the complement query after
                                    ' the loop.
                                    ReDim Preserve iDetailID(iCount)
                                    iDetailID(iCount) = iOrderDetailID

                                    ' Mode 1 writes the id and the serial attribute, for example
                                    ' {"id":17,"attribute":{"attribute6":"A1;B2"}}. Mode 2 writes
                                    ' only {"id":17}, so positions without serial numbers are
                                    ' still listed.
                                    If sSeriennummern <> "" Then
                                        Updatestring = GetUpdateStringSerienNr(Updatestring, iOrderDetailID, sSeriennummern, i2, 1)
                                    Else
                                        Updatestring = GetUpdateStringSerienNr(Updatestring, iOrderDetailID, sSeriennummern, i2, 2)
                                    End If
                                    iCount = iCount + 1
                                End If
                            End If
                            ' i2 counts every position, including positions that are not articles,
                            ' and it is raised before being used as a key. For example, with
                            ' articles at positions 1 and 3, the first becomes the value of
                            ' "detail" and the third is appended under the key "3".
                            i2 = i2 + 1
                            If Updatestring <> "" Then
                                If UpdatestringMain = "" Then
                                    UpdatestringMain = "{""details"":{""detail"":" & Updatestring
                                Else
                                    UpdatestringMain = UpdatestringMain & "," & """" & i2 & """:" & Updatestring
                                End If
                            End If
                        Next

                        ' Order details of this order that the document does not cover are
                        ' appended as id-only entries. This step runs only when the first
                        ' collected detail ID is positive; otherwise sDetailIDs stays empty and no
                        ' NOT IN query is built.
                        If iDetailID(0) > 0 Then
                            For a As Integer = 0 To iCount - 1
                                If sDetailIDs = "" Then
                                    sDetailIDs = iDetailID(a)
                                Else
                                    sDetailIDs = sDetailIDs & "," & iDetailID(a)
                                End If
                            Next

                            sSql2 = "SELECT DetailID FROM jaldetoWebshopBelegePositionen WHERE ID=" & iBestellID & " AND DetailID NOT IN(" & sDetailIDs & ")"

                            ds2 = New GenericRecordset(_mandant.MainDevice)
                            ds2.Open(sSql2, True)
                            Do Until ds2.EOF
                                ' Mode 2 ignores the serial text, so each complement row adds only
                                ' its DetailID.
                                Updatestring = GetUpdateStringSerienNr("", CType(ds2.Item("DetailID"), Integer), sSeriennummern, i2, 2)
                                If Updatestring <> "" Then UpdatestringMain = UpdatestringMain & "," & """" & i2 & """:" & Updatestring
                                ds2.MoveNext()
                            Loop
                            ds2.Close()
                        End If

                        ' The two closing braces close the "details" object and the root object. A
                        ' full request looks like {"details":{"detail":{...},"3":{...}}}, and it
                        ' is sent against the shop's OrderID.
                        If UpdatestringMain <> "" Then
                            UpdatestringMain = UpdatestringMain & "}}"
                            c.SetPosSerienNr(UpdatestringMain, OrderID, True)
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            ' Every failure in this method is logged under the same label, whichever step threw.
            c.TextinFile("AfterBerechtigungen UpdateSeriennummer Shopware DCM" & vbCrLf & ex.Message, _Datei)
        End Try

    End Sub

    ''' <summary>
    ''' Books the payment settlement for an invoiced shop order. The order's payment description is
    ''' mapped through jaldetoWebshopZahlungsabgleich to a G/L account, and Buchung posts the gross
    ''' amount against that account.
    ''' </summary>
    Public Sub Zahlungsausgleich()
        ' Uses _beleg and _mandant as Entry or the earlier helpers left them, without reading them
        ' from the context again. There is no handler here, so a failure reaches Entry's handler.
        Dim c As New ShopwareConnector.ShopwareConnector
        Dim ZahlungsartWebshop As String
        Dim Conn As IGenericConnection
        Dim DL As GenericDataLookup
        Conn = CType(_mandant.MainDevice, GenericDevice).GenericConnection
        DL = New GenericDataLookup(Conn)
        Dim Kennzeichen = CType(_beleg.Kennzeichen, String)
        Dim Belegart As Belegart = New Belegart
        Dim ds As IGenericRecordset

        ' Belegart points to the document's own type from here on.
        Belegart = _beleg.Belegart

        ' Prüfen ob der Beleg fibu-relevant ist!!!

        If CType(Belegart.GleichgewichtsStatistikBerechnetWirkung, Int32) = 1 And CType(Belegart.FibuUebergabe, Boolean) Then
            ' Only reached for document types whose invoiced-statistic effect is 1 and that are
            ' handed over to finance.
            Dim OrderID = CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32)
            ' The payment description is stored on the local order row keyed by the order ID.
            ' Apostrophes are doubled before it is matched in the mapping table.
            ZahlungsartWebshop = DL.GetString("payment_description", "jaldetoWebshopBelege", "Mandant=" & _mandant.Id & " AND ID=" & OrderID & "")
            Dim sSelect As String = "SELECT * FROM jaldetoWebshopZahlungsabgleich WHERE ZahlungsartWebshop='" & Replace(ZahlungsartWebshop, "'", "''") & "'"
            ds = New GenericRecordset(_mandant.MainDevice)
            ds.Open(sSelect, False)
            ' Only the first matching mapping row is used. A row with an empty Sachkonto books
            ' nothing.
            If Not ds.EOF Then
                If CType(ds.Item("Sachkonto"), String) <> "" Then
                    Buchung(CType(ds.Item("Sachkonto"), String), ZahlungsartWebshop)
                End If

            End If
            ds.Close()
        End If
        ds = Nothing
    End Sub

    ''' <summary>
    ''' Posts one finance transaction that moves the document's gross amount from the invoice
    ''' recipient's account to sSachkonto. The transaction goes into a session that is reused or
    ''' created for the period, text, date and user. It returns False only when an exception is
    ''' thrown inside the Try. The result of BA.Update does not change the return value, and
    ''' Zahlungsausgleich ignores the return value anyway.
    ''' </summary>
    Private Function Buchung(ByVal sSachkonto As String, ByVal sZahlungsart As String) As Boolean
        Dim iHoechstsatzIndex As Integer
        Dim iSteuercodeHandle As Decimal
        ' iSteuercodeHandle first holds the highest rate found, starting at -1 so that any
        ' non-negative rate replaces it; on a tie the earlier entry is kept. With rates 7 and 19
        ' the index of the entry with 19 is kept, and the variable is then reused for that entry's
        ' tax code.
        iSteuercodeHandle = -1
        For i As Integer = 0 To _beleg.Steuern.Count - 1
            If CType(_beleg.Steuern(i).Umsatzsteuer.GetSteuersatz(Me._beleg.Periode), Decimal) > iSteuercodeHandle Then
                iHoechstsatzIndex = i
                iSteuercodeHandle = CType(_beleg.Steuern(i).Umsatzsteuer.GetSteuersatz(Me._beleg.Periode), Decimal)
            End If
        Next
        ' With no tax entries the index stays 0 and Steuern(0) throws here. This line is outside
        ' the Try, so the exception goes back through Zahlungsausgleich to Entry's handler.
        iSteuercodeHandle = CType(_beleg.Steuern(iHoechstsatzIndex).Steuercode, Integer)

        Dim Sitzung As New Sagede.OfficeLine.Rewe.Buchungsautomat.Sitzung(_mandant)

        ' An existing session with the same period, text, document date, the values 1 and 0, and
        ' the current user is reused. GetNewHandle is called only when GetCurrentHandle returns 0.
        Dim iSitzungshandle As Integer = Sitzung.GetCurrentHandle(_beleg.Periode, _
                                                                "Ausgleich Shopware Buchungen", _
                                                                _beleg.Belegdatum, _
                                                                1, _
                                                                0, _
                                                                _mandant.Benutzer.Name)


        If iSitzungshandle = 0 Then
            iSitzungshandle = Sitzung.GetNewHandle(_beleg.Periode, _
                                                    "Ausgleich Shopware Buchungen", _
                                                    _beleg.Belegdatum, _
                                                    1, _
                                                    0, _
                                                    _mandant.Benutzer.Name)

        End If

        Dim BA As Sagede.OfficeLine.Rewe.Buchungsautomat.Transaktion
        BA = New Sagede.OfficeLine.Rewe.Buchungsautomat.Transaktion(_mandant)

        Dim conn As IGenericConnection
        conn = CType(_mandant.MainDevice, GenericDevice).GenericConnection
        Dim DL As New GenericDataLookup(conn)

        Dim sRechnungsempfaenger As String

        ' The invoice recipient's number is used below to resolve the debit account.
        sRechnungsempfaenger = _beleg.VKRechnungsempfaenger

        Try
            BA.AddNew()


            With BA.Buchung
                .Journal = 1
                .Periode = _beleg.Periode
                .SitzungsHandle = iSitzungshandle
                ' The debit account comes from the invoice recipient through GetKonto with kind 1,
                ' and the credit account from sSachkonto with kind 3. The address handle is taken
                ' from the debit account.
                .KontoSoll = _mandant.KontenManager.GetKonto(sRechnungsempfaenger, 1)
                .KontoHaben = _mandant.KontenManager.GetKonto(sSachkonto, 3)
                .AdressHandle = .KontoSoll.Adresse
                .BuchungsDatum = _beleg.Belegdatum
                .BelegDatum = _beleg.Belegdatum
                .BelegNummer = _beleg.BelegnummerFormatiert
                .BuchungsText = "Ausgleich Shopware | " & sZahlungsart
                ' The gross amount is negated, so a gross amount of 119.00 posts -119.00. The open
                ' item below carries the same negated amount.
                .BuchungsBetrag = _beleg.Bruttobetrag * -1
                .Wkz = _beleg.Wkz

                .SteuerCode = iSteuercodeHandle
                .SteuerBerechnung = 0
                Dim usteuer As Sagede.OfficeLine.Engine.Umsatzsteuer
                ' The tax record is looked up by tax code and currency. SteuerBetrag is derived by
                ' GetSteuerNetto from the negated posting amount for the document's period.
                usteuer = CType(Me._mandant.UmsatzsteuerManager.GetUmsatzsteuer(.SteuerCode, .Wkz, False), Sagede.OfficeLine.Engine.Umsatzsteuer)
                .SteuerBetrag = usteuer.GetSteuerNetto(.BuchungsBetrag, .Periode)
                .Attribut = 105

                ' The open item is numbered with the formatted document number and takes the first
                ' payment-terms entry of the document. An empty ZKDs collection throws here, and
                ' the handler then returns False.
                With .OPPositionen.Add
                    .Faelligkeit = _beleg.Belegdatum
                    .OPDatum = _beleg.Belegdatum
                    .OPNummer = _beleg.BelegnummerFormatiert
                    .Betrag = _beleg.Bruttobetrag * -1
                    .KontokorrentNummer = sSachkonto
                    .SteuerCode = iSteuercodeHandle
                    .Zahlungskondition.Inkassoart = _beleg.ZKDs.Item(0).Inkassoart
                    .Zahlungskondition.Schluessel = _beleg.ZKDs.Item(0).Zkd
                End With
            End With
            Dim BAresult As Integer = 0
            ' When Update returns 0, the error summary is read from ApplicationStateInfo. The
            ' function still goes on to return True.
            BAresult = BA.Update(True)
            If BAresult = 0 Then
                Dim sErrText As String = _mandant.ApplicationStateInfo.GetDescriptionSummary
            Else

            End If
            ' The session is disposed only when no exception occurred before this line.
            Sitzung.Dispose()
            Sitzung = Nothing
            BA = Nothing
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

#Region "UpdateInstock"
    ''' <summary>
    ''' Pushes stock for each position of the document to every shop row in jaldetoWebshopArtikel. It
    ''' requires 71096 to be negative and the bLager permission.
    ''' </summary>
    Public Sub UpdateInstock()
        Dim sArtikelnummer As String
        Dim sVaterArtikelnummer As String
        Dim Conn As IGenericConnection
        Dim DL As GenericDataLookup
        Dim rsWebshopArtikel As IGenericRecordset = New GenericRecordset(_mandant.MainDevice)
        Dim sSql As String
        Dim iWebshopID As Integer
        Dim AuspraegungsHandle As Integer
        Dim c As New ShopwareConnector.ShopwareConnector
        Dim Seriennummer As String

        Try
            If Not IsDebugMode Then
                c.TextinFile("Entry UpdateInstock Shopware DCM", _Datei)
            Else
                MsgBox("Entry UpdateInstock Shopware DCM")
            End If
            ' The document is read again only from an engine context, as in the other helpers.
            _dcmContextBeleg = TryCast(_context, Sagede.OfficeLine.Wawi.BelegEngine.DcmContextBeleg)
            If _dcmContextBeleg IsNot Nothing Then _beleg = _dcmContextBeleg.Beleg
            _mandant = CType(_context, DcmContextEngine).Mandant
            Conn = CType(_mandant.MainDevice, GenericDevice).GenericConnection
            DL = New GenericDataLookup(Conn)

            If Not IsDebugMode Then
                c.TextinFile("UpdateInstock Try Shopware DCM", _Datei)
            Else
                MsgBox("UpdateInstock Try Shopware DCM")
            End If
            c.InitMandantNET(_mandant, True)
            ' The serial number is padded as in UpdateSeriennummer before it is passed to
            ' Berechtigungen.
            Seriennummer = _mandant.License.SerialNumber
            If Len(Seriennummer) < 9 Then
                Seriennummer = "0" & Seriennummer
            End If

            If CType(_mandant.PropertyManager.GetValue(71096), Int32) > -1 Then
                Exit Sub
            End If
            c.Berechtigungen(Seriennummer, "0")
            ' Berechtigungen runs only after the 71096 check. The method leaves when the shared
            ' bLager flag is not 1.
            If CType(ShopwareConnector.ShopwareConnector.bLager, Int32) <> 1 Then Exit Sub

            c.InitMandantNET(_mandant, True)

            For Each p As BelegPosition In _beleg.Positionen
                sArtikelnummer = p.Artikelnummer
                AuspraegungsHandle = CType(p.AuspraegungsHandle, Integer)
                If IsDebugMode Then
                    c.TextinFile("Artikelnummer: " & p.Artikelnummer, _Datei)
                End If
                ' Each position is handled independently. Every shop row listed for the article
                ' number leads to one update call, so an article listed in two shops is pushed
                ' twice.
                sSql = "SELECT WebshopID, ShopwareID FROM jaldetoWebshopArtikel WHERE Mandant =" & _mandant.Id & " AND Artikelnummer ='" & Replace(sArtikelnummer, "'", "''") & "'"
                rsWebshopArtikel = New GenericRecordset(_mandant.MainDevice)
                rsWebshopArtikel.Open(sSql, True)
                ' Fallback for articles that are not listed themselves: when 71125 is 0, it finds
                ' parent articles in the same client and shop that list this article number as a
                ' variant child, and pushes each whole parent. For example, if a variant is sold
                ' and only its parent is listed, the parent is updated.
                If rsWebshopArtikel.EOF Then
                    If CType(_mandant.PropertyManager.GetValue(71125), Int32) = 0 Then
                        rsWebshopArtikel.Close()
                        rsWebshopArtikel = Nothing
                        sSql = "SELECT jaldetoWebshopArtikel.Artikelnummer,jaldetoWebshopArtikel.WebshopID,jaldetoWebshopArtikel.ShopwareID FROM jaldetoWebshopArtikel INNER JOIN jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikelVariantenChildren.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelVariantenChildren.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE jaldetoWebshopArtikel.Mandant=" & _mandant.Id & " AND jaldetoWebshopArtikelVariantenChildren.Artikelnummer='" & Replace(sArtikelnummer, "'", "''") & "'"
                        rsWebshopArtikel = New GenericRecordset(_mandant.MainDevice)
                        rsWebshopArtikel.Open(sSql, True)
                        Do Until rsWebshopArtikel.EOF
                            iWebshopID = CType(rsWebshopArtikel.Item("WebshopID"), Integer)
                            sVaterArtikelnummer = CType(rsWebshopArtikel.Item("Artikelnummer"), String)
                            c.UpdateArticle(iWebshopID, sVaterArtikelnummer, False, False, False, True)
                            rsWebshopArtikel.MoveNext()
                        Loop
                    End If

                Else
                    Do Until rsWebshopArtikel.EOF


                        iWebshopID = CType(rsWebshopArtikel.Item("WebshopID"), Integer)
                        ' Articles without a variant handle are pushed as a whole article.
                        ' Variants send only their own stock through UpdateInstockDCM when 71096
                        ' is -2; with other negative values the whole article is pushed.
                        If AuspraegungsHandle = 0 Then
                            c.UpdateArticle(iWebshopID, sArtikelnummer, False, False, False, True)

                            ''Wenn Variante
                        Else
                            If CType(_mandant.PropertyManager.GetValue(71096), Int32) = -2 Then
                                c.UpdateInstockDCM(iWebshopID, sArtikelnummer, AuspraegungsHandle, True)
                            Else
                                c.UpdateArticle(iWebshopID, sArtikelnummer, False, False, False, True)
                            End If

                            'Update ganzes Article
                        End If
                        rsWebshopArtikel.MoveNext()
                    Loop
                End If
                ' The recordset is closed after each position and created again for the next one.
                rsWebshopArtikel.Close()
                rsWebshopArtikel = Nothing
            Next p
            c = Nothing
            rsWebshopArtikel = Nothing
        Catch ex As Exception
            ' A failure ends the loop, so the remaining positions are not pushed. The message goes
            ' to the log or a message box under the label "DCM Instock".
            rsWebshopArtikel.Dispose()
            rsWebshopArtikel = Nothing
            If IsDebugMode Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DCM Instock")
            Else
                c.TextinFile("DCM Instock: " & ex.Message, _Datei)
            End If

        End Try
    End Sub
#End Region

#Region "UpdateInstockLagerplatzBuchungen "
    ''' <summary>
    ''' Pushes the stock for the single article of a direct stock-location booking. Entry must first
    ''' set _mandant and _Buchung, because the recordset at declaration already reads
    ''' _mandant.MainDevice and the article comes from _Buchung.
    ''' </summary>
    Public Sub UpdateInstockLagerplatzBuchung()
        Dim sArtikelnummer As String
        Dim sVaterArtikelnummer As String
        Dim Conn As IGenericConnection
        Dim DL As GenericDataLookup
        Dim rsWebshopArtikel As IGenericRecordset = New GenericRecordset(_mandant.MainDevice)
        Dim sSql As String
        Dim iWebshopID As Integer
        Dim AuspraegungsHandle As Integer
        Dim c As New ShopwareConnector.ShopwareConnector
        Try
            If Not IsDebugMode Then
                c.TextinFile("Entry UpdateInstockLagerplatzBuchung Shopware DCM", _Datei)
            Else
                MsgBox("Entry UpdateInstock Shopware DCM")
            End If
            Conn = CType(_mandant.MainDevice, GenericDevice).GenericConnection
            DL = New GenericDataLookup(Conn)

            If Not IsDebugMode Then
                c.TextinFile("UpdateInstockLagerplatzBuchung Try Shopware DCM", _Datei)
            Else
                MsgBox("UpdateInstock Try Shopware DCM")
            End If
            c.InitMandantNET(_mandant, True)
            If Not IsDebugMode Then
                c.TextinFile("UpdateInstockLagerplatzBuchung INIT Mandant Shopware DCM", _Datei)
            Else
                MsgBox("UpdateInstockLagerplatzBuchung INIT Mandant Shopware DCM")
            End If

            Dim Seriennummer As String = _mandant.License.SerialNumber
            If Len(Seriennummer) < 9 Then
                Seriennummer = "0" & Seriennummer
            End If

            ' Same gate as UpdateInstock: property 71096 must be negative, and after
            ' Berechtigungen the shared bLager flag must be 1.
            If Not CType(_mandant.PropertyManager.GetValue(71096), Int32) > -1 Then
                c.Berechtigungen(Seriennummer, "0")

                If Not IsDebugMode Then
                    c.TextinFile("UpdateInstockLagerplatzBuchung INIT Berechtigungen Shopware DCM", _Datei)
                Else
                    MsgBox("UpdateInstockLagerplatzBuchung INIT Berechtigungen Shopware DCM")
                End If

                If CType(ShopwareConnector.ShopwareConnector.bLager, Int32) = 1 Then

                    Dim basFct As BasicFunctions
                    basFct = New BasicFunctions
                    Dim datFct As DateFunctions
                    datFct = New DateFunctions

                    ' The week number of the shared dtAppDate is stored in iAppDateKW. If
                    ' glDate2Week throws, the date is reset to today and the week number is
                    ' computed again.
                    Try
                        ShopwareConnector.ShopwareConnector.iAppDateKW = datFct.glDate2Week(ShopwareConnector.ShopwareConnector.dtAppDate)
                    Catch ex2 As Exception
                        ShopwareConnector.ShopwareConnector.dtAppDate = Now.Date
                        ShopwareConnector.ShopwareConnector.iAppDateKW = datFct.glDate2Week(ShopwareConnector.ShopwareConnector.dtAppDate)
                    End Try


                    ' The article number and variant handle come from the booking itself, not from
                    ' a document.
                    sArtikelnummer = _Buchung.LagerplatzBuchung.Artikelnummer

                    AuspraegungsHandle = CType(_Buchung.LagerplatzBuchung.AuspraegungsHandle, Integer)
                    If IsDebugMode Then
                        c.TextinFile("Artikelnummer: " & sArtikelnummer, _Datei)
                    End If
                    sSql = "SELECT WebshopID, ShopwareID FROM jaldetoWebshopArtikel WHERE Mandant =" & _mandant.Id & " AND Artikelnummer ='" & Replace(sArtikelnummer, "'", "''") & "'"
                    rsWebshopArtikel = New GenericRecordset(_mandant.MainDevice)
                    rsWebshopArtikel.Open(sSql, True)
                    If Not IsDebugMode Then
                        c.TextinFile("UpdateInstockLagerplatzBuchung jaldetoWebshopArtikel Shopware DCM", _Datei)
                    Else
                        MsgBox("UpdateInstockLagerplatzBuchung jaldetoWebshopArtikel Shopware DCM")
                    End If
                    ' Same parent-article fallback as in UpdateInstock: when 71125 is 0, an
                    ' unlisted variant child leads to a push of each listed parent in its shop.
                    If rsWebshopArtikel.EOF Then
                        If CType(_mandant.PropertyManager.GetValue(71125), Int32) = 0 Then
                            rsWebshopArtikel.Close()
                            rsWebshopArtikel = Nothing
                            sSql = "SELECT jaldetoWebshopArtikel.Artikelnummer,jaldetoWebshopArtikel.WebshopID,jaldetoWebshopArtikel.ShopwareID FROM jaldetoWebshopArtikel INNER JOIN jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikelVariantenChildren.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelVariantenChildren.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE jaldetoWebshopArtikel.Mandant=" & _mandant.Id & " AND jaldetoWebshopArtikelVariantenChildren.Artikelnummer='" & Replace(sArtikelnummer, "'", "''") & "'"
                            rsWebshopArtikel = New GenericRecordset(_mandant.MainDevice)
                            rsWebshopArtikel.Open(sSql, True)
                            Do Until rsWebshopArtikel.EOF
                                iWebshopID = CType(rsWebshopArtikel.Item("WebshopID"), Integer)
                                sVaterArtikelnummer = CType(rsWebshopArtikel.Item("Artikelnummer"), String)
                                c.UpdateArticle(iWebshopID, sVaterArtikelnummer, False, False, False, True)
                                rsWebshopArtikel.MoveNext()
                            Loop
                        End If


                    Else
                        Do Until rsWebshopArtikel.EOF

                            iWebshopID = CType(rsWebshopArtikel.Item("WebshopID"), Integer)
                            If Not IsDebugMode Then
                                c.TextinFile("UpdateInstockLagerplatzBuchung Before Update Shopware DCM", _Datei)
                            Else
                                MsgBox("UpdateInstockLagerplatzBuchung Before Update Shopware DCM")
                            End If
                            ' Unlike in UpdateInstock, variants always go through
                            ' UpdateInstockDCM, whatever the value of 71096.
                            If AuspraegungsHandle = 0 Then
                                c.UpdateArticle(iWebshopID, sArtikelnummer, False, False, False, True)
                                ''Wenn Variante
                            Else
                                c.UpdateInstockDCM(iWebshopID, sArtikelnummer, AuspraegungsHandle, True)
                                'Update ganzes Article
                            End If
                            rsWebshopArtikel.MoveNext()
                        Loop
                    End If
                End If
                rsWebshopArtikel.Close()
                rsWebshopArtikel = Nothing
            End If
            If Not IsDebugMode Then
                c.TextinFile("UpdateInstockLagerplatzBuchung After Update Shopware DCM", _Datei)
            Else
                MsgBox("UpdateInstockLagerplatzBuchung After Update Shopware DCM")
            End If
            ' Progress is logged after the update whether or not the gates allowed a push.
            c = Nothing
        Catch ex As Exception
            rsWebshopArtikel.Dispose()
            rsWebshopArtikel = Nothing
            If IsDebugMode Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DCM Instock")
            Else
                c.TextinFile("DCM Instock: " & ex.Message, _Datei)
            End If

        End Try
    End Sub
#End Region

#Region "UpdateState"
    ''' <summary>
    ''' Derives the shop order status from the document type and its delivery progress, and sends it
    ''' with UpdateOrderByOrderNumber. When 71360 is -1 it also sends per-detail shipped flags
    ''' through SetPosShipped. GetState turns a status code into a State using client properties
    ''' 73010 to 73016. Early exits jump to Cancel, which skips all remaining sections, including
    ''' the invoiced-status step at the end.
    ''' </summary>
    Public Sub UpdateState()
        Dim c As New ShopwareConnector.ShopwareConnector
        Dim sPos As BelegPosition
        Dim iState1 As State
        Dim iOrderID As Integer
        Dim iOrderDetailID As Integer
        Dim iBestellID As Integer
        Dim DL As GenericDataLookup
        Dim Conn As IGenericConnection
        Dim sSql As String
        Dim UpdateString As String = ""
        Dim i As Integer = 0
        Dim Bestellmenge As Integer = 0
        Dim Shipmenge As Integer = 0
        Dim bShipped As Boolean
        Dim QuantityOrder As Decimal = 0
        Dim QuantityDelivery As Decimal = 0
        ' iDetailID collects the shop detail IDs that were sent, while i counts positions and also
        ' supplies the JSON keys built by GetUpdateString.
        Dim iDetailID(0) As Integer
        Dim sDetailIDs As String = ""
        Dim ds As IGenericRecordset
        Dim sSql2 As String = ""
        Dim UpdateStringMain As String = ""

        ' ds is created before the Try blocks so that the final handler always has an object to
        ' dispose.
        ds = New GenericRecordset(_mandant.MainDevice)


        If Not IsDebugMode Then
            c.TextinFile("Entry UpdateState Shopware DCM", _Datei)
        Else
            MsgBox("Entry UpdateState Shopware DCM")
        End If
        Try
            If Not IsDebugMode Then
                c.TextinFile("1st Try UpdateState Shopware DCM", _Datei)
            Else
                MsgBox("1st Try UpdateState Shopware DCM")
            End If
            _dcmContextBeleg = TryCast(_context, Sagede.OfficeLine.Wawi.BelegEngine.DcmContextBeleg)
            If Not IsDebugMode Then
                c.TextinFile("SetContext UpdateState Shopware DCM", _Datei)
            Else
                MsgBox("SetContext UpdateState Shopware DCM")
            End If
            If _dcmContextBeleg IsNot Nothing Then _beleg = _dcmContextBeleg.Beleg
            _mandant = CType(_context, DcmContextEngine).Mandant
            If Not IsDebugMode Then
                c.TextinFile("BeforeGenericConnection UpdateState Shopware DCM", _Datei)
            Else
                MsgBox("BeforeGenericConnection UpdateState Shopware DCM")
            End If
            Conn = CType(_mandant.MainDevice, GenericDevice).GenericConnection
            If Not IsDebugMode Then
                c.TextinFile("BeforeLookup UpdateState Shopware DCM", _Datei)
            Else
                MsgBox("BeforeLookup UpdateState Shopware DCM")
            End If
            DL = New GenericDataLookup(Conn)
            If Not IsDebugMode Then
                c.TextinFile("AfterLookup UpdateState Shopware DCM", _Datei)
            Else
                MsgBox("AfterLookup UpdateState Shopware DCM")
            End If
        Catch ex As Exception
            If Not IsDebugMode Then
                c.TextinFile("DCM State: " & ex.Message, _Datei)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DCM State")
            End If
            ' If the context, client or lookup cannot be set up, nothing is sent.
            GoTo Cancel
        End Try

        Try
            c.InitMandantNET(_mandant, True)
            If Not IsDebugMode Then
                c.TextinFile("AfterInitMandant UpdateState Shopware DCM", _Datei)
            Else
                MsgBox("AfterInitMandant UpdateState Shopware DCM")
            End If

            Dim Seriennummer As String
            Seriennummer = _mandant.License.SerialNumber
            If Len(Seriennummer) < 9 Then
                Seriennummer = "0" & Seriennummer
            End If

            If Not IsDebugMode Then
                c.TextinFile("AfterReadSerialNumber UpdateState Shopware DCM", _Datei)
            Else
                MsgBox("AfterReadSerialNumber UpdateState Shopware DCM")
            End If
            ' Property 71097 must be -1; UpdateTrackingCode uses the same gate.
            If CType(_mandant.PropertyManager.GetValue(71097), Int32) <> -1 Then
                Exit Sub
            End If

            c.Berechtigungen(Seriennummer, "0")

            If Not IsDebugMode Then
                c.TextinFile("AfterBerechtigungen UpdateState Shopware DCM", _Datei)
            Else
                MsgBox("AfterBerechtigungen UpdateState Shopware DCM")
            End If

            If CType(ShopwareConnector.ShopwareConnector.bBestellstatus, Int32) = 1 Then

                c.InitMandantNET(_mandant, True)
                If CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32) > 0 Then


                    ' When the cancellation flag is -1, StateStorniert is sent directly, without a
                    ' GetState lookup, and every later section is skipped.
                    If CType(_beleg.UserProperty("USER_jaldetoWebshopStatusStorno"), Int32) = -1 Then
                        c.UpdateOrderByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), State.StateStorniert, True)
                        GoTo Cancel
                    End If

                    ' For document types that count as ordered, the mapping for code "2" is used.
                    If _beleg.Belegart.GleichgewichtsStatistikBestellt Then

                        iState1 = GetState("2")
                        If Not iState1 = State.StateOhne Then
                            c.UpdateOrderByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), CType(iState1, Int32), True)
                        End If
                    End If
                    If _beleg.Belegart.GleichgewichtsStatistikGeliefert Then
                        ' iOrderID is the shop's order ID used in requests. iBestellID is the local ID
                        ' from USER_jaldetoWebshopBestellID that keys jaldetoWebshopBelegePositionen.
                        iOrderID = CType(DL.GetInt32("OrderID", "jaldetoWebshopBelege", "Mandant=" & _mandant.Id & " AND ID=" & CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32) & ""), Int32)
                        ' iBestellID keys the local order detail rows, while iOrderID addresses
                        ' the shop order.
                        iBestellID = CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32)

                        ' A delivery with a reference document compares the article positions of
                        ' both documents. For example, a reference with 2 article positions
                        ' totalling 10 against this delivery with 2 positions totalling 6 gives 10
                        ' > 6 and counts as a partial delivery.
                        If _beleg.HandleReferenzbeleg <> 0 Then

                            Dim Referenzbeleg As New Beleg(_mandant, Sagede.OfficeLine.Wawi.Tools.Erfassungsart.fWDisposition)
                            Referenzbeleg.Load(_beleg.HandleReferenzbeleg)

                            For Each s As BelegPosition In Referenzbeleg.Positionen
                                If s.Positionstyp = Sagede.OfficeLine.Wawi.Tools.Positionstyp.Artikelposition Then
                                    QuantityOrder = QuantityOrder + s.Menge
                                    Bestellmenge = Bestellmenge + 1
                                End If
                            Next

                            For Each s As BelegPosition In _beleg.Positionen
                                If s.Positionstyp = Sagede.OfficeLine.Wawi.Tools.Positionstyp.Artikelposition Then
                                    QuantityDelivery = QuantityDelivery + s.Menge
                                    Shipmenge = Shipmenge + 1
                                End If
                            Next
                            sPos = Nothing

                            ' A partial delivery sends the mapping for code "6". When 71360 is -1,
                            ' it builds flags from the reference document: a position counts as
                            ' shipped when its delivered statistic is at least its ordered
                            ' statistic. This branch always ends at Cancel.
                            If Bestellmenge > Shipmenge Or QuantityOrder > QuantityDelivery Then
                                iState1 = GetState("6")

                                If Not iState1 = State.StateOhne Then
                                    c.UpdateOrderByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), CType(iState1, Int32), True)
                                End If

                                If CType(_mandant.PropertyManager.GetValue(71360), Int32) = -1 Then
                                    ' This loop covers all positions of the reference document,
                                    ' including positions that are not articles, and i is raised
                                    ' for each of them.
                                    For Each p As BelegPosition In Referenzbeleg.Positionen
                                        If p.GleichgewichtsstatistikGeliefert >= p.GleichgewichtsstatistikBestellt Then

                                            iOrderDetailID = DL.GetInt32("DetailID", "jaldetoWebshopBelegePositionen", "Mandant = " & _mandant.Id & " AND ID = " & iBestellID & " AND Bestellnummer = '" & Replace(p.Artikelnummer, "'", "''") & "' AND AuspraegungID= " & p.AuspraegungsHandle & "")
                                            UpdateString = GetUpdateString(UpdateString, iOrderDetailID, True, i, 1)

                                        Else
                                            iOrderDetailID = DL.GetInt32("DetailID", "jaldetoWebshopBelegePositionen", "Mandant = " & _mandant.Id & " AND ID = " & iBestellID & " AND Bestellnummer = '" & Replace(p.Artikelnummer, "'", "''") & "' AND AuspraegungID= " & p.AuspraegungsHandle & "")
                                            UpdateString = GetUpdateString(UpdateString, iOrderDetailID, False, i, 1)

                                        End If
                                        ReDim Preserve iDetailID(i)
                                        iDetailID(i) = iOrderDetailID
                                        i = i + 1

                                    Next

                                    ' As in UpdateSeriennummer, order details not covered here are
                                    ' added as id-only entries, but only when the first collected
                                    ' detail ID is positive.
                                    If iDetailID(0) > 0 Then
                                        For a = 0 To i - 1
                                            If sDetailIDs = "" Then
                                                sDetailIDs = iDetailID(a)
                                            Else
                                                sDetailIDs = sDetailIDs & "," & iDetailID(a)
                                            End If
                                        Next

                                        sSql2 = "SELECT DetailID FROM jaldetoWebshopBelegePositionen WHERE ID=" & iBestellID & " AND DetailID NOT IN(" & sDetailIDs & ")"

                                        ds = New GenericRecordset(_mandant.MainDevice)
                                        ds.Open(sSql2, True)
                                        Do Until ds.EOF
                                            UpdateStringMain = GetUpdateString("", CType(ds.Item("DetailID"), Integer), False, i, 2)
                                            If UpdateStringMain <> "" Then UpdateString = UpdateString & "," & """" & i & """:" & UpdateStringMain

                                            ds.MoveNext()
                                        Loop
                                        ds.Close()

                                    End If
                                    ' The flag list is wrapped as {"details":{"detail":...}} and
                                    ' sent against the shop's OrderID.
                                    c.SetPosShipped("{""details"":{""detail"":" & UpdateString & "}}", iOrderID, True)
                                End If
                                GoTo Cancel
                            End If
                        End If


                        ' Without a partial reference delivery, each position's process-position
                        ' statistics decide. A position whose ordered quantity still exceeds its
                        ' delivered quantity counts as open.
                        For Each p As BelegPosition In _beleg.Positionen
                            sSql = "SELECT GGBestellt, GGGeliefert, GGBerechnet FROM KHKVKVorgaengePositionen WHERE Mandant =" & _mandant.Id & " AND VorPosID = " & p.VorgangspositionsHandle & ""
                            ds = New GenericRecordset(_mandant.MainDevice)
                            ds.Open(sSql, False)
                            iOrderDetailID = DL.GetInt32("DetailID", "jaldetoWebshopBelegePositionen", "Mandant = " & _mandant.Id & " AND ID = " & iBestellID & " AND Bestellnummer = '" & Replace(p.Artikelnummer, "'", "''") & "' AND AuspraegungID= " & p.AuspraegungsHandle & "")
                            If Not ds.EOF Then
                                ' Each open position sends the mapping for code "3" and sets
                                ' bShipped. With 71360 = 0 the method leaves at the first open
                                ' position; otherwise that position is flagged as not shipped.
                                If CType(ds.Item("GGBestellt"), Decimal) > CType(ds.Item("GGGeliefert"), Decimal) Then
                                    iState1 = GetState("3")
                                    If Not iState1 = State.StateOhne Then
                                        c.UpdateOrderByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), CType(iState1, Int32), True)
                                    End If
                                    ds.Close()
                                    ds = Nothing
                                    bShipped = True
                                    If CType(_mandant.PropertyManager.GetValue(71360), Int32) = 0 Then GoTo Cancel

                                    UpdateString = GetUpdateString(UpdateString, iOrderDetailID, False, i, 1)

                                Else
                                    ' Fully delivered positions are flagged as shipped only when
                                    ' 71360 is -1.
                                    If CType(_mandant.PropertyManager.GetValue(71360), Int32) = -1 Then
                                        UpdateString = GetUpdateString(UpdateString, iOrderDetailID, True, i, 1)
                                    End If

                                End If

                                ' A detail ID is recorded only when a statistics row exists for
                                ' the position. The counter i still advances for positions without
                                ' one.
                                ReDim Preserve iDetailID(i)
                                iDetailID(i) = iOrderDetailID
                            End If
                            If bShipped = False Then
                                ds.Close()
                                ds = Nothing
                            End If
                            i = i + 1
                        Next
                        ' Per-detail flags, including the complement of unlisted details, are sent
                        ' only when 71360 is -1.
                        If CType(_mandant.PropertyManager.GetValue(71360), Int32) = -1 Then

                            If iDetailID(0) > 0 Then
                                For a = 0 To i - 1
                                    If sDetailIDs = "" Then
                                        sDetailIDs = iDetailID(a)
                                    Else
                                        sDetailIDs = sDetailIDs & "," & iDetailID(a)
                                    End If
                                Next

                                sSql2 = "SELECT DetailID FROM jaldetoWebshopBelegePositionen WHERE ID=" & iBestellID & " AND DetailID NOT IN(" & sDetailIDs & ")"

                                ds = New GenericRecordset(_mandant.MainDevice)
                                ds.Open(sSql2, True)
                                Do Until ds.EOF
                                    UpdateStringMain = GetUpdateString("", CType(ds.Item("DetailID"), Integer), False, i, 2)
                                    If UpdateStringMain <> "" Then UpdateString = UpdateString & "," & """" & i & """:" & UpdateStringMain

                                    ds.MoveNext()
                                Loop
                                ds.Close()

                            End If
                            c.SetPosShipped("{""details"":{""detail"":" & UpdateString & "}}", iOrderID, True)
                        End If
                        ' If any position is still open, the code "3" status already sent stands,
                        ' and the method stops.
                        If bShipped Then
                            GoTo Cancel
                        End If
                        ' For a fully delivered document: when code "3" has no mapping, the status
                        ' mapped from the document's Kennzeichen is sent. Otherwise a property row
                        ' from 73010 to 73016 with value 3 in any year decides between sending the
                        ' code "3" mapping and StateKomplettAusgeliefert.
                        iState1 = GetState("3")
                        If iState1 = State.StateOhne Then

                            iState1 = GetState(CType(_beleg.Kennzeichen, String))
                            If Not iState1 = State.StateOhne Then
                                c.UpdateOrderByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), CType(iState1, Int32), True)
                            End If
                        Else

                            Dim sSelect As String = ""
                            sSelect = CType(_mandant.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Wert", "KHKMandanten", "Mandant=" & _mandant.Id & " AND Eigenschaft >= 73010 AND Eigenschaft <= 73016 AND Wert=3")


                            If CType(sSelect, String) <> "" Then
                                iState1 = GetState("3")
                                c.UpdateOrderByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), CType(iState1, Int32), True)
                            Else
                                c.UpdateOrderByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), CType(State.StateKomplettAusgeliefert, Integer), True)
                            End If

                        End If

                    End If
                    ' For document types that count as invoiced, the mapping for code "4" is sent.
                    ' This step is only reached when no earlier section jumped to Cancel.
                    If _beleg.Belegart.GleichgewichtsStatistikBerechnet Then
                        iState1 = GetState("4")
                        If Not iState1 = State.StateOhne Then
                            c.UpdateOrderByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), CType(iState1, Int32), True)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' On failure the last recordset is disposed and the message is logged under the label
            ' "DCM State".
            ds.Dispose()
            ds = Nothing
            If Not IsDebugMode Then
                c.TextinFile("DCM State: " & ex.Message, _Datei)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DCM State")
            End If
        End Try

' Common exit for all early jumps and for the normal end.
Cancel:
        c = Nothing
    End Sub

    ''' <summary>
    ''' Builds one JSON object for an order detail and optionally appends it to an existing list.
    ''' Mode 1 gives {"id":17,"shipped":1} or shipped 0; any other mode gives {"id":17}. With a
    ''' non-empty UpdateString the result is UpdateString followed by ,"i": and the object.
    ''' </summary>
    Public Function GetUpdateString(UpdateString As String, id As Integer, IsShipped As Boolean, i As Integer, iMode As Integer) As String
        Dim iShipped As Integer
        Dim Updatestring2 As String = ""
        Dim dict As New Dictionary(Of String, Integer)
        Dim keyValue() As String
        Dim sbJson As New StringBuilder


        If IsShipped Then
            iShipped = 1
        Else
            iShipped = 0
        End If
        ' Each key has the form name:format. The suffix after the colon selects how the pair is
        ' written below.
        If iMode = 1 Then
            dict.Add("id:2", id)
            dict.Add("shipped:4", iShipped)
        Else
            dict.Add("id:4", id)
        End If

        ' Format 2 writes an unquoted value followed by a comma, and format 4 writes an unquoted
        ' value with no comma. Formats 1 and 3 are the quoted forms and are not used by the keys
        ' added here. The entry with the comma has to be written before the closing entry, so that
        ' the object is well formed.
        For Each s In dict.Keys
            keyValue = Split(s, ":")
            Select Case CType(keyValue(1), Integer)
                Case 1
                    Updatestring2 = sbJson.Append("""" & keyValue(0) & """:""" & dict(s).ToString & """,").ToString
                Case 2
                    Updatestring2 = sbJson.Append("""" & keyValue(0) & """:" & dict(s).ToString & ",").ToString
                Case 3
                    Updatestring2 = sbJson.Append("""" & keyValue(0) & """:""" & dict(s).ToString & """").ToString
                Case 4
                    Updatestring2 = sbJson.Append("""" & keyValue(0) & """:" & dict(s).ToString).ToString
            End Select
        Next
        Updatestring2 = "{" & Updatestring2 & "}"

        ' For example, with UpdateString {"id":5,"shipped":1}, i 1, id 6 and not shipped, the
        ' result is {"id":5,"shipped":1},"1":{"id":6,"shipped":0}.
        If UpdateString <> "" Then
            Updatestring2 = UpdateString & "," & """" & i & """:" & Updatestring2
        End If
        Return Updatestring2

    End Function

    ''' <summary>
    ''' Same builder as GetUpdateString, for serial numbers. Mode 1 writes the id and an attribute
    ''' object that holds the serial text as attribute6, and mode 2 writes only the id. The
    ''' attribute value uses format 4, so its nested object is inserted unquoted.
    ''' </summary>
    Public Function GetUpdateStringSerienNr(UpdateString As String, id As Integer, sSeriennummer As String, i As Integer, iMode As Integer) As String
        Dim Updatestring2 As String = ""
        Dim dict As New Dictionary(Of String, String)
        Dim keyValue() As String
        Dim sbJson As New StringBuilder

        If iMode = 1 Then
            dict.Add("id:2", id)
            dict.Add("attribute:4", "{""attribute6"":""" & sSeriennummer & """}")
        Else
            dict.Add("id:4", id)
        End If

        For Each s In dict.Keys
            keyValue = Split(s, ":")
            Select Case CType(keyValue(1), Integer)
                Case 1
                    Updatestring2 = sbJson.Append("""" & keyValue(0) & """:""" & dict(s).ToString & """,").ToString
                Case 2
                    Updatestring2 = sbJson.Append("""" & keyValue(0) & """:" & dict(s).ToString & ",").ToString
                Case 3
                    Updatestring2 = sbJson.Append("""" & keyValue(0) & """:""" & dict(s).ToString & """").ToString
                Case 4
                    Updatestring2 = sbJson.Append("""" & keyValue(0) & """:" & dict(s).ToString).ToString
            End Select
        Next
        Updatestring2 = "{" & Updatestring2 & "}"

        If UpdateString <> "" Then
            Updatestring2 = UpdateString & "," & """" & i & """:" & Updatestring2
        End If
        Return Updatestring2

    End Function
#End Region

#Region "UpdateTrackingCode"
    ''' <summary>
    ''' Sends the tracking code of a delivered sales document to its shop order. It needs property
    ''' 71101 other than "0", bBestellstatus 1 after Berechtigungen, property 71097 = -1, a positive
    ''' USER_jaldetoWebshopBestellID, and a document type that counts as delivered.
    ''' </summary>
    Public Sub UpdateTrackingCode()

        Dim sTrackingCode As String
        Dim c As New ShopwareConnector.ShopwareConnector
        ' Only in debug mode is an entry message shown; nothing is written to the log file here.
        If IsDebugMode Then
            If Not IsDebugMode Then
                c.TextinFile("Entry UpdateTrackingCode Shopware DCM", _Datei)
            Else
                MsgBox("Entry UpdateTrackingCode Shopware DCM")
            End If
        End If
        ' The context is read before the Try, so a failure in these lines is not caught here and
        ' goes back to Entry.
        _dcmContextBeleg = TryCast(_context, Sagede.OfficeLine.Wawi.BelegEngine.DcmContextBeleg)
        If _dcmContextBeleg IsNot Nothing Then _beleg = _dcmContextBeleg.Beleg
        _mandant = CType(_context, DcmContextEngine).Mandant


        Dim Conn As IGenericConnection = CType(_mandant.MainDevice, GenericDevice).GenericConnection
        Dim DL As New GenericDataLookup(Conn)

        Try
            ' Property 71101 holds the name of the document user property that carries the
            ' tracking code. The value "0" turns the feature off.
            Dim UserProperty As String = CType(_mandant.PropertyManager.GetValue(71101), String)
            If UserProperty = "0" Then
                c = Nothing
                Exit Sub
            End If

            c.InitMandantNET(_mandant, True)

            Dim Seriennummer As String = _mandant.License.SerialNumber
            If Len(Seriennummer) < 9 Then
                Seriennummer = "0" & Seriennummer
            End If

            c.Berechtigungen(Seriennummer, "0")
            If CType(ShopwareConnector.ShopwareConnector.bBestellstatus, Int32) = 1 Then
                c.InitMandantNET(_mandant, True)
                If CType(_mandant.PropertyManager.GetValue(71097), Int32) = -1 Then
                    If CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32) > 0 Then

                        If _beleg.Belegart.GleichgewichtsStatistikGeliefert Then
                            ' The tracking code is read from the user property named by 71101 and
                            ' sent against the local order ID.
                            sTrackingCode = CType(_beleg.UserProperty(UserProperty), String)
                            c.UpdateOrderTrackingCodeByOrderNumber(CType(_beleg.UserProperty("USER_jaldetoWebshopBestellID"), Int32), sTrackingCode, True)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If Not IsDebugMode Then
                c.TextinFile("DCM TrackingCode: " & ex.Message, _Datei)
            Else
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "DCM TrackingCode")
            End If

        End Try
        c = Nothing
    End Sub
#End Region

#Region "GetState"
    ''' <summary>
    ''' Maps a status code to the State configured for it. The code is compared with the values of
    ''' client properties 73010 to 73016 in year 0, and the highest matching property wins. For
    ''' example, if 73012 and 73015 both hold the code, 73015 gives StateTeilweiseAusgeliefert.
    ''' </summary>
    Public Function GetState(Wert As String) As State
        ' Apostrophes in the code are doubled. The DESC order makes the first row the highest
        ' matching property number.
        Dim sSql As String = "SELECT Wert, Eigenschaft FROM KHKMandanten WHERE Mandant =" & _mandant.Id & " AND Jahr=0 AND Eigenschaft >= 73010 AND Eigenschaft <= 73016 AND Wert = '" & Replace(Wert, "'", "''") & "'  ORDER BY Eigenschaft DESC"

        Dim rec As IGenericRecordset = New GenericRecordset(_mandant.MainDevice)
        rec.Open(sSql, True)
        If Not rec.EOF Then

            Dim sEigenschaft As String = CType(rec.Item("Eigenschaft"), String)
            Select Case sEigenschaft
                Case "73010"
                    rec.Close()
                    Return State.StateInBearbeitung
                Case "73011"
                    rec.Close()
                    Return State.StateKomplettAbgeschlossen
                Case "73012"
                    rec.Close()
                    Return State.StateTeilweiseAbgeschlossen
                Case "73013"
                    rec.Close()
                    Return State.StateStorniert
                Case "73014"
                    rec.Close()
                    Return State.StateLieferBereit
                Case "73015"
                    rec.Close()
                    Return State.StateTeilweiseAusgeliefert
                Case "73016"
                    rec.Close()
                    Return State.StateKomplettAusgeliefert
            End Select
        End If
        rec.Close()
        ' No matching row, or a property number outside the cases above, gives StateOhne.
        Return State.StateOhne
    End Function
#End Region

End Class
