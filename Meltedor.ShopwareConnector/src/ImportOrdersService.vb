' Imports open webshop orders over HTTP, then optionally builds VWA sales documents from stored
' webshop records and deletes VWA documents that another document type has superseded.
' IReadOrdersService drives the run. It gets credentials and fills the module-level OrderIDs
' through ImportOrders.ReadOpenOrders. Each order is downloaded as JSON, converted to XML for
' ImportOrders.ImportOrder2, and its state is reported back through UpdateOrders.IUpdateOrderByID
' using GetState. When mandant properties 71136 and 71137 allow it, CreateVorbeleg runs, counts
' are logged and the deletion pass follows. Errors and counts go to the jaldetoWebshopServiceLog
' tables or to the service log files, chosen by bSQLLog.
Option Strict Off
Option Explicit On
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Xml
Imports System.Web
Imports Newtonsoft.Json
Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports OLSysIInterop81
Imports Sagede.OfficeLine.Wawi.Tools
Imports Sagede.OfficeLine.Wawi.LagerEngine
Imports Sagede.OfficeLine.Engine
Module ImportOrdersService
    ''' <summary>
    ''' IReadOrdersService declares its own local i, which hides this field inside that method.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' Holds the order IDs for one run. IReadOrdersService resets it to a single Nothing slot
    ''' before ReadOpenOrders, and the import loop skips entries that are still Nothing.
    ''' </summary>
    Private OrderIDs() As String


    ''' <summary>
    ''' Through GetState, values 1 to 7 match mandant properties 73010 to 73016 in order. StateOhne
    ''' (10) means no property matched, and it suppresses the status update to the shop.
    ''' </summary>
    Enum State
        StateInBearbeitung = &H1
        StateKomplettAbgeschlossen = 2
        StateTeilweiseAbgeschlossen = 3
        StateStorniert = 4
        StateLieferBereit = 5
        StateTeilweiseAusgeliefert = 6
        StateKomplettAusgeliefert = 7
        StateOhne = 10
    End Enum
    Private Function GetState(Wert As String) As State
        Dim sSQL As String
        ' Finds which of the year-0 properties 73010 to 73016 holds the given Wert. With several
        ' matches, the DESC order puts the highest number first: if 73012 and 73014 both hold '1',
        ' the result is StateLieferBereit. Quotes in Wert are doubled, so O'Neil is sent as
        ' O''Neil.
        sSQL = $"SELECT Wert, Eigenschaft FROM KHKMandanten WHERE Mandant ={_mandant.Id} AND Jahr=0 AND Eigenschaft >= 73010 AND Eigenschaft <= 73016 AND Wert = '{Replace(Wert, "'", "''")}'  ORDER BY Eigenschaft DESC"
        Dim RS As Sagede.OfficeLine.Data.GenericRecordset = New Sagede.OfficeLine.Data.GenericRecordset(_mandant.MainDevice)
        RS.Open(sSQL)
        ' Only the first row is read. An empty result skips the Select and returns StateOhne.
        If Not RS.EOF Then
            Select Case ConversionHelper.ToString(RS("Eigenschaft"))
                Case "73010"
                    ' Each Case closes the recordset itself because Return leaves before the Close
                    ' further down.
                    Call RS.Close()
                    Return State.StateInBearbeitung
                Case "73011"
                    Call RS.Close()
                    Return State.StateKomplettAbgeschlossen
                Case "73012"
                    Call RS.Close()
                    Return State.StateTeilweiseAbgeschlossen
                Case "73013"
                    Call RS.Close()
                    Return State.StateStorniert
                Case "73014"
                    Call RS.Close()
                    Return State.StateLieferBereit
                Case "73015"
                    Call RS.Close()
                    Return State.StateTeilweiseAusgeliefert
                Case "73016"
                    Call RS.Close()
                    Return State.StateKomplettAusgeliefert
            End Select
        End If
        ' Reached when no row matched, or when the property number fell outside the Case list.
        RS.Close()
        Return State.StateOhne
    End Function

    ''' <summary>
    ''' Imports every open shop order, reports its state back, then optionally builds pre-documents
    ''' and deletes replaced request documents. The counts and errors go to jaldetoWebshopServiceLog or
    ''' the log file, depending on bSQLLog.
    ''' </summary>
    Public Sub IReadOrdersService()
        ' A single WebClient serves every order download in the loop.
        Dim objWebClient As New WebClient
        Dim strURL As String
        Dim strSection As String
        Dim strCredentials As String
        Dim strContent As String
        Dim orderState As State
        Dim i As Integer = 0
        Dim n As Integer = 0
        Dim iVorbelege As Integer = 0
        Dim iGeloescht As Integer = 0
        Dim sSQL As String
        Dim tmpWert As String = ""

        Dim rs As GenericRecordset
        Dim belegZweitbeleg As Beleg
        Dim con As IGenericConnection = _mandant.MainDevice.GenericConnection
        Dim lookup As New GenericDataLookup(con)

        ' An empty credential string ends the run before anything is downloaded or logged.
        strCredentials = GetCredentials()
        If strCredentials = "" Then Exit Sub

        ReDim OrderIDs(0)

        Try
            Call ImportOrders.ReadOpenOrders(strCredentials, OrderIDs, True)
            ' Walks every slot of OrderIDs. Nothing entries still advance i, so a gap never stalls
            ' the loop.
            While Not i = OrderIDs.Length
                If Not OrderIDs(i) Is Nothing Then
                    strSection = "orders/" & OrderIDs(i)
                    ' strCredentials is used as the URL prefix. For order ID 1234, the request is
                    ' that prefix followed by &mode=8&section=orders/1234.
                    strURL = strCredentials & "&mode=8&section=" & strSection
                    ' DownloadString throws on network or HTTP errors. The inner Catch logs that
                    ' order and the loop moves on to the next ID.
                    strContent = objWebClient.DownloadString(strURL)
                    Dim xmlOrder As New XmlDocument
                    Dim xmlRoot As XmlElement = xmlOrder.CreateElement("RootNode")
                    Try
                        ' The JSON is wrapped under RootNode because ImportOrder2 reads the
                        ' order as XML.
                        xmlOrder = JsonConvert.DeserializeXmlNode(strContent, "RootNode")
                        ' The status update is attempted only when ImportOrder2 reports success
                        ' for this order.
                        If ImportOrders.ImportOrder2(True, xmlOrder) Then
                            ' With Option Strict Off, the integer 1 is converted to the string
                            ' "1". The state is therefore whichever property in 73010 to 73016
                            ' holds the value 1.
                            orderState = GetState(1)
                            ' CInt needs a numeric order ID; a non-numeric one throws here after
                            ' the import and is caught and logged below, so n is not counted.
                            If Not orderState = State.StateOhne Then Call UpdateOrders.IUpdateOrderByID(CInt(OrderIDs(i)), orderState)
                        End If
                        ' Adds a 100 ms pause after each order that got this far; fifty orders
                        ' cost at least five seconds of sleeping.
                        Threading.Thread.Sleep(100)
                        ' n counts orders that got through without an exception, including those
                        ' where ImportOrder2 returned False.
                        n += 1
                    Catch ex As Exception
                        If bSQLLog = True Then
                            ' This insert passes the time and message as parameters. The other log
                            ' inserts in this module build the SQL text and double the quotes
                            ' instead.
                            ExecuteSQL("INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen',@p0,@p1)", Now, ex.Message)
                        Else
                            WriteServiceLog(sPathServiceLog, "Bestellungen", ex.Message)
                        End If
                    End Try
                End If
                i += 1
            End While
            ' -1 is the integer value of True in VB. Both a true 71136 and a non-empty account in
            ' 71137 are required, because CreateVorbeleg assigns 71137 as the document account.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71136)) = -1 And ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71137)) <> "" Then Call CreateVorbeleg(iVorbelege)

        Catch ex As Exception
            ' An exception here ends the order loop, so the remaining IDs are not imported. The
            ' counts gathered so far are still logged below.
            If bSQLLog = True Then
                sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now & "','" & Replace(ex.Message, "'", "''") & "')"
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
            Else
                WriteServiceLog(sPathServiceLog, "Bestellungen", ex.Message)
            End If
        End Try

        Try
            If bSQLLog = True Then
                ' n is logged even when the outer Try failed part-way.
                sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES('Bestellungen','" & Now & "','Anzahl importierte Bestellungen: " & n & "')"
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
            Else
                WriteServiceLog(sPathServiceLog, "Bestellungen", "Anzahl importierte Bestellungen: " & n)
            End If
            ' Same condition as before the CreateVorbeleg call. If an exception stopped the run
            ' before that call, iVorbelege is still 0 when it is logged here.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71136)) = -1 And ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71137)) <> "" Then
                If bSQLLog = True Then
                    sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES('Bestellungen','" & Now & "','Anzahl Vorbelege Bestellungen: " & iVorbelege & "')"
                    _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
                Else
                    WriteServiceLog(sPathServiceLog, "Bestellungen", "Anzahl Vorbelege Bestellungen: " & iVorbelege)
                End If
                'Vorbelege löschen
                Try
                    ' Reads the document code (Kennzeichen) of the sales document type with
                    ' Erfassungsart 4000 whose name is stored in property 71126. It joins VVA, VSL
                    ' and VSD in the list below.
                    tmpWert = ConversionHelper.ToString(lookup.GetString("Kennzeichen", "KHKVKBelegarten", "Erfassungsart=4000 AND Bezeichnung='" & Replace(ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71126)), "'", "''") & "'"))
                    ' Selects the VWA documents of this mandant whose webshop order ID also
                    ' appears on a document with one of the listed codes. Those VWA pre-documents
                    ' are the ones deleted below.
                    sSQL = "SELECT BelID FROM KHKVKBelege WHERE USER_jaldetoWebshopBestellID IN (SELECT USER_jaldetoWebshopBestellID FROM KHKVKBelege WHERE Belegkennzeichen IN ('VVA','VSL','VSD','" & Replace(tmpWert, "'", "''") & "') AND USER_jaldetoWebshopBestellID IS NOT NULL AND Mandant=" & _mandant.Id & ") AND Belegkennzeichen='VWA' AND Mandant=" & _mandant.Id & "GROUP BY BelID"
                    rs = New GenericRecordset(_mandant.MainDevice)
                    rs.Open(sSQL, False)
                    ' The deletion count is logged only when at least one such VWA document was
                    ' found.
                    If Not rs.EOF Then
                        While Not rs.EOF
                            ' A fresh Beleg is loaded for each BelID, so a failed Delete leaves no
                            ' state behind for the next row.
                            belegZweitbeleg = New Beleg(_mandant, Erfassungsart.ID_Auftrag)
                            belegZweitbeleg.Load(ConversionHelper.ToInt32(rs("BelID")))
                            ' Only the first error of a failed Delete is logged, and the loop
                            ' continues with the next document.
                            If Not belegZweitbeleg.Delete() Then
                                If bSQLLog Then
                                    sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES('Bestellungen','" & Now & "','" & Replace(belegZweitbeleg.Errors(0).Description, "'", "''") & "')"
                                    _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    WriteServiceLog(sPathServiceLog, "Bestellungen", belegZweitbeleg.Errors(0).Description) : End If
                            Else
                                ' iGeloescht counts successful deletions and is logged as the
                                ' number deleted.
                                iGeloescht += 1
                            End If
                            rs.MoveNext()
                        End While
                        belegZweitbeleg = Nothing
                        If bSQLLog Then
                            sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES('Bestellungen','" & Now & "','Anzahl gelöschte Vorbelege: " & iGeloescht & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
                        Else
                            WriteServiceLog(sPathServiceLog, "Bestellungen", "Anzahl gelöschte Vorbelege: " & iGeloescht)
                        End If
                    End If
                Catch ex As Exception
                    If bSQLLog = True Then
                        sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES('Bestellungen','" & Now & "','" & Replace(ex.Message, "'", "''") & "')"
                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
                    Else
                        WriteServiceLog(sPathServiceLog, "Bestellungen", ex.Message)
                    End If
                End Try
                ' Closes the recordset after the inner Try, whether the deletions succeeded or
                ' were cut short by an exception.
                rs.Close()
                rs = Nothing
            End If
        Catch ex As Exception
            ' Catches failures in the count logging and in the closing of the deletion recordset.
            rs = Nothing
            If bSQLLog = True Then
                sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now & "','" & Replace(ex.Message, "'", "''") & "')"
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
            Else
                WriteServiceLog(sPathServiceLog, "Bestellungen", ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Erzeugen der Vorbelege der Angebotstypen erzeugt ueber Webshop
    ''' </summary>
    Private Sub CreateVorbeleg(ByRef iAnzahl As Integer)
        Dim RS As GenericRecordset
        Dim RSDetail As GenericRecordset
        Dim sSQL As String
        Dim con As IGenericConnection = _mandant.MainDevice.GenericConnection
        Dim lookup As New GenericDataLookup(con)
        Dim beleg As Beleg
        Dim Position As BelegPosition
        Dim sArtikelnummer As String
        Dim iAuspraegungID As Integer
        Dim sNummer As String
        Dim sLand As String
        Dim bSave As Boolean
        Dim iCount As Integer = 0
        ' Set from the number of pending webshop records and counted down once per processed
        ' record.
        Dim iNext As Integer = -1
        ' Order IDs whose document failed Validate or Save in this run. Such orders still lack a
        ' document, so they would otherwise reappear first on every re-query.
        Dim lFehlerIDs As New List(Of Integer)
        Dim curWaehrung As _Waehrung

        Try
            ' Pending records are those of this mandant with Erzeugt=0 and no sales document
            ' carrying their ID in USER_jaldetoWebshopBestellID.
            sSQL = "SELECT * FROM jaldetoWebshopBelege SB WHERE SB.Mandant=" & _mandant.Id & " AND SB.Erzeugt=0 AND (SELECT COUNT(BelID) FROM KHKVKBelege WHERE USER_jaldetoWebshopBestellID=SB.ID)=0"
            RS = New GenericRecordset(_mandant.MainDevice)
            RS.Open(sSQL, False)
            ' Trace with pending orders A, B and C, where B fails validation. iNext starts at 3.
            ' Pass 1 saves A and iNext becomes 2. Pass 2 re-reads B and C, B fails and is listed,
            ' and iNext becomes 1. Pass 3 skips B, saves C and iNext becomes 0.
            iNext = RS.RecordCount
            ' A nonzero iNext counts as True, so the loop runs while iNext is not zero. iNext drops
            ' once for each order processed in this run.
            While (iNext)
                ' The set is read again each time because a saved document carries
                ' USER_jaldetoWebshopBestellID, which removes its order from the result. The first row
                ' is then always the next order to process.
                If iCount > 0 Then
                    sSQL = "SELECT * FROM jaldetoWebshopBelege SB WHERE SB.Mandant=" & _mandant.Id & " AND SB.Erzeugt=0 AND (SELECT COUNT(BelID) FROM KHKVKBelege WHERE USER_jaldetoWebshopBestellID=SB.ID)=0"
                    RS = New GenericRecordset(_mandant.MainDevice)
                    RS.Open(sSQL, False)
                    ' Orders that failed in this run are still in the result and are passed over.
                    While Not RS.EOF AndAlso lFehlerIDs.Contains(ConversionHelper.ToInt32(RS("ID")))
                        RS.MoveNext()
                    End While
                    ' Every remaining row belongs to a failed order, so the loop ends through
                    ' schluss, which closes this recordset.
                    If RS.EOF Then GoTo schluss
                End If
                beleg = New Beleg(_mandant, Erfassungsart.ID_Auftrag)

                ' The document is dated today and booked in the current year.
                beleg.Initialize("VWA", Now.Date, Now.Year)
                beleg.Bearbeiter = ConversionHelper.ToString(_mandant.Benutzer.Name)
                ' Property 71137 supplies the customer account, the one IReadOrdersService checks
                ' is non-empty.
                beleg.SetKonto(_mandant.PropertyManager.GetValue(71137), False)

                'Wenn Rechnungssystem
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71055)) = 0 Then
                    'Belegadresse
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71041)) = -1 Then
                        beleg.A0Anrede = ConversionHelper.ToString(RS("Anrede"))
                    End If
                    If ConversionHelper.ToString(RS("Firma")) = "" Then
                        ' Property 71131 sets the name order. For Vorname Anna and Nachname Berg,
                        ' 0 gives "Anna Berg" and any other value gives "Berg Anna".
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71131)) = 0 Then
                            beleg.A0Name1 = ConversionHelper.ToString(RS("Vorname")) & " " & ConversionHelper.ToString(RS("Nachname"))
                        Else
                            beleg.A0Name1 = ConversionHelper.ToString(RS("Nachname")) & " " & ConversionHelper.ToString(RS("Vorname"))
                        End If
                    Else
                        beleg.A0Name1 = ConversionHelper.ToString(RS("Firma"))
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71131)) = 0 Then
                            beleg.A0Name2 = ConversionHelper.ToString(RS("Vorname")) & " " & ConversionHelper.ToString(RS("Nachname"))
                        Else
                            beleg.A0Name2 = ConversionHelper.ToString(RS("Nachname")) & " " & ConversionHelper.ToString(RS("Vorname"))
                        End If
                    End If
                    beleg.A0Ort = ConversionHelper.ToString(RS("Ort"))
                    beleg.A0Postleitzahl = ConversionHelper.ToString(RS("PLZ"))
                    beleg.A0Strasse = ConversionHelper.ToString(RS("Strasse"))
                End If


                'Wenn Lieferrung
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71056)) = 0 Then
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71041)) = -1 Then
                        beleg.A1Anrede = ConversionHelper.ToString(RS("LAnrede"))
                    End If
                    ' The delivery address follows the same rules as the billing address, using
                    ' the columns prefixed with l.
                    If ConversionHelper.ToString(RS("lFirma")) = "" Then
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71131)) = 0 Then
                            beleg.A1Name1 = ConversionHelper.ToString(RS("lVorname")) & " " & ConversionHelper.ToString(RS("lNachname"))
                        Else
                            beleg.A1Name1 = ConversionHelper.ToString(RS("lNachname")) & " " & ConversionHelper.ToString(RS("lVorname"))
                        End If
                    Else
                        beleg.A1Name1 = ConversionHelper.ToString(RS("lFirma"))
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71131)) = 0 Then
                            beleg.A1Name2 = ConversionHelper.ToString(RS("lVorname")) & " " & ConversionHelper.ToString(RS("lNachname"))
                        Else
                            beleg.A1Name2 = ConversionHelper.ToString(RS("lNachname")) & " " & ConversionHelper.ToString(RS("lVorname"))
                        End If
                    End If
                    beleg.A1Ort = ConversionHelper.ToString(RS("lOrt"))
                    beleg.A1Postleitzahl = ConversionHelper.ToString(RS("lPLZ"))
                    beleg.A1Strasse = ConversionHelper.ToString(RS("lStrasse"))
                    'country id in country konvertieren
                    sLand = ConversionHelper.ToString(RS("lLand"))
                    ' The shop's country name is looked up by its description in KHKGruppen. A
                    ' name with no match leaves A1Land as the document set it.
                    sLand = ConversionHelper.ToString(lookup.GetString("Gruppe", "KHKGruppen", "Bezeichnung ='" & Replace(sLand, "'", "''") & "'"))
                    If sLand = "" Then
                    Else
                        beleg.A1Land = sLand
                    End If
                End If

                ' Both address additions are set regardless of the 71055 and 71056 switches.
                beleg.A0Zusatz = ConversionHelper.ToString(RS("AdressZusatz1"))
                beleg.A1Zusatz = ConversionHelper.ToString(RS("lAdressZusatz1"))

                ' This user property links the document to its webshop record. Once the document
                ' is saved, the record drops out of the pending query.
                beleg.UserProperty("USER_jaldetoWebshopBestellID") = ConversionHelper.ToInt32(RS("ID"))
                ' Positions are matched to their order through the same ID column.
                sSQL = "SELECT * FROM jaldetoWebshopBelegePositionen WHERE ID = '" & ConversionHelper.ToInt32(RS("ID")) & "' AND Mandant=" & _mandant.Id & ""
                RSDetail = New GenericRecordset(_mandant.MainDevice)
                RSDetail.Open(sSQL)
                While Not RSDetail.EOF
                    Position = New BelegPosition(beleg)
                    Position.Initialize(Positionstyp.Artikel)
                    sArtikelnummer = ConversionHelper.ToString(RSDetail("Bestellnummer"))
                    ' When 71113 is not "0", its value names a user-defined position field. That
                    ' field receives the part of ordernumber after the article number, with dots
                    ' removed: Bestellnummer A100 and ordernumber A100.25 give 25.
                    If ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71113)) = "0" Then
                        sArtikelnummer = ConversionHelper.ToString(RSDetail("Bestellnummer"))
                    Else
                        If ConversionHelper.ToString(RSDetail("ordernumber")) <> "" Then
                            sNummer = Mid(RSDetail("ordernumber"), Len(sArtikelnummer) + 1)
                            Position.UserDefinedProperty(ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71113))) = Replace(sNummer, ".", "")
                        End If
                    End If
                    iAuspraegungID = ConversionHelper.ToInt32(RSDetail("AuspraegungID"))
                    position.SetArtikel(sArtikelnummer, iAuspraegungID)
                    ' The VK conversion factor is read through GetInt32, so the base quantity is
                    ' always a whole number.
                    position.MengeBasis = ConversionHelper.ToInt32(lookup.GetInt32("UmrechnungsfaktorVK", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikelnummer, "'", "''") & "'"))

                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71129)) = 0 Then
                        Position.Menge = ConversionHelper.ToDecimal(RSDetail("Menge"))
                    Else
                        ' The dot in Attribute3 is swapped for a comma before conversion, so "2.5"
                        ' becomes "2,5". A result of zero or less falls back to the Menge column.
                        If ConversionHelper.ToDecimal(Replace(RSDetail("Attribute3"), ".", ",")) > 0 Then
                            Position.Menge = ConversionHelper.ToDecimal(Replace(RSDetail("Attribute3"), ".", ","))
                        Else
                            Position.Menge = ConversionHelper.ToDecimal(RSDetail("Menge"))
                        End If
                    End If


                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71144)) = -1 Then
                        Dim temp As Decimal
                        temp = ConversionHelper.ToDecimal(lookup.GetDecimal("UmrechnungsfaktorGP", "KHKArtikel", "Mandant = " & _mandant.Id & " AND Artikelnummer = '" & Replace(Position.Artikelnummer, "'", "''") & "'"))
                        ' A positive UmrechnungsfaktorGP scales the quantity: Menge 3 with factor
                        ' 0.5 gives 1.5. A zero or missing factor leaves the quantity unchanged.
                        If temp > 0 Then
                            Position.Menge = Position.Menge * temp
                        End If
                    End If


                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71040)) = 0 Then
                        position.Einzelpreis = ConversionHelper.ToDecimal(RSDetail("preis"))


                        ' A price in the currency held in property 21 is kept. Any other document
                        ' currency is converted with a conversion from that currency to EUR for
                        ' the document's period.
                        If beleg.Wkz = ConversionHelper.ToString(_mandant.PropertyManager.GetValue(21)) Then
                            position.Einzelpreis = ConversionHelper.ToDecimal(position.Einzelpreis)
                        Else
                            Dim objUmrechnung As WaehrungUmrechnung
                            objUmrechnung = _mandant.WaehrungsManager.CreateUmrechnung(beleg.Wkz, "EUR", beleg.Periode)
                            position.Einzelpreis = objUmrechnung.Calculate(position.Einzelpreis)
                        End If
                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71040)) = 1 Then
                        ' With 71040 = 1, the shop price is ignored and the article price is
                        ' fetched instead. Other values leave the price to SetArtikel.
                        position.RefreshArtikelpreis()
                    End If
                    ' A true 71073 zeroes both the percentage and the amount discount on every
                    ' position.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71073)) = -1 Then
                        position.Rabatt = 0
                        position.RabattBetrag = 0
                    End If


                    beleg.Positionen.Add(Position)
                    RSDetail.MoveNext()
                End While
                ' Renumbers the positions after all have been added.
                beleg.Renumber()
                If _mandant.WaehrungsManager.IsFremdwaehrung(beleg.Wkz, -1) Then
                    curWaehrung = _mandant.WaehrungsManager.GetWaehrung(beleg.Wkz)
                    ' For a foreign currency, the document gets that currency's daily rate for its
                    ' period.
                    beleg.Fremdwaehrungskurs = curWaehrung.Kurs(_mandant.Id, beleg.Periode, WaehrungEnums.olCurrTageskurs)
                End If
                RSDetail.Close()
                ' Both recordsets are closed before saving. The next pass re-queries so that a
                ' saved order no longer appears.
                RS.Close()
                bSave = beleg.Validate()
                If bSave = True Then
                    bSave = beleg.Save(True)
                    If bSave = True Then
                        ' iAnzahl is ByRef, so each saved document raises the caller's iVorbelege.
                        iAnzahl = iAnzahl + 1
                        If bSQLLog = True Then
                            ' Each saved document is logged to the detail log as "order ID |
                            ' formatted document number | handle".
                            sSQL = "INSERT INTO jaldetoWebshopServiceLogDetail(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now & "','" & ReplaceHochkomma(beleg.UserProperty("USER_jaldetoWebshopBestellID") & " | " & beleg.BelegnummerFormatiert & " | " & beleg.Handle) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
                        Else
                            WriteServiceLog(sPathServiceLogDetail, "Bestellungen", ReplaceHochkomma(beleg.UserProperty("USER_jaldetoWebshopBestellID") & " | " & beleg.BelegnummerFormatiert & " | " & beleg.Handle))
                        End If
                    Else
                        'Fehler bei Abspeichern
                        If bSQLLog = True Then
                            sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now & "','" & Replace(beleg.Errors(0).Description, "'", "''") & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
                        Else
                            WriteServiceLog(sPathServiceLog, "Bestellungen", beleg.Errors(0).Description)
                        End If
                    End If
                    ' iNext falls whether or not saving worked, so each pending record gets at
                    ' most one attempt per run.
                    iNext -= 1
                Else
                    'Beleg ist nicht fehlerfrei
                    If bSQLLog = True Then
                        sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now & "','" & Replace(beleg.Errors(0).Description, "'", "''") & "')"
                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
                    Else
                        WriteServiceLog(sPathServiceLog, "Bestellungen", beleg.Errors(0).Description)
                    End If
                    iNext -= 1
                End If
                ' Covers both a failed Validate and a failed Save, because bSave holds whichever
                ' result came last.
                If Not bSave Then lFehlerIDs.Add(ConversionHelper.ToInt32(beleg.UserProperty("USER_jaldetoWebshopBestellID")))
                iCount += 1
            End While
            ' Leaves before the schluss label, which is reached only through the GoTo.
            Exit Sub
schluss:
            RS.Close()
        Catch ex As Exception
            If bSQLLog = True Then
                sSQL = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Bestellungen','" & Now & "','" & Replace(ex.Message, "'", "''") & "')"
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
            Else
                WriteServiceLog(sPathServiceLog, "Bestellungen", ex.Message)
            End If
            ' VB names are case-insensitive, so these clear the RS and RSDetail variables declared
            ' above.
            rs = Nothing
            rsDetail = Nothing
        End Try
    End Sub


End Module
