' Sends the stock of one article variant to a Shopware shop as a single HTTP GET request and keeps
' the local visibility flag in step with it. IUpdateInstockDCM reads the variant row and looks up
' the article's ShopwareID. It fills the module field sLager, gets the stock from InstockVarDCM,
' then uses the mandant properties 71135 and 71138 to choose which JSON payload to append to the
' credentials URL. In some modes it first writes IstSichtbar into jaldetoWebshopArtikel. SqlText
' quotes every text value placed into the SQL strings.
Imports System.Globalization
Imports System.Net
Imports OLSysTool81
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Interop
Imports Sagede.OfficeLine.Wawi.LagerEngine.BasicFunctions
Imports Sagede.OfficeLine.Wawi.Tools
Imports jaldeto.Shopware81

''' <summary>
''' sLager is module-level state and is overwritten on every call, just before InstockVarDCM
''' receives it as a parameter, so concurrent calls would share it.
''' </summary>
Module UpdateInstockDCM

    ' nur in App 81

    Dim sLager As String

    ''' <summary>
    ''' Update Instock Shopware (oder ohne dtAppDate wegen Ausreißer) - DCM
    ''' </summary>
    Public Sub IUpdateInstockDCM(ByVal iWebshopID As Integer, ByVal sArtikelnummer As String, ByVal iAuspraegungID As Integer, ByVal bVar As Boolean)
        ' Does work only when bVar is True and a variant row exists for the article number and
        ' AuspraegungID; otherwise it releases its objects and returns without sending anything.
        Dim InStock As Decimal
        Dim sql As String = Nothing
        Dim rs As IGenericRecordset = Nothing
        Dim wc As New WebClient
        Dim url As String = Nothing
        Dim sResponse As String
        Dim credentials As String
        Dim shopwareID As Integer
        Dim sqlUpdate As String

        ' An empty credentials string ends the call before any database access; otherwise it is
        ' the URL prefix, so every parameter below is appended with "&".
        credentials = GetCredentials()
        If credentials = "" Then wc.Dispose() : Exit Sub

        Dim conn As IGenericConnection
        conn = _mandant.MainDevice.GenericConnection
        Dim lookup As GenericDataLookup
        lookup = New GenericDataLookup(conn)
        Dim BasicFunctions As New BasicFunctions
        Dim DateFunctions As New DateFunctions

        If bVar = True Then
            ' Overwrites the shared iAppDateKW with the week number of dtAppDate. InstockVarDCM
            ' reads it when no day offset is configured.
            iAppDateKW = DateFunctions.glDate2Week(dtAppDate)
            ' The join to KHKArtikel supplies UmrechnungsfaktorGP, which InstockVarDCM divides by;
            ' all four selected columns are read from rs later.
            sql = "SELECT KHKArtikelVarianten.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, KHKArtikelVarianten.Lagerbestand, KHKArtikelVarianten.AuspraegungID FROM KHKArtikelVarianten INNER JOIN KHKArtikel ON KHKArtikel.Mandant=KHKArtikelVarianten.Mandant AND KHKArtikel.Artikelnummer=KHKArtikelVarianten.Artikelnummer WHERE KHKArtikelVarianten.Mandant=" & _mandant.Id & " AND KHKArtikelVarianten.Artikelnummer='" & SqlText(sArtikelnummer) & "' AND KHKArtikelVarianten.AuspraegungID=" & iAuspraegungID & ""
            rs = New GenericRecordset(_mandant.MainDevice)
            rs.Open(sql, False)
            If rs.EOF = False Then

                ' The ShopwareID is stored per article, not per variant; it becomes the
                ' id=articles/<id> part of the request, and the variant is picked by number inside
                ' the JSON.
                shopwareID = ConversionHelper.ToInt32(lookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "'"))

                ' A value of "0" means the variant's Lagerbestand column is used; any other value
                ' is placed as-is inside PlatzID IN (...), so it must be a comma-separated list of
                ' place IDs.
                sLager = ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71130))

                InStock = InstockVarDCM(rs, sLager)

                Dim dtAvailableFrom As Date
                Dim iAvailableFromKW As Integer
                ' A non-zero 71146 is a day offset from dtAppDate. For example, 7 days from a
                ' Monday gives the following Monday, whose week number comes from the
                ' FirstFullWeek/Monday rule.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 Then
                    dtAvailableFrom = dtAppDate
                    iAvailableFromKW = iAppDateKW
                Else
                    dtAvailableFrom = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                    iAvailableFromKW = CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtAvailableFrom, CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                End If

                ' Both branches of this test build identical requests, so a change to one mode
                ' must be repeated in the other.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                    ' 71138 chooses the visibility mode. 0 sends only the stock. -1 sets active by
                    ' stock. -2 sets active by stock only for clearance articles. For any other
                    ' value url stays Nothing, the call below fails, and nothing is sent.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                        'Standard
                        url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """}]}"
                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                        'Normal (Instock = 0 >> Inactive)
                        If InStock > 0 Then
                            ' The variant number sent is Artikelnummer & "_" & AuspraegungID, e.g.
                            ' "A100" with ID 3 gives "A100_3". InStock is turned into text using
                            ' the current culture, so 2.5 becomes "2,5" under a German culture,
                            ' inside JSON quotes.
                            url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """,""active"":1}]}"

                            'Sichtbar? setzen
                            sqlUpdate = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString((rs.Item("Artikelnummer")))) & "'"
                            ' The WHERE clause has no AuspraegungID, so every row for the article
                            ' in this webshop is marked visible. This runs before the web call, so
                            ' the flag changes even if the request then fails.
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdate)
                        Else
                            ' Zero or negative stock sends active 0, so the variant is hidden in
                            ' the shop.
                            url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """,""active"":0}]}"

                            'Sichtbar? setzen
                            sqlUpdate = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString((rs.Item("Artikelnummer")))) & "'"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdate)
                        End If

                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                        'Nur Abverkauf (Instock = 0 >> Inactive)
                        If LookupAbverkauf(rs.Item("Artikelnummer"), iWebshopID) = True Then
                            'Abverkauf
                            If InStock > 0 Then
                                ' Clearance articles follow the same stock-based active rule as
                                ' mode -1; for other articles only the stock is sent and
                                ' IstSichtbar is left unchanged.
                                url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """,""active"":1}]}"

                                'Sichtbar? setzen
                                sqlUpdate = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString((rs.Item("Artikelnummer")))) & "'"
                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdate)
                            Else
                                url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """,""active"":0}]}"

                                'Sichtbar? setzen
                                sqlUpdate = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString((rs.Item("Artikelnummer")))) & "'"
                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdate)
                            End If
                        Else
                            'Lagerbestandsabhängig
                            url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """}]}"
                        End If
                    End If


                Else
                    ' Same mapping as above: 0 sends stock only, -1 switches active by stock, and
                    ' -2 does so only for clearance articles.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                        'Standard
                        url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """}]}"
                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                        'Normal (Instock = 0 >> Inactive)
                        If InStock > 0 Then
                            url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """,""active"":1}]}"

                            'Sichtbar? setzen
                            sqlUpdate = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString((rs.Item("Artikelnummer")))) & "'"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdate)
                        Else
                            url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """,""active"":0}]}"

                            'Sichtbar? setzen
                            sqlUpdate = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString((rs.Item("Artikelnummer")))) & "'"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdate)
                        End If

                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                        'Nur Abverkauf (Instock = 0 >> Inactive)
                        If LookupAbverkauf(rs.Item("Artikelnummer"), iWebshopID) = True Then
                            'Abverkauf
                            If InStock > 0 Then
                                url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """,""active"":1}]}"

                                'Sichtbar? setzen
                                sqlUpdate = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString((rs.Item("Artikelnummer")))) & "'"
                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdate)
                            Else
                                url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """,""active"":0}]}"

                                'Sichtbar? setzen
                                sqlUpdate = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString((rs.Item("Artikelnummer")))) & "'"
                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdate)
                            End If
                        Else
                            'Lagerbestandsabhängig
                            url = credentials & "&mode=15&id=articles/" & shopwareID & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString((rs.Item("Artikelnummer"))) & "_" & ConversionHelper.ToString((rs.Item("AuspraegungID"))) & """,""instock"":""" & InStock & """}]}"
                        End If
                    End If
                End If
                ' An error from the web call goes on to the caller; the DCM writes it to its log.
                Try
                    ' DownloadString sends the whole payload as a GET query string; the response
                    ' text is stored but not evaluated.
                    sResponse = wc.DownloadString(url)
                Catch ex As Exception
                    Throw
                End Try

            End If
        End If
        ' rs stays Nothing when bVar is False, hence the check before closing it.
        If rs IsNot Nothing Then rs.Close()
        rs = Nothing
        wc.Dispose()
        BasicFunctions = Nothing
        DateFunctions = Nothing

    End Sub

    ''' <summary>
    ''' Returns the stock to report for the variant in rs. It either reads it from the database
    ''' directly or passes it through GetLagerMengen, and in both cases it may divide by the
    ''' article's conversion factor.
    ''' </summary>
    Private ReadOnly Property InstockVarDCM(ByVal rs As IGenericRecordset, ByVal sLager As String) As Decimal
        Get
            Dim InStock As Decimal = 0

            Dim conn As IGenericConnection
            conn = _mandant.MainDevice.GenericConnection

            Dim lookup As IGenericDataLookup
            lookup = New GenericDataLookup(conn)

            ' The property value is compared with the text "0", whereas the caller converts the
            ' same property to an integer.
            If _mandant.PropertyManager.GetValue(71135) = "0" Then
                'Instock aus Datenbank entnehmen
                If sLager = "0" Then
                    ' With sLager "0" the variant's Lagerbestand is returned unchanged, and the
                    ' conversion factor is not applied.
                    InstockVarDCM = ConversionHelper.ToDecimal((rs.Item("Lagerbestand")))
                Else
                    ' Sums Bestand over the listed storage places for this variant. For example,
                    ' sLager "1,4" gives PlatzID IN (1,4). The last argument True is passed to the
                    ' lookup's Sum.
                    InStock = ConversionHelper.ToDecimal(lookup.Sum("Bestand", "KHKLagerplatzbestaende", "Mandant=" & _mandant.Id & " AND PlatzID IN (" & sLager & ") AND AuspraegungID=" & rs.Item("AuspraegungID") & " AND Artikelnummer='" & SqlText(ConversionHelper.ToString(rs.Item("Artikelnummer"))) & "'", True))

                    'Lagerbestand durch Umrechnungsfaktor GP??
                    If _mandant.PropertyManager.GetValue(71144) = True Then
                        'Umrechnung??
                        If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) > 1 Then
                            ' Divides only for a factor above 1, e.g. 24 in stock with factor 12
                            ' gives 2. Factors of 0 or 1 leave the value as it is, so there is no
                            ' division by zero.
                            InStock = InStock / ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP"))
                        End If
                    End If

                    InstockVarDCM = InStock
                End If
            Else

                ' Repeats the caller's day-offset calculation; the resulting date and week, plus
                ' the variant's Lagerbestand, are passed to GetLagerMengen.
                Dim dtAvailableFrom As Date
                Dim iAvailableFromKW As Integer
                If _mandant.PropertyManager.GetValue(71146) = 0 Then
                    dtAvailableFrom = dtAppDate
                    iAvailableFromKW = iAppDateKW
                Else
                    dtAvailableFrom = DateAdd("d", _mandant.PropertyManager.GetValue(71146), dtAppDate)
                    iAvailableFromKW = CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtAvailableFrom, CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                End If

                'Instock als Lagerbestand heranziehen
                InStock = GetLagerMengen(_mandant, rs.Item("Artikelnummer"), rs.Item("AuspraegungID"), iAvailableFromKW, dtAvailableFrom, False, True, False, 0, 0, ConversionHelper.ToDecimal(rs.Item("Lagerbestand")))

                'Lagerbestand durch Umrechnungsfaktor GP??
                If _mandant.PropertyManager.GetValue(71144) = True Then
                    'Umrechnung??
                    If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) > 1 Then
                        ' The same factor rule as in the database branch, applied here to the
                        ' GetLagerMengen result.
                        InStock = InStock / ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP"))
                    End If
                End If

                InstockVarDCM = InStock
            End If
        End Get
    End Property

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Module
