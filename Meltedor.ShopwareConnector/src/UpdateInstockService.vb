Imports Sagede.Core.Tools

''' <summary>
''' Pushes stock for each row of the diff tables to the shop through GET requests built on the
''' credentials string. It also follows components up to the BOMs that contain them.
''' </summary>
Module UpdateInstockService
    Dim sLager As String

    ''' <summary>
    ''' One run picks location or forecast mode, fills the diff table and sends one request per diff
    ''' row and per BOM above it. Depending on bSQLLog, failures and the final count go to the SQL
    ''' log tables or to files.
    ''' </summary>
    Public Sub IUpdateInstockService()
        ' iArticleID holds the ShopwareID that goes into the articles/ path of each request. A 0
        ' from the lookups means the article has no mapping in that table. It is not reset between
        ' rows, so the outer Catch of a pass passes on whatever value the last lookup left.
        Dim iArticleID As Integer
        ' dLagerbestand is first set by get_InstockService. For non-variant articles in forecast
        ' mode it is then replaced by getDispoBestand or ArticleValues.Instock before the URL is
        ' built. The value that ends up in the payload is also the one handed to
        ' VergleichLagerbestand.
        Dim dLagerbestand As Decimal
        ' strUrl is the complete request: the credentials prefix, mode=15, the articles/ id and a
        ' data parameter whose JSON is built by string concatenation, with Chr(123) and Chr(125)
        ' as the outer braces.
        Dim strUrl As String
        ' The raw shop reply is only tested for the success marker, and it is logged in full when
        ' that marker is missing.
        Dim strResponse As String
        ' iWebshopID is the shop the current article is mapped to. It selects the shop's
        ' Lagerauswahl, the StueckBestandU lookup and the row touched by every IstSichtbar update
        ' of the pass.
        Dim iWebshopID As Integer
        ' The three dates are assigned only in forecast mode before the loop. In location mode
        ' they keep the Date default, and no call in this method reads them, because
        ' getDispoBestand is only called from the forecast branches of the loop.
        Dim dtAvailableFrom As Date
        Dim iAvailableFromKW As Integer
        Dim dtShipmentTime As Date
        Dim dtReleaseDate As Date
        ' rs walks the diff table, and its current row stays in place through every BOM pass
        ' triggered by that row.
        Dim rs As Sagede.OfficeLine.Data.IGenericRecordset
        Dim sqlQuery As String
        ' One WebClient serves every request of the run.
        Dim wc As New System.Net.WebClient
        Dim credentials As String

        ' GetCredentials supplies the URL prefix. Every strUrl starts with it, and the log entries
        ' later cut exactly Len(credentials) characters off the front so only the request
        ' parameters are stored.
        credentials = GetCredentials()
        ' An empty credentials string ends the run before anything is read or logged.
        If credentials = "" Then
            Exit Sub
        End If

        Dim connection As Sagede.OfficeLine.Data.IGenericConnection
        ' The generic connection is wrapped once in glkpLookup, which serves all single-value
        ' lookups of the run against the shop mapping tables and KHKArtikelStueckliste.
        connection = _mandant.MainDevice.GenericConnection

        Dim glkpLookup As Sagede.OfficeLine.Data.GenericDataLookup
        glkpLookup = New Sagede.OfficeLine.Data.GenericDataLookup(connection)

        ' rsUpdate holds the single KHKArtikelVarianten row of the current pass.
        ' get_InstockService, ArticleValues.Instock and every payload read Artikelnummer and
        ' AuspraegungID from it, not from rs.
        Dim rsUpdate As Sagede.OfficeLine.Data.IGenericRecordset
        Dim basics As OLSysTool81.BasicFunctions = New OLSysTool81.BasicFunctions
        ' dtFunks only supplies the calendar week of today below.
        Dim dtFunks As OLSysTool81.DateFunctions = New OLSysTool81.DateFunctions
        ' bIstVariante chooses between the variants payload and the mainDetail payload for the
        ' current pass.
        Dim bIstVariante As Boolean = False
        ' sArticleNrParent holds the father article number read from
        ' jaldetoWebshopArtikelVariantenChildren while a child's ShopwareID is resolved, and it is
        ' cleared right after that use.
        Dim sArticleNrParent As String
        ' iCountArtikel counts accepted shop responses, not diff rows. A row whose climb reaches
        ' two BOM levels, with all three passes succeeding, adds 3.
        Dim iCountArtikel As Integer = 0
        ' sArtikelnummerStueckliste starts as the diff row's Artikelnummer and is replaced by each
        ' parent BOM number during the climb. All queries of a pass use it to pick the article.
        Dim sArtikelnummerStueckliste As String
        Dim sStueckliste As String
        ' bStuecklisteGefunden decides after each pass whether the loop jumps back to push a
        ' parent BOM or moves on to the next diff row.
        Dim bStuecklisteGefunden As Boolean = False
        ' This local is filled from setting 71130 or from the location table and is passed to the
        ' stored procedure. Inside the loop it is overwritten by each shop's Lagerauswahl.
        Dim sLager As String = ""
        ' The outer Try spans the setup and the whole loop. The stored procedures, the diff SELECT
        ' and any error that escapes the per-pass handlers therefore end up in the single Catch
        ' that logs INIT RS.
        Try

            ' get_InstockService and get_StuecklistenLagerbestandService read dtAppDate, so it is
            ' set here before any stock is computed.
            dtAppDate = Now.Date
            ' iAppDateKW is stored next to dtAppDate. The stock functions copy it into their own
            ' week variable whenever the 71146 offset is 0.
            iAppDateKW = dtFunks.glDate2Week(dtAppDate)

            ' 71135 = 0 selects stock per warehouse location; any other value selects forecast
            ' stock.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                ' 71130 holds the location selection for the diff computation. It is either "0" or
                ' a comma list of PlatzIDs that is handed to the stored procedure as it stands.
                sLager = ConversionHelper.ToString(_mandant.PropertyManager.GetValue(71130))
                ' "0" stands for all locations. The PlatzIDs of every KHKLagerplaetze row of the
                ' Mandant are joined into a comma list, so IDs 3, 7 and 12 give "3,7,12". Without
                ' any rows sLager stays empty.
                If sLager = "0" Then
                    ' Only the Mandant filter applies, so every location of the client is listed,
                    ' whether or not it holds stock.
                    sqlQuery = "SELECT PlatzID FROM KHKLagerplaetze WHERE Mandant=" & _mandant.Id & ""
                    Dim rsLagerplatzID As Sagede.OfficeLine.Data.IGenericRecordset
                    rsLagerplatzID = New Sagede.OfficeLine.Data.GenericRecordset(CType(_mandant.MainDevice, Sagede.OfficeLine.Data.IGenericDevice))

                    rsLagerplatzID.Open(sqlQuery, False)
                    sLager = ""
                    If Not rsLagerplatzID.Eof Then
                        While Not rsLagerplatzID.Eof
                            If sLager = "" Then
                                ' ToInt32 yields an Integer that VB converts to String on
                                ' assignment, so the first ID is stored without a separator.
                                sLager = ConversionHelper.ToInt32(rsLagerplatzID("PlatzID"))
                            Else
                                ' Each further ID is appended after a comma, which gives the list
                                ' handed to the stored procedure.
                                sLager = sLager & "," & ConversionHelper.ToInt32(rsLagerplatzID("PlatzID"))
                            End If
                            rsLagerplatzID.MoveNext()
                        End While
                    End If
                    rsLagerplatzID = Nothing
                End If
                ' The SELECT below reads tswiWebshopLagerbestandDiff, so the procedure runs first.
                sqlQuery = "EXECUTE spswiWebshopLagerbestaende @mandant='" & _mandant.Id & "',@platzid='" & SqlText(sLager) & "'"
                ' The Mandant and the location list both go in as quoted string literals. SqlText
                ' doubles any quote inside the list, so the procedure receives the list exactly as
                ' built.
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)

                ' Rows must carry Artikelnummer and AuspraegungID, since the loop reads both.
                sqlQuery = "SELECT * FROM tswiWebshopLagerbestandDiff"
            Else
                ' The forecast procedure receives only the Mandant, unquoted, and no location
                ' list, so 71130 plays no part in this branch.
                sqlQuery = "EXECUTE spswiWebshopLagerbestaende_Dispo @mandant=" & _mandant.Id & ""
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)

                ' Rows of the forecast diff table feed the same loop, so they also have to supply
                ' Artikelnummer and AuspraegungID.
                sqlQuery = "SELECT * FROM tswiWebshopLagerbestandDiffDispo"
                ' Only when all three day offsets are 0 do all dates fall on today. Otherwise each
                ' date is today plus its own offset; 71146 = 14 puts dtAvailableFrom two weeks ahead, and
                ' a zero offset in the Else branch still yields today.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)) = 0 Then
                    ' With all three offsets at 0, the week that glDate2Week computed for today is
                    ' reused instead of being recomputed.
                    dtAvailableFrom = dtAppDate
                    iAvailableFromKW = iAppDateKW
                    dtShipmentTime = dtAppDate
                    dtReleaseDate = dtAppDate
                Else
                    ' DateAdd with "d" adds whole days to today, so the offset in 71146 moves
                    ' dtAvailableFrom day by day, in either direction.
                    dtAvailableFrom = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                    ' The week uses the current culture's calendar with the FirstFullWeek rule and
                    ' Monday as first day. Days before the first Monday of January therefore count
                    ' as the last week of the previous year.
                    iAvailableFromKW = Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtAvailableFrom, Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                    ' dtShipmentTime and dtReleaseDate apply the offsets 71151 and 71152 to today.
                    ' getDispoBestand receives all three dates in the non-variant forecast
                    ' branches of the loop.
                    dtShipmentTime = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                    dtReleaseDate = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)
                End If

            End If

            ' Each row of rs is processed once, plus any BOM climb it triggers.
            rs = New Sagede.OfficeLine.Data.GenericRecordset(CType(_mandant.MainDevice, Sagede.OfficeLine.Data.IGenericDevice))
            ' rs stays open for the whole loop. Its current row supplies the Artikelnummer used in
            ' every log entry and the AuspraegungID used on every pass, including BOM passes.
            rs.Open(sqlQuery, False)

            ' Any exception that escapes the per-pass Try, including one raised while logging
            ' inside it or during the BOM lookup after it, ends this loop and lands in the outer
            ' Catch.
            While Not rs.Eof
                ' These resets sit above setDataRowValue, so a jump back for a parent BOM keeps
                ' bIstVariante from the previous pass. Within a pass it is only ever set to
                ' True.
                bIstVariante = False
                bStuecklisteGefunden = False
                ' Each diff row starts its chain from its own article number.
                sArtikelnummerStueckliste = ConversionHelper.ToString(rs("Artikelnummer"))
' Re-entered through GoTo for each parent BOM. On every pass sArtikelnummerStueckliste names the
' article to push, while AuspraegungID still comes from rs.
setDataRowValue:

                ' This Try covers the variant query, the mapping lookups, the stock calculation,
                ' the IstSichtbar updates and the payload building of one pass. A failure there is
                ' logged as a stock-determination error, and the BOM climb after the Try still
                ' runs.
                Try
                    ' Loads the variant row together with the article's UmrechnungsfaktorGP.
                    ' get_InstockService reads Artikelnummer, Lagerbestand, AuspraegungID and
                    ' UmrechnungsfaktorGP from it. With no matching variant the row is passed over
                    ' without a log entry.
                    sqlQuery = "SELECT KHKArtikelVarianten.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, KHKArtikelVarianten.Lagerbestand, KHKArtikelVarianten.AuspraegungID FROM KHKArtikelVarianten INNER JOIN KHKArtikel ON KHKArtikel.Mandant=KHKArtikelVarianten.Mandant AND KHKArtikel.Artikelnummer=KHKArtikelVarianten.Artikelnummer WHERE KHKArtikelVarianten.Mandant=" & _mandant.Id & " AND KHKArtikelVarianten.Artikelnummer='" & SqlText(sArtikelnummerStueckliste) & "' AND KHKArtikelVarianten.AuspraegungID=" & ConversionHelper.ToInt32(rs("AuspraegungID")) & ""
                    ' A new recordset is created for each pass. It is closed at
                    ' setNextDataRowValue only on the path where the query returned a row.
                    rsUpdate = New Sagede.OfficeLine.Data.GenericRecordset(CType(_mandant.MainDevice, Sagede.OfficeLine.Data.IGenericDevice))
                    rsUpdate.Open(sqlQuery, False)
                    ' An article without a KHKArtikelVarianten row for the diff row's
                    ' AuspraegungID sends nothing. This also covers a parent BOM that lacks that
                    ' AuspraegungID, yet the climb continues above it.
                    If Not rsUpdate.Eof Then
                        ' First the article is tried as a shop article of its own: its WebshopID,
                        ' then its ShopwareID for that shop.
                        iWebshopID = ConversionHelper.ToInt32(glkpLookup.GetInt32("WebshopID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste) & "'"))
                        iArticleID = ConversionHelper.ToInt32(glkpLookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste) & "'"))


                        ' A zero from either lookup means the article has no direct mapping. It is
                        ' then treated as a variant child, and the parent's ShopwareID is used.
                        If iWebshopID = 0 Or iArticleID = 0 Then
                            ' The child table provides both the shop and the father article
                            ' number, while the child's own ShopwareID plays no part in this path.
                            iWebshopID = ConversionHelper.ToInt32(glkpLookup.GetInt32("WebshopID", "jaldetoWebshopArtikelVariantenChildren", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste) & "'"))
                            sArticleNrParent = ConversionHelper.ToString(glkpLookup.GetString("VaterArtikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste) & "'"))

                            ' The parent is looked up under the child's WebshopID, so a parent
                            ' mapped only to another shop yields 0 and the pass sends nothing.
                            iArticleID = ConversionHelper.ToInt32(glkpLookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(sArticleNrParent) & "'"))
                            sArticleNrParent = ""


                            ' Without a mapping in either table nothing is sent. The jump goes
                            ' straight to closing rsUpdate, and the BOM climb below still runs.
                            If iWebshopID = 0 Or iArticleID = 0 Then
                                GoTo setNextDataRowValue
                            End If
                        End If

                        ' This is the location selection of the shop the article belongs to, which
                        ' can differ from the one the stored procedure used above.
                        sLager = ConversionHelper.ToString(_mandant.MainDevice.GenericConnection.Lookup.GetString("Lagerauswahl", "jaldetoWebshop", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & ""))

                        ' get_InstockService and get_StuecklistenLagerbestandService read
                        ' ShopwareConnector.sLager, not this local. The local hides any
                        ' module-level sLager, so the shop's Lagerauswahl has to be copied there
                        ' before the stock call below. From here on the local no longer holds the
                        ' list that was passed to the stored procedure.
                        ShopwareConnector.sLager = sLager

                        ' Comparing an Integer with True converts True to -1, so only a stored -1
                        ' counts here. A stored 1 takes the Else branch.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = True Then
                            ' With 71125 at -1, an AuspraegungID above 0 sets bIstVariante, and an
                            ' AuspraegungID of 0 leaves it unchanged.
                            If ConversionHelper.ToInt32(rsUpdate("AuspraegungID")) > 0 Then
                                bIstVariante = True
                            End If
                        Else
                            ' Without 71125 set to -1, an article counts as a variant when it is
                            ' listed as a child in jaldetoWebshopArtikelVariantenChildren for this
                            ' shop.
                            If ConversionHelper.ToString(glkpLookup.GetString("VaterArtikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste) & "'")) <> "" Then
                                bIstVariante = True
                            End If
                        End If

                        ' The stock is computed after ShopwareConnector.sLager has been set,
                        ' because the location sums inside get_InstockService read that value.
                        ' Moving this call above the assignment would sum over the previous shop's
                        ' locations.
                        dLagerbestand = get_InstockService(rsUpdate, iWebshopID)


                        ' Variant payloads go into a variants array of articles/iArticleID, while all
                        ' other articles update mainDetail further down.
                        If bIstVariante = True Then
                            ' 71125 is read again with the same -1 rule. Only in that case does
                            ' the variant number carry the AuspraegungID suffix.
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = True Then
                                ' For variants, the location branch and the forecast branch build
                                ' identical payloads. In both, the stock sent is the value
                                ' get_InstockService returned, with no recomputation.
                                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                                    ' 71138 picks the visibility rule. 0 sends stock only. -1 also
                                    ' sets active from stock above zero and records IstSichtbar.
                                    ' -2 does the same, but only when LookupAbverkauf returns
                                    ' True for the article. The same rule repeats in every branch
                                    ' below.
                                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                        ' The variant number is Artikelnummer and AuspraegungID
                                        ' joined by an underscore, so A100 with 3 becomes A100_3.
                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """" & "}]" & Chr(125) & ""

                                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                        ' Zero and negative stock both count as not available, so
                                        ' rule -1 sends active 0 for them.
                                        If dLagerbestand > 0 Then
                                            ' For variant 3 of A100 with 5 in stock, the data is
                                            ' {"variants":[{"number":"A100_3","instock":"5","active":1}]}.
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """,""active"":1" & "}]" & Chr(125) & ""
                                            ' IstSichtbar mirrors the active flag in the payload:
                                            ' -1 for visible, 0 for hidden. The row is written
                                            ' before the request goes out, so it holds the
                                            ' intended state even when the shop call fails.
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        Else
                                            ' For the same variant with stock 0, the data is
                                            ' {"variants":[{"number":"A100_3","instock":"0","active":0}]},
                                            ' and IstSichtbar becomes 0.
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """,""active"":0" & "}]" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        End If
                                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                        ' When LookupAbverkauf does not return True,
                                        ' visibility is left alone and only stock is sent.
                                        If LookupAbverkauf(CStr(rsUpdate("Artikelnummer")), iWebshopID) = True Then
                                            ' Once LookupAbverkauf has returned True, the split on
                                            ' stock above zero is the same as for rule -1.
                                            If dLagerbestand > 0 Then
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """,""active"":1" & "}]" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            Else
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """,""active"":0" & "}]" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            End If
                                        Else
                                            ' This payload is identical to the one for 71138 at 0.
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """" & "}]" & Chr(125) & ""
                                        End If
                                    End If
                                Else
                                    ' This is forecast mode for suffixed variants. The three
                                    ' visibility rules repeat unchanged, and so does the stock
                                    ' value.
                                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """" & "}]" & Chr(125) & ""

                                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                        If dLagerbestand > 0 Then
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """,""active"":1" & "}]" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        Else
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """,""active"":0" & "}]" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        End If
                                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                        If LookupAbverkauf(CStr(rsUpdate("Artikelnummer")), iWebshopID) = True Then
                                            If dLagerbestand > 0 Then
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """,""active"":1" & "}]" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            Else
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """,""active"":0" & "}]" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            End If
                                        Else
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & "_" & ConversionHelper.ToString(rsUpdate("AuspraegungID")) & """,""instock"":""" & dLagerbestand & """" & "}]" & Chr(125) & ""
                                        End If
                                    End If
                                End If
                            Else
                                ' Variant children listed in
                                ' jaldetoWebshopArtikelVariantenChildren take this branch when
                                ' 71125 is not -1. For example, child B200 with stock 4 sends
                                ' {"variants":[{"number":"B200","instock":"4"}]}.
                                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                        ' Articles listed in jaldetoWebshopArtikelVariantenChildren go
                                        ' out under their plain Artikelnummer, without the
                                        ' AuspraegungID suffix.
                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """" & "}]" & Chr(125) & ""

                                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                        If dLagerbestand > 0 Then
                                            ' The active flag sits inside the variant entry here,
                                            ' whereas the mainDetail payloads further down carry
                                            ' it at the top level.
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """,""active"":1" & "}]" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        Else
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """,""active"":0" & "}]" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        End If
                                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                        If LookupAbverkauf(CStr(rsUpdate("Artikelnummer")), iWebshopID) = True Then
                                            If dLagerbestand > 0 Then
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """,""active"":1" & "}]" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            Else
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """,""active"":0" & "}]" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            End If
                                        Else
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """" & "}]" & Chr(125) & ""
                                        End If
                                    End If
                                Else
                                    ' Forecast mode for child variants builds the same payloads as
                                    ' the location branch above.
                                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """" & "}]" & Chr(125) & ""

                                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                        If dLagerbestand > 0 Then
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """,""active"":1" & "}]" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        Else
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """,""active"":0" & "}]" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        End If
                                    ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                        If LookupAbverkauf(CStr(rsUpdate("Artikelnummer")), iWebshopID) = True Then
                                            If dLagerbestand > 0 Then
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """,""active"":1" & "}]" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            Else
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """,""active"":0" & "}]" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            End If
                                        Else
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """variants"":[{""number"":""" & ConversionHelper.ToString(rsUpdate("Artikelnummer")) & """,""instock"":""" & dLagerbestand & """" & "}]" & Chr(125) & ""
                                        End If
                                    End If
                                End If
                            End If
                        Else

                            ' For non-variant articles in location mode, the stock from
                            ' get_InstockService is sent as it is.
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                    ' For a stock of 5 the payload is
                                    ' {"mainDetail":{"instock":"5"}}. The stock travels as a JSON
                                    ' string.
                                    strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""

                                ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                    If dLagerbestand > 0 Then
                                        ' The active flag precedes mainDetail, as in
                                        ' {"active":1,"mainDetail":{"instock":"5"}}.
                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & "" & """active"":1," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                        sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                    Else
                                        ' With stock 0 under rule -1, the data is
                                        ' {"active":0,"mainDetail":{"instock":"0"}}, and
                                        ' IstSichtbar is set to 0 for this shop and article.
                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & "" & """active"":0," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                        sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                    End If
                                ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                    If LookupAbverkauf(CStr(rsUpdate("Artikelnummer")), iWebshopID) = True Then
                                        If dLagerbestand > 0 Then
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & "" & """active"":1," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        Else
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & "" & """active"":0," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        End If
                                    Else
                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                    End If
                                End If
                            Else
                                ' In forecast mode, non-variant articles get their stock
                                ' recomputed in each branch below, which replaces the value from
                                ' get_InstockService.
                                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                    ' With StueckBestandU at 0 the forecast stock comes from
                                    ' getDispoBestand with AuspraegungID 0 and the dates set
                                    ' before the loop. Otherwise ArticleValues.Instock
                                    ' supplies it.
                                    If ConversionHelper.ToInt32(glkpLookup.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'")) = 0 Then
                                        ' getDispoBestand is called with AuspraegungID 0 here,
                                        ' while get_InstockService used the row's AuspraegungID.
                                        ' The two results can therefore differ for the same
                                        ' article.
                                        dLagerbestand = getDispoBestand(CStr(rsUpdate("Artikelnummer")), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                                        ' Concatenating the Decimal with & formats it under the
                                        ' current culture, so a fractional stock is written with
                                        ' that culture's decimal separator inside the JSON string.
                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                    Else
                                        ' ArticleValues.Instock receives the whole variant row and
                                        ' the shop. Its result replaces the BOM quantity that
                                        ' get_InstockService derived for this article.
                                        dLagerbestand = ArticleValues.Instock(rsUpdate, iWebshopID)

                                        strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                    End If
                                ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                    ' Visibility is decided on dLagerbestand as returned by
                                    ' get_InstockService. The instock sent is recomputed below, so
                                    ' the two values come from different calls.
                                    If dLagerbestand > 0 Then
                                        If ConversionHelper.ToInt32(glkpLookup.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'")) = 0 Then
                                            dLagerbestand = getDispoBestand(CStr(rsUpdate("Artikelnummer")), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """active"":1," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        Else
                                            dLagerbestand = ArticleValues.Instock(rsUpdate, iWebshopID)

                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """active"":1," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        End If
                                    Else
                                        ' For instance, if get_InstockService returned 0 while
                                        ' getDispoBestand now returns 5, the request carries
                                        ' active 0 with instock 5.
                                        If ConversionHelper.ToInt32(glkpLookup.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'")) = 0 Then
                                            dLagerbestand = getDispoBestand(CStr(rsUpdate("Artikelnummer")), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """active"":0," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        Else
                                            dLagerbestand = ArticleValues.Instock(rsUpdate, iWebshopID)

                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """active"":0," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                            sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                        End If
                                    End If
                                ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                    ' Under rule -2 in forecast mode, LookupAbverkauf is asked
                                    ' first. The visibility split then uses get_InstockService's
                                    ' value, and the payload uses the recomputed one.
                                    If LookupAbverkauf(CStr(rsUpdate("Artikelnummer")), iWebshopID) = True Then
                                        If dLagerbestand > 0 Then
                                            If ConversionHelper.ToInt32(glkpLookup.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'")) = 0 Then
                                                dLagerbestand = getDispoBestand(CStr(rsUpdate("Artikelnummer")), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """active"":1," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            Else
                                                dLagerbestand = ArticleValues.Instock(rsUpdate, iWebshopID)

                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """active"":1," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            End If
                                        Else
                                            If ConversionHelper.ToInt32(glkpLookup.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'")) = 0 Then
                                                dLagerbestand = getDispoBestand(CStr(rsUpdate("Artikelnummer")), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """active"":0," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            Else
                                                dLagerbestand = ArticleValues.Instock(rsUpdate, iWebshopID)

                                                strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """active"":0," & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                                sqlQuery = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'"
                                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                            End If
                                        End If
                                    Else
                                        ' Without an Abverkauf match, only the recomputed stock
                                        ' goes out, with the same payload as under rule 0.
                                        If ConversionHelper.ToInt32(glkpLookup.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(rsUpdate("Artikelnummer")) & "'")) = 0 Then
                                            dLagerbestand = getDispoBestand(CStr(rsUpdate("Artikelnummer")), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                        Else
                                            dLagerbestand = ArticleValues.Instock(rsUpdate, iWebshopID)

                                            strUrl = credentials & "&mode=15&id=articles/" & iArticleID & "&data=" & Chr(123) & """mainDetail"":{""instock"":""" & dLagerbestand & """" & "}" & Chr(125) & ""
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' This inner Try keeps a failed request from stopping the loop.
                        Try
                            ' DownloadString issues a GET for the full URL, so the JSON travels
                            ' inside the query string. The call blocks until the shop answers or
                            ' the request fails.
                            strResponse = wc.DownloadString(strUrl)
                            ' Success is a substring test on the raw response, and any body
                            ' without {"success":true is logged as a failure. HTTP errors raised
                            ' by DownloadString go to the Catch below instead.
                            If Not strResponse.Contains("{""success"":true") Then
                                ' bSQLLog decides between the jaldetoWebshopServiceLog tables and the
                                ' files under sPathServiceLog and sPathServiceLogDetail.
                                If bSQLLog = True Then
                                    ' Mid drops the credentials prefix, so the log only holds the
                                    ' mode, id and data part of the request. With a 40-character
                                    ' credentials string, logging starts at character 41.
                                    sqlQuery = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Lagerbestand','" & Date.Now & "','UPDATE Artikelnummer: " & SqlText(rs("Artikelnummer")) & vbCrLf & SqlText(strResponse) & vbCrLf & SqlText(Mid(strUrl, Len(credentials) + 1)) & "')"
                                    ' During a BOM climb rs still points at the diff row, so
                                    ' entries for a parent BOM carry the component's number. The
                                    ' request part of the entry shows which ShopwareID was
                                    ' addressed.
                                    _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                Else
                                    WriteServiceLog(sPathServiceLog, "Lagerbestand", "UPDATE Artikelnummer: " & rs("Artikelnummer") & vbCrLf & strResponse & vbCrLf & Mid(strUrl, Len(credentials) + 1) & "")
                                End If

                                If bSQLLog = True Then
                                    ' The detail entry holds the same three pieces as the main
                                    ' entry but puts the request before the response.
                                    sqlQuery = "INSERT INTO jaldetoWebshopServiceLogDetail(Event,Zeitpunkt,Message) VALUES ('Lagerbestand','" & Date.Now & "','Artikelnummer: " & SqlText(rs("Artikelnummer")) & vbCrLf & SqlText(Mid(strUrl, Len(credentials) + 1)) & vbCrLf & SqlText(strResponse) & "')"
                                    _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                                Else
                                    WriteServiceLog(sPathServiceLogDetail, "Lagerbestand", "Artikelnummer: " & rs("Artikelnummer") & vbCrLf & Mid(strUrl, Len(credentials) + 1) & vbCrLf & strResponse & "")
                                End If
                                ' The stock that was sent is compared whether the shop accepted it
                                ' or not.
                                VergleichLagerbestand(CStr(rsUpdate("Artikelnummer")), CInt(rsUpdate("AuspraegungID")), iArticleID, dLagerbestand)
                            Else
                                ' Only accepted updates count toward the total logged at the end.
                                iCountArtikel += 1
                                VergleichLagerbestand(CStr(rsUpdate("Artikelnummer")), CInt(rsUpdate("AuspraegungID")), iArticleID, dLagerbestand)
                            End If
                        Catch ex As Exception
                            ' A failed request, such as an HTTP error status or a network fault,
                            ' is logged with the exception message only, without the URL. An
                            ' exception from VergleichLagerbestand after an accepted response also
                            ' lands here, after iCountArtikel was already raised.
                            If bSQLLog = True Then
                                sqlQuery = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Lagerbestand','" & Date.Now & "','UPDATE Artikelnummer: " & SqlText(rs("Artikelnummer")) & vbCrLf & SqlText(ex.Message) & "')"
                                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                            Else
                                ' Only this file-log branch goes on to call VergleichLagerbestand
                                ' after a failed request; the SQL-log branch above does not.
                                WriteServiceLog(sPathServiceLog, "Lagerbestand", "UPDATE Artikelnummer: " & rs("Artikelnummer") & vbCrLf & ex.Message & "")
                                VergleichLagerbestand(CStr(rsUpdate("Artikelnummer")), CInt(rsUpdate("AuspraegungID")), iArticleID, dLagerbestand)
                            End If
                        End Try
' setNextDataRowValue is reached both by falling through after the request and by the GoTo for
' unmapped articles, so rsUpdate is closed on both paths.
setNextDataRowValue:
                        rsUpdate.Close()
                    End If

                Catch ex As Exception
                    ' Errors caught here come from the variant query, the mapping lookups, the
                    ' stock functions (for example a Menge of 0), the IstSichtbar updates or a
                    ' logging insert inside the request Catch.
                    If bSQLLog = True Then
                        sqlQuery = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Lagerbestand','" & Date.Now & "','Ermittlung Lagerbestand Artikelnummer: " & SqlText(rs("Artikelnummer")) & vbCrLf & SqlText(ex.Message) & "')"
                        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
                    Else
                        WriteServiceLog(sPathServiceLog, "Lagerbestand", "Ermittlung Lagerbestand Artikelnummer: " & rs("Artikelnummer") & vbCrLf & ex.Message & "")
                        ' As with request failures, only the file-log branch calls
                        ' VergleichLagerbestand. It gets the diff row's keys and whatever
                        ' iArticleID and dLagerbestand hold at that point.
                        VergleichLagerbestand(CStr(rs("Artikelnummer")), CInt(rs("AuspraegungID")), iArticleID, dLagerbestand)
                    End If
                End Try

                ' With 71125 at 0, bStuecklisteGefunden stays False, so no BOM climb happens in this mode.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = 0 Then
                    sArticleNrParent = ConversionHelper.ToString(glkpLookup.GetString("VaterArtikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste) & "'"))
                    iWebshopID = ConversionHelper.ToInt32(glkpLookup.GetInt32("WebshopID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArticleNrParent) & "'"))
                    iArticleID = ConversionHelper.ToInt32(glkpLookup.GetInt32("ShopwareID", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & iWebshopID & " AND Artikelnummer='" & SqlText(sArticleNrParent) & "'"))
                Else
                    ' GetString yields a single Stueckliste, so only one parent BOM is followed
                    ' per level. The match also requires the AuspraegungID of the diff row.
                    sStueckliste = ConversionHelper.ToString(glkpLookup.GetString("Stueckliste", "KHKArtikelStueckliste", "Mandant=" & _mandant.Id & " AND Element='" & SqlText(sArtikelnummerStueckliste) & "' AND AuspraegungID=" & ConversionHelper.ToInt32(rs("AuspraegungID")) & ""))

                    If sStueckliste <> "" Then
                        ' Replacing the article number makes the next pass query
                        ' KHKArtikelVarianten and the shop mapping tables for the BOM instead of
                        ' the component.
                        sArtikelnummerStueckliste = sStueckliste
                        bStuecklisteGefunden = True
                    Else
                        bStuecklisteGefunden = False
                    End If
                End If

                If bStuecklisteGefunden = True Then
                    ' This climbs one BOM level. The parent BOM found above is processed with the
                    ' same diff row and its AuspraegungID, and rs only advances once no further
                    ' BOM lists the current article. A change to a component therefore also pushes
                    ' the stock of every BOM above it.
                    GoTo setDataRowValue
                End If

                rs.MoveNext()
            End While
        Catch ex As Exception
            ' Reaching this Catch stops all remaining diff rows. Typical sources are the stored
            ' procedure, opening rs, or an exception raised while logging inside the inner
            ' Catches.
            If bSQLLog = True Then
                sqlQuery = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Lagerbestand','" & Date.Now & "','INIT RS: " & SqlText(ex.Message) & "')"
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
            Else
                WriteServiceLog(sPathServiceLog, "Lagerbestand", "INIT RS: " & ex.Message & "")
            End If
            ' Clearing rs here means the Close below is skipped after a failure.
            rsUpdate = Nothing
            rs = Nothing
            basics = Nothing
            dtFunks = Nothing
        End Try

        ' On a normal end the diff recordset is closed here.
        If Not rs Is Nothing Then
            rs.Close()
        End If
        basics = Nothing
        dtFunks = Nothing
        ' Total of accepted updates for the run.
        If bSQLLog = True Then
            ' The count is written even after the outer Catch, so a run that failed early still
            ' logs how many updates were accepted up to then, which may be 0. Date.Now goes into
            ' the SQL as text in the current culture's format, as in every log insert of this
            ' method.
            sqlQuery = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('Lagerbestand','" & Date.Now & "','Anzahl Artikel: " & iCountArtikel & "')"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlQuery)
        Else
            WriteServiceLog(sPathServiceLog, "Lagerbestand", "Anzahl Artikel: " & iCountArtikel & "")
        End If
    End Sub

    ''' <summary>
    ''' Returns the stock to send for the variant row rs in shop WebshopID. With StueckBestandU at 0
    ''' that is the article's own stock; otherwise it is the quantity that can be built from its
    ''' BOM. It relies on dtAppDate and ShopwareConnector.sLager being set by the caller.
    ''' </summary>
    Public Function get_InstockService(rs As Sagede.OfficeLine.Data.IGenericRecordset, WebshopID As Integer) As Decimal
        Dim strSQL As String
        Dim rs2 As Sagede.OfficeLine.Data.IGenericRecordset
        ' These parallel arrays serve the BOM path. Component number, its AuspraegungID and its
        ' Menge share an index, and dLBElement and dDispoTemp are filled per index later.
        Dim sArtikelnummerStueckliste() As String
        Dim dLBBedarf() As Decimal
        Dim dLBElement() As Decimal
        Dim dDispoTemp() As Decimal
        ' laeufer3 is the last filled index and stays -1 while no component line has been read.
        Dim laeufer3 As Integer
        Dim iAuspraegung() As Integer
        Dim glkpLookup As Sagede.OfficeLine.Data.GenericDataLookup
        ' The forecast dates are computed locally from dtAppDate and the offsets, independent of
        ' the caller's copies.
        Dim dtAvailableFrom As Date
        Dim iAvailableFromKW As Integer
        Dim dtShipmentTime As Date
        Dim dtReleaseDate As Date
        Dim connection As Sagede.OfficeLine.Data.IGenericConnection

        ' Bestand starts at 0, and only the single-article branches use it.
        Dim Bestand As Decimal = 0

        connection = _mandant.MainDevice.GenericConnection
        glkpLookup = New Sagede.OfficeLine.Data.GenericDataLookup(connection)

        ' The lookup filters on the caller's WebshopID, so the same article can be a single
        ' article in one shop and a BOM in another.
        If ConversionHelper.ToInt32(glkpLookup.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'")) = 0 Then
            ' Stock per location when 71135 is "0", forecast stock otherwise.
            If _mandant.PropertyManager.GetValue(71135) = "0" Then
                ' "0" takes the variant's total Lagerbestand. Any other value sums
                ' KHKLagerplatzbestaende over the listed PlatzIDs, which go unquoted into IN (...)
                ' and so must be a comma list of numbers.
                If ShopwareConnector.sLager = "0" Then
                    ' rs is the variant row the caller loaded, so its Lagerbestand is already the
                    ' stock of this AuspraegungID.
                    Bestand = ConversionHelper.ToDecimal(rs("Lagerbestand"))
                    ' With 71144 at -1 the stock is divided by UmrechnungsfaktorGP, so 120 with a
                    ' factor of 12 gives 10. Factors of 1 or less leave the stock unchanged, which
                    ' also keeps a zero factor out of the division.
                    If _mandant.PropertyManager.GetValue(71144) = -1 Then
                        If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                            Bestand = Bestand / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                        End If
                    End If
                    Return Bestand
                Else
                    ' The location sum also filters on the variant's AuspraegungID, so other
                    ' variants of the same article are not counted. With sLager "3,7" and 4 and 6
                    ' on hand there, Bestand is 10.
                    Dim SQLString As String = "SELECT SUM(Bestand) AS Bestand FROM KHKLagerplatzbestaende " _
                                    & "WHERE Mandant=" & _mandant.Id & " AND PlatzID IN (" & ShopwareConnector.sLager & ") AND AuspraegungID=" & rs("AuspraegungID") & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'"

                    Dim rsSum As Sagede.OfficeLine.Data.IGenericRecordset
                    rsSum = New Sagede.OfficeLine.Data.GenericRecordset(CType(_mandant.MainDevice, Sagede.OfficeLine.Data.IGenericDevice))
                    rsSum.Open(SQLString, False)

                    If Not rsSum.Eof Then
                        Bestand = ConversionHelper.ToDecimal(rsSum("Bestand"))
                        If _mandant.PropertyManager.GetValue(71144) = -1 Then
                            If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                                Bestand = Bestand / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                            End If
                        End If
                        Return Bestand
                    Else
                        ' Nothing as a Decimal return is 0, so no row means zero stock is sent.
                        Return Nothing
                    End If
                End If
            Else
                ' Unlike in the caller, only 71146 is tested for 0 here. Adding a zero offset for
                ' the other two dates yields dtAppDate just the same.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 Then
                    dtAvailableFrom = dtAppDate
                    iAvailableFromKW = iAppDateKW
                Else
                    dtAvailableFrom = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                    iAvailableFromKW = Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtAvailableFrom, Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                End If
                dtShipmentTime = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                dtReleaseDate = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)

                ' Forecast stock for this variant comes from getDispoBestand.
                Bestand = getDispoBestand(CStr(rs("Artikelnummer")), CInt(rs("AuspraegungID")), dtAvailableFrom, dtShipmentTime, dtReleaseDate)

                ' For example, a forecast of 24 with UmrechnungsfaktorGP 6 becomes 4.
                If _mandant.PropertyManager.GetValue(71144) = -1 Then
                    If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                        Bestand = Bestand / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                    End If
                End If
                Return Bestand
            End If
        Else
            ' For a BOM, the components are read into parallel arrays indexed 0 to laeufer3.
            laeufer3 = -1

            ' Components are all lines whose Stueckliste is the article. Each line carries its own
            ' AuspraegungID, and no filter on the BOM's own AuspraegungID is applied.
            strSQL = "SELECT * FROM KHKArtikelStueckliste WHERE Mandant=" & _mandant.Id & " AND Stueckliste='" & SqlText(rs("Artikelnummer")) & "'"

            rs2 = New Sagede.OfficeLine.Data.GenericRecordset(CType(_mandant.MainDevice, Sagede.OfficeLine.Data.IGenericDevice))
            rs2.Open(strSQL, False)

            ' A BOM without components yields 0.
            If rs2.Eof Then
                Return Nothing
            End If

            ' Each component line grows the three arrays by one with ReDim Preserve, so index i in
            ' every array describes the same line.
            While Not rs2.Eof
                laeufer3 = laeufer3 + 1
                ReDim Preserve sArtikelnummerStueckliste(laeufer3)
                ReDim Preserve iAuspraegung(laeufer3)
                ReDim Preserve dLBBedarf(laeufer3)

                ' Element names the component article, and Menge is the quantity that one BOM unit
                ' needs.
                sArtikelnummerStueckliste(laeufer3) = ConversionHelper.ToString(rs2("Element"))
                iAuspraegung(laeufer3) = ConversionHelper.ToInt32(rs2("AuspraegungID"))
                dLBBedarf(laeufer3) = ConversionHelper.ToDecimal(rs2("Menge"))

                rs2.MoveNext()
            End While

            ' The component list is complete and rs2 is closed before any stock lookup starts, so
            ' recursive calls never meet an open component recordset here.
            rs2.Close()
            rs2 = Nothing

            ' Component stock uses the same source as single articles: total stock, the listed
            ' locations, or the forecast.
            If _mandant.PropertyManager.GetValue(71135) = "0" Then
                ' The same sLager = "0" test as for single articles selects the components' total
                ' variant stock.
                If ShopwareConnector.sLager = "0" Then
                    Dim laeufer2 As Integer

                    ' Each component gets one entry: its stock, converted to the base unit if
                    ' needed, then divided by Menge.
                    For laeufer2 = 0 To laeufer3
                        ReDim Preserve dLBElement(laeufer2)
                        ' Stuecklistentyp 0 marks a plain component. Any other value means the
                        ' component is itself a BOM, and it is resolved recursively in the
                        ' matching mode.
                        If ConversionHelper.ToInt32(glkpLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) = 0 Then
                            ' A plain component contributes the Lagerbestand of the variant named
                            ' by the AuspraegungID on its BOM line.
                            dLBElement(laeufer2) = ConversionHelper.ToDecimal(glkpLookup.GetDecimal("Lagerbestand", "KHKArtikelVarianten", "Mandant=" & _mandant.Id & " AND AuspraegungID=" & iAuspraegung(laeufer2) & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'"))
                            'nach Menge teilen, in Lome umrechnen, ergibt max. Bedarf positionsgenau
                            If ConversionHelper.ToString(glkpLookup.GetString("Basismengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) <> ConversionHelper.ToString(glkpLookup.GetString("Lagermengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) Then
                                ' When the base unit differs from the stock unit, the stock is
                                ' multiplied by UmrechnungsFaktorLME before the division by Menge.
                                dLBElement(laeufer2) = dLBElement(laeufer2) * ConversionHelper.ToDecimal(glkpLookup.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'"))
                            End If
                        Else
                            ' A nested BOM is resolved in mode 1, so it uses total variant stock
                            ' as well, and its result is a count of nested units.
                            dLBElement(laeufer2) = get_StuecklistenLagerbestandService(WebshopID, 1, sArtikelnummerStueckliste(laeufer2))

                        End If
                        ' Dividing by the quantity the BOM needs tells how many BOM units this
                        ' component covers, and the minimum below is the quantity that can be
                        ' built. Example: 10 on hand with Menge 2 gives 5, and 3 on hand with
                        ' Menge 1 gives 3, so 3 is returned. Results are not rounded, so 7 with
                        ' Menge 2 gives 3.5. A Menge of 0 raises DivideByZeroException; inside
                        ' IUpdateInstockService the Catch around the row logs it.
                        dLBElement(laeufer2) = dLBElement(laeufer2) / dLBBedarf(laeufer2)

                    Next laeufer2

                    Dim dDisponiert As Decimal
                    ' One short component limits the whole BOM.
                    dDisponiert = dLBElement(0)
                    ' Negative component stock stays negative after the division, so the BOM
                    ' quantity can drop below zero here. The forecast branch below returns 0 in
                    ' that case instead.
                    For laeufer2 = 0 To laeufer3
                        If dLBElement(laeufer2) < dDisponiert Then dDisponiert = dLBElement(laeufer2)
                    Next laeufer2

                    ' The GP factor is applied once, to the final BOM quantity.
                    If _mandant.PropertyManager.GetValue(71144) = -1 Then
                        If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                            ' For example, a BOM quantity of 6 with UmrechnungsfaktorGP 3 gives 2.
                            dDisponiert = dDisponiert / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                        End If
                    End If

                    Return dDisponiert
                Else
                    Dim laeufer2 As Integer

                    For laeufer2 = 0 To laeufer3
                        ReDim Preserve dLBElement(laeufer2)
                        If ConversionHelper.ToInt32(glkpLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) = 0 Then
                            ' Plain components sum their stock over the locations in
                            ' ShopwareConnector.sLager, filtered by the AuspraegungID from the BOM
                            ' line.
                            dLBElement(laeufer2) = ConversionHelper.ToDecimal(glkpLookup.Sum("Bestand", "KHKLagerplatzbestaende", "Mandant=" & _mandant.Id & " AND PlatzID IN (" & ShopwareConnector.sLager & ") AND AuspraegungID=" & iAuspraegung(laeufer2) & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'"))
                            'nach Menge teilen, in Lome umrechnen, ergibt max. Bedarf positionsgenau
                            If ConversionHelper.ToString(glkpLookup.GetString("Basismengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) <> ConversionHelper.ToString(glkpLookup.GetString("Lagermengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) Then
                                dLBElement(laeufer2) = dLBElement(laeufer2) * ConversionHelper.ToDecimal(glkpLookup.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'"))
                            End If
                        Else
                            ' Nested BOMs use mode 2, so they sum over the same location list.
                            dLBElement(laeufer2) = get_StuecklistenLagerbestandService(WebshopID, 2, sArtikelnummerStueckliste(laeufer2))

                        End If
                        ' As in the total-stock branch, 9 on hand across the listed locations with
                        ' Menge 3 gives 3.
                        dLBElement(laeufer2) = dLBElement(laeufer2) / dLBBedarf(laeufer2)

                    Next laeufer2

                    Dim dDisponiert As Decimal
                    ' The smallest coverage across components becomes the BOM quantity, as in the
                    ' total-stock branch.
                    dDisponiert = dLBElement(0)
                    For laeufer2 = 0 To laeufer3
                        If dLBElement(laeufer2) < dDisponiert Then dDisponiert = dLBElement(laeufer2)
                    Next laeufer2

                    If _mandant.PropertyManager.GetValue(71144) = -1 Then
                        If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                            dDisponiert = dDisponiert / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                        End If
                    End If

                    Return dDisponiert
                End If
            Else
                ' In forecast mode no base-unit and stock-unit conversion takes place, and
                ' getDispoBestand's value is divided by Menge directly.
                Dim laeufer2 As Integer

                For laeufer2 = 0 To laeufer3
                    ReDim Preserve dDispoTemp(laeufer2)
                    If ConversionHelper.ToInt32(glkpLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) = 0 Then
                        ' The dates are rebuilt for every plain component from dtAppDate and the
                        ' same offsets.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 Then
                            dtAvailableFrom = dtAppDate
                            iAvailableFromKW = iAppDateKW
                        Else
                            dtAvailableFrom = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                            iAvailableFromKW = Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtAvailableFrom, Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                        End If
                        dtShipmentTime = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                        dtReleaseDate = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)

                        ' Each component's forecast uses the AuspraegungID from its BOM line.
                        dDispoTemp(laeufer2) = getDispoBestand(sArtikelnummerStueckliste(laeufer2), iAuspraegung(laeufer2), dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                    Else
                        ' Mode 3 applies the same zero and below-one rules to the nested BOM's own
                        ' components, so a failing nested component yields 0 here and ends the
                        ' loop at the test below.
                        dDispoTemp(laeufer2) = get_StuecklistenLagerbestandService(WebshopID, 3, sArtikelnummerStueckliste(laeufer2))
                    End If

                    ' In forecast mode any component at 0 or below makes the whole BOM 0.
                    If dDispoTemp(laeufer2) <= 0 Then
                        Return Nothing
                    End If
                Next laeufer2

                ' The coverage check runs only after every component has passed the positive test
                ' above.
                For laeufer2 = 0 To laeufer3
                    ReDim Preserve dLBElement(laeufer2)
                    dLBElement(laeufer2) = dDispoTemp(laeufer2) / dLBBedarf(laeufer2)
                    ' A component that covers less than one BOM unit makes the whole BOM 0. For
                    ' example, 3 on hand with Menge 4 gives 0.75, so 0 is returned.
                    If dLBElement(laeufer2) < 1 Then Return Nothing
                Next laeufer2

                Dim dDisponiert As Decimal
                ' For example, 12 with Menge 4 gives 3 and 10 with Menge 2 gives 5, so the BOM
                ' quantity is 3.
                dDisponiert = dLBElement(0)
                For laeufer2 = 0 To laeufer3
                    If dLBElement(laeufer2) < dDisponiert Then dDisponiert = dLBElement(laeufer2)
                Next laeufer2

                ' Only factors above 1 divide, so a factor of 1 leaves 3 at 3.
                If _mandant.PropertyManager.GetValue(71144) = -1 Then
                    If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                        dDisponiert = dDisponiert / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                    End If
                End If

                Return dDisponiert
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the quantity that can be built from a nested BOM. iMode 1 uses each component's
    ''' Lagerbestand, 2 sums over the ShopwareConnector.sLager locations, and 3 uses forecast stock.
    ''' Any other mode reaches End Function and returns 0. No UmrechnungsfaktorGP division happens
    ''' here; get_InstockService applies it once to the final result.
    ''' </summary>
    Private Function get_StuecklistenLagerbestandService(iWebshopID As Integer, iMode As Integer, sStuecklistenArtikelnummer As String) As Decimal
        ' Each call builds its own lookup on the main connection, so every recursion level has
        ' one.
        Dim connection As Sagede.OfficeLine.Data.IGenericConnection
        connection = _mandant.MainDevice.GenericConnection

        Dim GLKP As Sagede.OfficeLine.Data.GenericDataLookup
        GLKP = New Sagede.OfficeLine.Data.GenericDataLookup(connection)

        Dim strSQL As String
        Dim rs2 As Sagede.OfficeLine.Data.IGenericRecordset
        Dim sArtikelnummerStueckliste() As String
        Dim dLBBedarf() As Decimal
        Dim dLBElement() As Decimal
        Dim dDispoTemp() As Decimal
        Dim laeufer3 As Integer
        Dim iAuspraegung() As Integer
        Dim dtAvailableFrom As Date
        Dim iAvailableFromKW As Integer
        Dim dtShipmentTime As Date
        Dim dtReleaseDate As Date

        ' laeufer3 stays -1 until the first component line has been read.
        laeufer3 = -1

        'check ob noch weitere stücklistenartikel in der stückliste vorhanden sind

        strSQL = "SELECT * FROM KHKArtikelStueckliste WHERE Mandant=" & _mandant.Id & " AND Stueckliste='" & SqlText(sStuecklistenArtikelnummer) & "'"

        ' The BOM number comes in as a plain string rather than a recordset field, so this query
        ' selects the nested BOM's lines directly.
        rs2 = New Sagede.OfficeLine.Data.GenericRecordset(CType(_mandant.MainDevice, Sagede.OfficeLine.Data.IGenericDevice))
        rs2.Open(strSQL, False)

        ' A nested BOM without components counts as 0 stock for its parent.
        If rs2.Eof Then
            Return Nothing
        End If


        ' Component lines fill the parallel arrays in the same way as in get_InstockService.
        While Not rs2.Eof
            laeufer3 = laeufer3 + 1
            ReDim Preserve sArtikelnummerStueckliste(laeufer3)
            ReDim Preserve iAuspraegung(laeufer3)
            ReDim Preserve dLBBedarf(laeufer3)

            sArtikelnummerStueckliste(laeufer3) = ConversionHelper.ToString(rs2("Element"))
            iAuspraegung(laeufer3) = ConversionHelper.ToInt32(rs2("AuspraegungID"))
            dLBBedarf(laeufer3) = ConversionHelper.ToDecimal(rs2("Menge"))

            rs2.MoveNext()
        End While

        rs2.Close()
        rs2 = Nothing

        ' Mode 1 follows the total-stock branch of get_InstockService, without the final GP
        ' division.
        If iMode = 1 Then
            Dim laeufer2 As Integer

            For laeufer2 = 0 To laeufer3
                ReDim Preserve dLBElement(laeufer2)
                If ConversionHelper.ToInt32(GLKP.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) = 0 Then
                    ' A plain component contributes its variant's Lagerbestand, multiplied by
                    ' UmrechnungsFaktorLME when its base and stock units differ, as in
                    ' get_InstockService.
                    dLBElement(laeufer2) = ConversionHelper.ToDecimal(GLKP.GetDecimal("Lagerbestand", "KHKArtikelVarianten", "Mandant=" & _mandant.Id & " AND AuspraegungID=" & iAuspraegung(laeufer2) & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'"))
                    'nach Menge teilen, in Lome umrechnen, ergibt max. Bedarf positionsgenau
                    If ConversionHelper.ToString(GLKP.GetString("Basismengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) <> ConversionHelper.ToString(GLKP.GetString("Lagermengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) Then
                        dLBElement(laeufer2) = dLBElement(laeufer2) * ConversionHelper.ToDecimal(GLKP.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'"))
                    End If
                Else
                    ' Recursion keeps the mode, so every level of a nested tree is resolved with
                    ' the same stock source.
                    dLBElement(laeufer2) = get_StuecklistenLagerbestandService(iWebshopID, 1, sArtikelnummerStueckliste(laeufer2))
                End If
                ' A nested result is already a count of nested BOM units, so dividing by Menge
                ' turns it into units of this BOM. For example, 6 nested units with Menge 2 give
                ' 3.
                dLBElement(laeufer2) = dLBElement(laeufer2) / dLBBedarf(laeufer2)

            Next laeufer2

            Dim dDisponiert As Decimal
            ' The smallest coverage limits this BOM. Since nothing is rounded, a fractional result
            ' passes up to the parent.
            dDisponiert = dLBElement(0)
            For laeufer2 = 0 To laeufer3
                If dLBElement(laeufer2) < dDisponiert Then dDisponiert = dLBElement(laeufer2)
            Next laeufer2

            Return dDisponiert
        ElseIf iMode = 2 Then
            ' Mode 2 sums KHKLagerplatzbestaende over ShopwareConnector.sLager, which is placed
            ' unquoted into IN (...). It must therefore hold a comma list of numeric PlatzIDs
            ' whenever this mode runs.
            Dim laeufer2 As Integer

            For laeufer2 = 0 To laeufer3
                ReDim Preserve dLBElement(laeufer2)
                If ConversionHelper.ToInt32(GLKP.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) = 0 Then
                    ' The sum filters on the component's AuspraegungID from the nested BOM's line.
                    dLBElement(laeufer2) = ConversionHelper.ToDecimal(GLKP.Sum("Bestand", "KHKLagerplatzbestaende", "Mandant=" & _mandant.Id & " AND PlatzID IN (" & ShopwareConnector.sLager & ") AND AuspraegungID=" & iAuspraegung(laeufer2) & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'"))
                    'nach Menge teilen, in Lome umrechnen, ergibt max. Bedarf positionsgenau
                    If ConversionHelper.ToString(GLKP.GetString("Basismengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) <> ConversionHelper.ToString(GLKP.GetString("Lagermengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) Then
                        dLBElement(laeufer2) = dLBElement(laeufer2) * ConversionHelper.ToDecimal(GLKP.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'"))
                    End If
                Else
                    ' A deeper BOM sums over the same location list.
                    dLBElement(laeufer2) = get_StuecklistenLagerbestandService(iWebshopID, 2, sArtikelnummerStueckliste(laeufer2))

                End If
                dLBElement(laeufer2) = dLBElement(laeufer2) / dLBBedarf(laeufer2)

            Next laeufer2

            Dim dDisponiert As Decimal
            dDisponiert = dLBElement(0)
            For laeufer2 = 0 To laeufer3
                If dLBElement(laeufer2) < dDisponiert Then dDisponiert = dLBElement(laeufer2)
            Next laeufer2

            Return dDisponiert
        ElseIf iMode = 3 Then
            ' Mode 3 follows the forecast branch of get_InstockService. Every component must be
            ' positive and cover at least one unit of this BOM, otherwise 0 is returned.
            Dim laeufer2 As Integer

            For laeufer2 = 0 To laeufer3
                ReDim Preserve dDispoTemp(laeufer2)
                If ConversionHelper.ToInt32(GLKP.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummerStueckliste(laeufer2)) & "'")) = 0 Then
                    ' The dates come from dtAppDate and the offsets, so the caller must have set
                    ' dtAppDate first.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 Then
                        dtAvailableFrom = dtAppDate
                        iAvailableFromKW = iAppDateKW
                    Else
                        dtAvailableFrom = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                        iAvailableFromKW = Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtAvailableFrom, Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                    End If
                    dtShipmentTime = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                    dtReleaseDate = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)

                    ' The forecast uses the AuspraegungID from the nested BOM's line, not that of
                    ' the top-level article.
                    dDispoTemp(laeufer2) = getDispoBestand(sArtikelnummerStueckliste(laeufer2), iAuspraegung(laeufer2), dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                Else
                    ' A deeper BOM returns 0 when any of its own components fails the rules, which
                    ' stops this level at the test below.
                    dDispoTemp(laeufer2) = get_StuecklistenLagerbestandService(iWebshopID, 3, sArtikelnummerStueckliste(laeufer2))
                End If

                ' In mode 3 a nested component at 0 or below makes this BOM 0, and its parent then
                ' returns 0 as well.
                If dDispoTemp(laeufer2) <= 0 Then
                    Return Nothing
                End If
            Next laeufer2

            ' Coverage is checked only after all components have passed the positive test.
            For laeufer2 = 0 To laeufer3
                ReDim Preserve dLBElement(laeufer2)
                ' For example, a forecast of 2 with Menge 3 gives about 0.67, which is below 1, so
                ' this BOM returns 0.
                dLBElement(laeufer2) = dDispoTemp(laeufer2) / dLBBedarf(laeufer2)
                If dLBElement(laeufer2) < 1 Then Return Nothing
            Next laeufer2

            Dim dDisponiert As Decimal
            dDisponiert = dLBElement(0)
            For laeufer2 = 0 To laeufer3
                If dLBElement(laeufer2) < dDisponiert Then dDisponiert = dLBElement(laeufer2)
            Next laeufer2

            ' Results of at least 1 pass up unrounded, so 7 with Menge 2 returns 3.5.
            Return dDisponiert
        End If
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal; ab'c becomes ab''c.
    ''' It is only meant for values placed between quotes.
    ''' </summary>
    Private Function SqlText(value As Object) As String
        ' ToString comes first, so recordset fields can be passed directly, as the callers do with
        ' rs("Artikelnummer").
        Return Replace(ConversionHelper.ToString(value), "'", "''")
    End Function

End Module
