' Computes the stock figure a webshop should show for one article, taking the article number and
' conversion factor from the passed record. The figure comes from the article's own stock, from a
' sum over selected storage places, or from a planned future stock. For articles flagged as bills
' of materials, each component is resolved and the smallest number of complete sets wins. The
' branches read module-level settings: the tenant in _mandant, the storage place list in sLager
' and the application date in dtAppDate and iAppDateKW. Every branch can divide the result by
' UmrechnungsfaktorGP at the end.
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data

Partial Module ArticleValues
    ''' <summary>
    ''' Gibt den Lagerbestand zu einem Artikel zurück, wobei der die korrekte Massierung stattfindet.
    ''' </summary>
    ''' <param name="rs">Der Datensatz muss alle Felder des Artikels enthalten. Pflichtfeld ist hierbei ArtikelID.</param>
    ''' <returns>Gibt den Bestand in Basismengeneinheit zurück.</returns>
    ''' <remarks>Große, schlecht wartbare Funktion.</remarks>
    Public ReadOnly Property Instock(ByVal rs As IGenericRecordset, ByVal WebshopID As Integer) As Decimal
        Get
            ' Result accumulator; it stays 0 unless a branch sets it, and is returned at the end
            ' except where the planned-stock bill of materials path returns early.
            Dim lRet As Decimal = 0

            Dim dtLieferdatum As Date
            Dim iKWDate As Integer
            Dim dtDateFrom As Date
            Dim dtDateUntil As Date

            ' Nicht massierte Teilebestände
            Dim dBestand As Decimal = 0

            ' Bestandswerte für den Verkauf
            Dim lBestand As Decimal

            ' Starts at -1 so the first bill of materials row increments it to index 0; afterwards
            ' it is the highest filled index of sElement, iAID and lMenge.
            Dim iCount As Integer = -1
            Dim sElement() As String
            Dim iAID() As Integer
            Dim lMenge() As Decimal

            Dim gDevice As GenericDevice
            Dim cn As IGenericConnection

            ' One connection serves the GenericDataLookup below, which handles all single-value
            ' lookups in this property.
            gDevice = _mandant.MainDevice
            cn = gDevice.GenericConnection

            Dim glkp As New GenericDataLookup(cn)

            ' The StueckBestandU value for this tenant, webshop and article picks the path: 0 uses
            ' the article's own stock, any other value resolves its bill of materials. Single
            ' quotes in the article number are doubled so the literal stays intact.
            If ConversionHelper.ToInt32(glkp.GetInt32("StueckBestandU", "jaldetoWebshopArtikel",
                                               "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                ' ReferenzenAktivieren "0" selects plain stock values; any other setting uses the
                ' planned-stock calculation further down.
                If _mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.ReferenzenAktivieren) = "0" Then
                    ' Standardbestandsbehandlung

                    If sLager = "0" Then

                        ' With sLager "0" no storage places are restricted, so the record's total
                        ' Lagerbestand is used directly.
                        lBestand = ConversionHelper.ToDecimal(rs("Lagerbestand"))

                        ' Bezugsgröße Einkaufspreis anzeigen
                        If _mandant.PropertyManager.GetValue(PropertyMapping.Unterhaltungselektronik.BelegmengeEinkaufspreis) = -1 Then
                            ' Umrechnungsfaktor
                            If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                                ' Only factors above 1 divide, so 0 or 1 leave the value unchanged
                                ' and cannot cause a division by zero. Example: stock 120 with
                                ' factor 12 gives 10.
                                lBestand /= ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                            End If
                        End If

                        ' Copied to the result only after the optional division, so the returned
                        ' figure matches the purchase price reference unit.
                        lRet = lBestand

                    Else
                        Dim rsLager As GenericRecordset
                        rsLager = New GenericRecordset(_mandant.MainDevice)
                        ' sLager goes into the IN clause as it stands, so it must be a valid list
                        ' of PlatzID values. Only AuspraegungID 0 is summed, meaning stock without
                        ' a variant.
                        rsLager.Open("SELECT SUM(Bestand) AS Bestand FROM KHKLagerplatzbestaende " &
                                        "WHERE Mandant=" & _mandant.Id & " AND PlatzID IN (" & sLager & ") AND AuspraegungID=0 AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'", False)

                        ' An aggregate query normally returns one row; the EOF case still forces 0
                        ' instead of reading a missing field.
                        If Not rsLager.EOF Then

                            lBestand = ConversionHelper.ToDecimal(rsLager("Bestand"))

                            ' Bezugsgröße Einkaufspreis anzeigen
                            If _mandant.PropertyManager.GetValue(PropertyMapping.Unterhaltungselektronik.BelegmengeEinkaufspreis) = -1 Then
                                ' Umrechnungsfaktor
                                If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                                    lBestand /= ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                                End If
                            End If

                            lRet = lBestand

                        Else
                            lRet = 0

                        End If
                        ' Closed on both outcomes, after the value has been read.
                        rsLager.Close()

                    End If
                Else
                    ' Mit Dispositionsfunktion
                    ' Zukünftigen Bestand an Hand Lieferdatum berechnen
                    If _
                        ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore)) =
                        0 And
                        ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore2)) =
                        0 And
                        ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore3)) =
                        0 Then
                        ' With all three day offsets at 0, the delivery date and the from and
                        ' until dates all equal the application date.
                        dtLieferdatum = dtAppDate
                        iKWDate = iAppDateKW
                        dtDateFrom = dtAppDate
                        dtDateUntil = dtAppDate

                    Else
                        ' Each offset is a number of days added to dtAppDate. Example:
                        ' BestandBefore 7, BestandBefore2 0 and BestandBefore3 14 give a delivery
                        ' date one week ahead and a window from today to two weeks ahead.
                        dtLieferdatum = DateAdd("d",
                                                ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore)),
                                                dtAppDate)
                        iKWDate = Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtLieferdatum,
                            Globalization.CalendarWeekRule.
                                FirstFullWeek, DayOfWeek.Monday)
                        dtDateFrom = DateAdd("d",
                                             ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore2)),
                                             dtAppDate)
                        dtDateUntil = DateAdd("d",
                                              ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore3)),
                                              dtAppDate)

                    End If
                    ' Planned stock for the article without a variant (0), for the delivery date
                    ' and the from/until window worked out above.
                    dBestand =
                        Tools.getDispoBestand(CStr(rs("Artikelnummer")), 0, dtLieferdatum, dtDateFrom,
                                              dtDateUntil)

                    ' Bezugsgröße Einkaufspreis anzeigen
                    If _mandant.PropertyManager.GetValue(PropertyMapping.Unterhaltungselektronik.BelegmengeEinkaufspreis) = -1 Then
                        ' Umrechnungsfaktor
                        If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                            ' Same purchase price reference unit division as in the plain stock
                            ' branches, applied to the planned stock.
                            dBestand /= ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                        End If
                    End If

                    ' The planned stock may be negative or fractional; it is returned as it is.
                    lRet = dBestand
                End If

            Else

                ' Stückliste auflösen und verfügbare Menge berechnen
                Dim rs2 As GenericRecordset
                Dim sSQL2 As String
                Dim lSLBestand() As Decimal
                Dim lSLBestand2() As Decimal
                Dim lSLBestand3() As Decimal

                ' Only component rows with Menge greater than 0 are read, which keeps the later
                ' divisions by lMenge away from zero.
                sSQL2 = "SELECT * FROM KHKArtikelStueckliste WHERE Mandant=" & _mandant.Id & " AND Stueckliste='" _
                        & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "' AND Menge>0"
                rs2 = New GenericRecordset(_mandant.MainDevice)
                rs2.Open(sSQL2, False)

                ' A bill of materials with no usable component rows counts as unavailable.
                If rs2.EOF Then
                    ' Stückliste nicht verfügbar
                    lRet = 0
                    rs2.Close()
                Else

                    ' The arrays grow by one per row, so component i has its article number,
                    ' variant and quantity per set at index i in all three arrays.
                    While Not rs2.EOF()
                        iCount = iCount + 1
                        ReDim Preserve sElement(iCount)
                        ReDim Preserve iAID(iCount)
                        ReDim Preserve lMenge(iCount)

                        sElement(iCount) = ConversionHelper.ToString(rs2("Element"))
                        iAID(iCount) = ConversionHelper.ToInt32(rs2("AuspraegungID"))
                        lMenge(iCount) = ConversionHelper.ToDecimal(rs2("Menge"))
                        rs2.MoveNext()
                    End While

                    ' The recordset is closed before the per-component lookups start, so only the
                    ' cached arrays are used from here on.
                    rs2.Close()
                    rs2 = Nothing

                    ' Same setting as at the top: "0" uses actual stock per component, any other
                    ' value uses planned stock.
                    If _mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.ReferenzenAktivieren) = "0" Then
                        ' Standardbestandsbehandlung
                        If sLager = "0" Then

                            Dim iStuecklistentyp As Integer

                            ' Each component is turned into the number of sets it could supply:
                            ' its stock in base units divided by its quantity per set.
                            For i As Integer = 0 To iCount
                                ReDim Preserve lSLBestand(i)
                                iStuecklistentyp = ConversionHelper.ToInt32(glkp.GetInt32("Stuecklistentyp", "KHKArtikel",
                                               "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'"))

                                ' Stuecklistentyp 0 marks a plain article whose variant stock can
                                ' be read directly; any other type is itself a bill of materials.
                                If iStuecklistentyp = 0 Then
                                    ' Lagerbestand ermitteln

                                    lSLBestand(i) = ConversionHelper.ToDecimal(glkp.GetDecimal("Lagerbestand", "KHKArtikelVarianten",
                                            "Mandant=" & _mandant.Id & " AND AuspraegungID=" & iAID(i) & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'"))
                                    ' The conversion factor is applied only when the base unit and
                                    ' the stock unit differ. Example: 3 in stock with
                                    ' UmrechnungsFaktorLME 12 gives 36.
                                    If ConversionHelper.ToString(glkp.GetString("Basismengeneinheit", "KHKArtikel",
                                                "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'")) = ConversionHelper.ToString(glkp.GetString("Lagermengeneinheit", "KHKArtikel",
                                                "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'")) Then

                                    Else

                                        lSLBestand(i) *= ConversionHelper.ToDecimal(glkp.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel",
                                                "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'"))

                                    End If
                                Else
                                    ' Nested bills of materials are resolved recursively; mode 1
                                    ' matches this branch with no storage place restriction.
                                    lSLBestand(i) = get_StuecklistenLagerbestand(WebshopID, 1, sElement(i))
                                End If
                                ' Example: 10 units in stock and 2 per set give 5 possible sets.
                                ' Fractions are kept here, so 1 unit and 2 per set gives 0.5.
                                lSLBestand(i) /= lMenge(i)

                            Next

                            ' Seeded with the first component and lowered by the loop, so the
                            ' scarcest component sets the result. Example: components giving 5 and
                            ' 7 sets yield 5.
                            lRet = lSLBestand(0)

                            For i As Integer = 0 To iCount
                                If lSLBestand(i) < lRet Then
                                    lRet = lSLBestand(i)
                                End If
                            Next

                            ' Bezugsgröße Einkaufspreis anzeigen
                            If _mandant.PropertyManager.GetValue(PropertyMapping.Unterhaltungselektronik.BelegmengeEinkaufspreis) = -1 Then
                                ' Umrechnungsfaktor
                                If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                                    ' The set count is converted to the purchase price reference
                                    ' unit only when the factor is above 1.
                                    lRet /= ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                                End If
                            End If

                        Else
                            ' Same per-component calculation as above, limited to the storage
                            ' places in sLager.
                            For i As Integer = 0 To iCount
                                ReDim Preserve lSLBestand(i)
                                Dim iStuecklistentyp As Integer

                                iStuecklistentyp = ConversionHelper.ToInt32(glkp.GetInt32("Stuecklistentyp", "KHKArtikel",
                                               "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'"))
                                If iStuecklistentyp = 0 Then
                                    ' Sums the component's stock over the selected storage places
                                    ' for its own variant, unlike the main article query, which
                                    ' uses variant 0 only.
                                    lSLBestand(i) = ConversionHelper.ToDecimal(glkp.Sum("Bestand", "KHKLagerplatzbestaende",
                                            "Mandant=" & _mandant.Id & " AND PlatzID IN (" & sLager & ") AND AuspraegungID=" & iAID(i) & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'"))

                                    If ConversionHelper.ToString(glkp.GetString("Basismengeneinheit", "KHKArtikel",
                                                "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'")) = ConversionHelper.ToString(glkp.GetString("Lagermengeneinheit", "KHKArtikel",
                                                "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'")) Then

                                    Else

                                        lSLBestand(i) *= ConversionHelper.ToDecimal(glkp.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel",
                                                "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'"))

                                    End If
                                Else
                                    ' Mode 2 asks the nested calculation to use the storage place
                                    ' restriction as well.
                                    lSLBestand(i) = get_StuecklistenLagerbestand(WebshopID, 2, sElement(i))
                                End If
                                lSLBestand(i) /= lMenge(i)

                            Next

                            ' The minimum over all components again gives the number of complete
                            ' sets.
                            lRet = lSLBestand(0)

                            For i As Integer = 0 To iCount
                                If lSLBestand(i) < lRet Then
                                    lRet = lSLBestand(i)
                                End If
                            Next

                            ' Bezugsgröße Einkaufspreis anzeigen
                            If _mandant.PropertyManager.GetValue(PropertyMapping.Unterhaltungselektronik.BelegmengeEinkaufspreis) = -1 Then
                                ' Umrechnungsfaktor
                                If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                                    lRet /= ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                                End If
                            End If

                        End If
                    Else
                        ' Mit Dispositionsfunktion
                        ' Bezogen auf eine oder mehrere KWs

                        For i As Integer = 0 To iCount
                            ' Each planned-stock value in lSLBestand2 is in component units, not
                            ' yet divided by the quantity per set.
                            ReDim Preserve lSLBestand2(i)
                            Dim iStuecklistentyp As Integer

                            iStuecklistentyp = ConversionHelper.ToInt32(glkp.GetInt32("Stuecklistentyp", "KHKArtikel",
                                               "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sElement(i), "'", "''") & "'"))
                            If iStuecklistentyp = 0 Then
                                ' Zukünftigen Bestand an Hand Lieferdatum berechnen
                                If _
                                    ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore)) =
                                    0 And
                                    ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore2)) =
                                    0 And
                                    ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore3)) =
                                    0 Then
                                    ' The dates are worked out again for each component; the
                                    ' settings do not change inside the loop, so every component
                                    ' gets the same dates.
                                    dtLieferdatum = dtAppDate
                                    iKWDate = iAppDateKW
                                    dtDateFrom = dtAppDate
                                    dtDateUntil = dtAppDate

                                Else
                                    dtLieferdatum = DateAdd("d",
                                                          ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore)),
                                                          dtAppDate)
                                    iKWDate = Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtLieferdatum,
                                                Globalization.CalendarWeekRule.
                                                    FirstFullWeek, DayOfWeek.Monday)
                                    dtDateFrom = DateAdd("d",
                                                         ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore2)),
                                                         dtAppDate)
                                    dtDateUntil = DateAdd("d",
                                                          ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(PropertyMapping.WebshopAllgemein.BestandBefore3)),
                                                          dtAppDate)

                                End If

                                ' Unlike the main article, components pass their own variant ID to
                                ' the planned-stock lookup.
                                lSLBestand2(i) =
                                    Tools.getDispoBestand(sElement(i), iAID(i), dtLieferdatum, dtDateFrom, dtDateUntil)
                            Else
                                ' Mode 3 tells the nested calculation to use planned stock.
                                lSLBestand2(i) = get_StuecklistenLagerbestand(WebshopID, 3, sElement(i))
                            End If

                            ' A component with no positive planned stock makes the whole set
                            ' unavailable, so 0 is returned at once and the later loops are
                            ' skipped.
                            If lSLBestand2(i) <= 0 Then
                                lRet = 0
                                Return lRet
                            End If

                        Next


                        For i As Integer = 0 To iCount
                            ReDim Preserve lSLBestand3(i)
                            ' Fewer than one full set from any component returns 0. Example: 1
                            ' unit with 2 per set gives 0.5, so the result is 0. Unlike the plain
                            ' stock branches, this path never returns a value between 0 and 1.
                            lSLBestand3(i) = lSLBestand2(i) / lMenge(i)
                            If lSLBestand3(i) < 1 Then
                                lRet = 0
                                Return lRet
                            End If

                        Next

                        ' All components have passed both checks here, so the minimum is at least
                        ' 1 before any unit conversion.
                        lRet = lSLBestand3(0)

                        For i As Integer = 0 To iCount
                            If lSLBestand3(i) < lRet Then
                                lRet = lSLBestand3(i)
                            End If
                        Next

                        ' Bezugsgröße Einkaufspreis anzeigen
                        If _mandant.PropertyManager.GetValue(PropertyMapping.Unterhaltungselektronik.BelegmengeEinkaufspreis) = -1 Then
                            ' Umrechnungsfaktor
                            If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                                ' After this division the result can drop below 1 again, e.g. 5
                                ' sets with factor 12.
                                lRet /= ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                            End If
                        End If

                    End If

                End If

            End If
            ' Only the planned-stock bill of materials path returns earlier; every other path ends
            ' here.
            Return lRet
        End Get
    End Property

End Module
