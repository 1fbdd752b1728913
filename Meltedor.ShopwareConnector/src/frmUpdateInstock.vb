Imports Sagede.OfficeLine
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Data.Devices.Main
Imports Sagede.OfficeLine.Wawi.BelegEngine.Ebene2
Imports Sagede.OfficeLine.Data.DefaultConstants
Imports Sagede.Core.Tools

Partial Public Class frmUpdateInstock
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends the stock of every shop article picked by the form's filters to the shop, one HTTP
    ''' request per recordset row, and then stamps the shop's upload date. Lagerkennung, iMode,
    ''' sLager, iKatID, mitVarianten and property 71125 choose the query. Properties 71135 and 71138
    ''' decide how each row is sent. Everything runs on the calling thread, so the form repaints
    ''' only through the explicit refreshes inside the loop.
    ''' </summary>
    Sub IUpdateInstock()

        ' Holds the SELECT picked by the branches below until the recordset is opened. After that
        ' it is reused for each IstSichtbar UPDATE and finally for the Uploaddatum stamp.
        ' Overwriting it inside the loop does not touch the open recordset, because Open already
        ' received the statement as an immutable string.
        Dim sSQL As String
        ' The single result set of the run. The loop reads columns from it by name: ShopwareID,
        ' Artikelnummer, Lagerbestand, AuspraegungID and VariantenArtikelnummer. It also hands the
        ' recordset, positioned on the current row, to the ArticleValues helpers. Which columns
        ' exist depends on the statement chosen, so a change to one query has to keep every column
        ' the matching loop branch reads.
        Dim oRs As IGenericRecordset
        ' One WebClient serves every request of the run, and each DownloadString call blocks until
        ' the shop answers.
        Dim oClient As New Net.WebClient
        ' Receives the response text of the latest request, and each row overwrites it. The loop
        ' moves to the next row as soon as DownloadString returns.
        Dim sOut As String
        ' Filled once, before any query is chosen, and not changed during the loop. All rows
        ' therefore go to the same shop endpoint with the same credentials.
        Dim sUrlAuth As String
        Dim sUrlInstock As String
        ' Assigned afresh by the innermost branch for each row and sent right after the branches
        ' end. The part after "&data=" is a JSON object whose top-level keys are active and
        ' mainDetail for main articles, or variants for variant rows.
        Dim sUrl As String
        ' Holds the row's ShopwareID as an Int32. It is the only row value that goes into the
        ' request path. Artikelnummer and VariantenArtikelnummer appear only in the JSON body and
        ' in the database filters.
        Dim id As Integer
        ' One-based position of the row being processed, used only for the "[n / N]" label text.
        ' While a row is in progress it is one higher than the number of rows already sent.
        Dim iCounter As Integer
        ' Connection of the Mandant's main device, reached by casting the device object. The code
        ' here neither opens nor closes it, so its lifetime stays with the Mandant.
        Dim oCon As IGenericConnection
        ' Lookup helper whose GetInt32 calls read single StueckBestandU values. Every call filters
        ' on Mandant, WebshopID and the apostrophe-doubled article number. That is the same key
        ' the row's UPDATE statements use, so both always address the same jaldetoWebshopArtikel
        ' row.
        Dim oData As GenericDataLookup
        ' Stock figure for the current row. Depending on the branch it comes from
        ' ConversionHelper.ToDecimal of Lagerbestand, ArticleValues.Instock, InstockVar,
        ' InstockVarOVM or getDispoBestand, and some branches recompute it after the first
        ' assignment. Every visibility decision below compares it with 0. Where it goes into a
        ' payload, its text form follows the current culture.
        Dim instock As Decimal
        ' First of the three dates passed to getDispoBestand. It equals dtAppDate when properties
        ' 71146, 71151 and 71152 are all 0. Otherwise it is dtAppDate shifted by the number of
        ' days in property 71146.
        Dim dtAvailableFrom As Date
        ' Week number that belongs to dtAvailableFrom. It is either copied from iAppDateKW or
        ' computed with the FirstFullWeek rule inside the loop.
        Dim iAvailableFromKW As Integer
        ' Second date argument of getDispoBestand. It is dtAppDate shifted by the days in property
        ' 71151, or dtAppDate itself when all three offsets are 0.
        Dim dtShipmentTime As Date
        ' Third date argument of getDispoBestand. It is dtAppDate shifted by the days in property
        ' 71152, or dtAppDate itself when all three offsets are 0.
        Dim dtReleaseDate As Date

        ' This connection is used by the lookup object and, fetched again from the main device, by
        ' every UPDATE below.
        oCon = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
        ' Each lookup call runs its own query. A single row can read
        ' jaldetoWebshopArtikel.StueckBestandU more than once, for example once to choose instock and
        ' again to choose the quantity sent.
        oData = New GenericDataLookup(oCon)
        ' Every request URL starts with this string, followed by
        ' "&mode=15&id=articles/<ShopwareID>&data=<JSON>". Parameters are appended with '&'.
        sUrlAuth = GetCredentials()

        ' Without credentials nothing is queried or sent, the form closes and Uploaddatum keeps
        ' its old value.
        If sUrlAuth = "" Then Me.Close() : Exit Sub

        ' An empty Lagerkennung selects the queries driven by iMode. Otherwise sLager and iKatID
        ' decide the storage-place and category filters.
        If Lagerkennung = "" Then

            ' iMode 1 takes stock from KHKArtikelVarianten.Lagerbestand. Any other iMode sums
            ' KHKLagerplatzbestaende.Bestand over storage places.
            If iMode = 1 Then

                ' Property 71125 is re-read for every decision in this method. When it is -1 and
                ' variants are on, rows are grouped per AuspraegungID so each variant
                ' characteristic gets its own row. Every article query here is limited to
                ' WebshopID and the current Mandant.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                    ' When mitVarianten is False, the chosen statement selects no AuspraegungID
                    ' column, and the loop branch that handles these rows never reads one. When it
                    ' is True, the loop reads AuspraegungID to tell the base row from a
                    ' characteristic row.
                    If Not mitVarianten Then
                        ' Only AuspraegungID 0 rows enter the sum, so each shop article yields one
                        ' row. An article without a matching KHKArtikelVarianten or KHKArtikel row
                        ' drops out through the inner joins and is not sent.
                        sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,SUM(KHKArtikelVarianten.Lagerbestand) AS Lagerbestand FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0 GROUP BY jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID, KHKArtikelVarianten.AuspraegungID ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                    Else
                        ' Grouping by AuspraegungID yields the AuspraegungID 0 row plus one row
                        ' per characteristic. The loop sends the first as the main article and the
                        ' others as variants.
                        sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,SUM(KHKArtikelVarianten.Lagerbestand) AS Lagerbestand, KHKArtikelVarianten.AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") GROUP BY jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID, KHKArtikelVarianten.AuspraegungID  ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                    End If
                Else
                    ' With property 71125 not -1, the variant form of the query switches from
                    ' grouping by characteristic to reading child articles from
                    ' jaldetoWebshopArtikelVariantenChildren. The loop mirrors this split: it
                    ' addresses children by their own number rather than by
                    ' Artikelnummer_AuspraegungID.
                    If Not mitVarianten Then
                        ' This is the same statement as the one used when property 71125 is -1, so
                        ' without variants that property does not change the rows read.
                        sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,SUM(KHKArtikelVarianten.Lagerbestand) AS Lagerbestand FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0 GROUP BY jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                    Else
                        ' Returns one row per child in jaldetoWebshopArtikelVariantenChildren. A
                        ' parent without children still yields one row through the outer join,
                        ' with empty child columns. When a child or parent has no
                        ' KHKArtikelVarianten row of its own, the subquery supplies the parent's
                        ' AuspraegungID 0 stock. For example, a parent stock of 20 is reported as
                        ' 20 for a child lacking its own row.
                        sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikelVariantenChildren.Artikelnummer AS VariantenArtikelnummer, jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer, jaldetoWebshopArtikelVariantenChildren.AuspraegungID, ISNULL(KHKArtikelVarianten.AuspraegungID,0) AS AuspraegungID,ISNULL(KHKArtikelVarianten.Lagerbestand,(SELECT SUM(Lagerbestand) FROM KHKArtikelVarianten WHERE AuspraegungID = 0 AND Mandant = " & _mandant.Id & " AND Artikelnummer=jaldetoWebshopArtikel.Artikelnummer))  AS Lagerbestand FROM jaldetoWebshopArtikel LEFT OUTER JOIN jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikel.Artikelnummer = jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer LEFT OUTER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer=KHKArtikelVarianten.Artikelnummer INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                    End If
                End If

            Else

                ' Stock in this branch comes from KHKLagerplatzbestaende summed per place, not
                ' from KHKArtikelVarianten.Lagerbestand, and all filters sit in HAVING. The two -1
                ' statements here carry no ORDER BY, so the later Replace leaves them as they are.
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                    ' Stock rows are joined on matching AuspraegungID, and HAVING keeps only the
                    ' AuspraegungID 0 group. Place stock booked on variant characteristics
                    ' therefore does not enter this article's total.
                    If Not mitVarianten Then
                        ' Sums stock over every storage place of the location named by
                        ' Lagerkennung. For example, 4 units on one place and 6 on another give
                        ' Lagerbestand 10. The outer join keeps the article when no place holds
                        ' it, and the sum is then NULL. The HAVING conditions only use grouped
                        ' columns, so they filter the same way a WHERE clause would.
                        sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, KHKLagerorte.Lagerkennung, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, KHKLagerorte.Lagerkennung, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (KHKLagerorte.Lagerkennung = '" & Lagerkennung & "') AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0"
                    Else
                        ' Same sum, split per AuspraegungID so each characteristic gets its own
                        ' row.
                        sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, KHKLagerorte.Lagerkennung, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, KHKLagerorte.Lagerkennung, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (KHKLagerorte.Lagerkennung = '" & Lagerkennung & "') AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ")"
                    End If
                Else
                    ' With property 71125 not -1, the statement without variants stays the same as
                    ' above. The variant statement, in contrast, reads children from
                    ' jaldetoWebshopArtikelVariantenChildren.
                    If Not mitVarianten Then
                        ' This is character for character the statement used under property 71125
                        ' = -1 without variants, so both settings read the same rows. Editing only
                        ' one of the two makes the settings read different rows.
                        sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, KHKLagerorte.Lagerkennung, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, KHKLagerorte.Lagerkennung, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (KHKLagerorte.Lagerkennung = '" & Lagerkennung & "') AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0"
                    Else
                        ' Children are read through their AuspraegungID 0 rows only. ISNULL turns
                        ' a missing sum into 0, so a child with no stock at any place is still
                        ' sent with 0. A parent without children gets AuspraegungID 0.
                        sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, KHKLagerorte.Lagerkennung,ISNULL(KHKArtikelVarianten.AuspraegungID,0) AS AuspraegungID, ISNULL(SUM(KHKLagerplatzbestaende.Bestand),0) AS Lagerbestand, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikelVariantenChildren.Artikelnummer AS VariantenArtikelnummer, jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer, jaldetoWebshopArtikelVariantenChildren.AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung LEFT OUTER JOIN jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikelVarianten.AuspraegungID=0 LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikelVariantenChildren.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, KHKLagerorte.Lagerkennung, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikelVariantenChildren.Artikelnummer,KHKArtikelVarianten.AuspraegungID, jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer, jaldetoWebshopArtikelVariantenChildren.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (KHKLagerorte.Lagerkennung = '" & Lagerkennung & "') AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                    End If
                End If
            End If

        Else
            ' The value "0" means no storage-place filter. Any other value is inserted as text
            ' into "PlatzID IN (...)", so it has to be a comma-separated list of numeric place IDs
            ' such as "3,5,9".
            If sLager = "0" Then
                ' iKatID 0 means no category filter. A non-zero value limits the rows to articles
                ' placed in that category node.
                If iKatID = 0 Then
                    ' These queries have no category filter, but they still inner-join
                    ' jaldetoWebshopArtikelNode, so the node table decides which articles are read
                    ' at all.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                        ' With property 71125 = -1, both statements below group by
                        ' KHKArtikelVarianten.AuspraegungID and end in the phrase the later
                        ' Replace looks for. The added sort key therefore names a grouped column
                        ' in both.
                        If Not mitVarianten Then
                            ' The inner join on jaldetoWebshopArtikelNode keeps only articles placed
                            ' in at least one node, even when no category filter is set.
                            sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,SUM(KHKArtikelVarianten.Lagerbestand) AS Lagerbestand FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0 GROUP BY jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID, KHKArtikelVarianten.AuspraegungID ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        Else
                            ' Per-characteristic form of the query without a category filter. The
                            ' base row and every variant row come back grouped by AuspraegungID.
                            sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,SUM(KHKArtikelVarianten.Lagerbestand) AS Lagerbestand, KHKArtikelVarianten.AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") GROUP BY jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID, KHKArtikelVarianten.AuspraegungID ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        End If
                    Else
                        ' With property 71125 not -1, the ORDER BY below stays as written. Rows
                        ' that share an article number come back in no fixed order among
                        ' themselves.
                        If Not mitVarianten Then
                            ' Differs from the -1 statement above only in leaving
                            ' KHKArtikelVarianten.AuspraegungID out of GROUP BY. The WHERE clause
                            ' already keeps AuspraegungID 0 alone, so both versions produce the
                            ' same groups and the same sums.
                            sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,SUM(KHKArtikelVarianten.Lagerbestand) AS Lagerbestand FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0 GROUP BY jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID ORDER BY jaldetoWebshopArtikel.Artikelnummer "
                        Else
                            ' There is no GROUP BY here, so each node row of the parent repeats
                            ' its child rows. Each repeat is sent as a request of its own.
                            sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikelVariantenChildren.Artikelnummer AS VariantenArtikelnummer, jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer, jaldetoWebshopArtikelVariantenChildren.AuspraegungID, ISNULL(KHKArtikelVarianten.Lagerbestand,(SELECT SUM(Lagerbestand) FROM KHKArtikelVarianten WHERE AuspraegungID = 0 AND Mandant = " & _mandant.Id & " AND Artikelnummer=jaldetoWebshopArtikel.Artikelnummer))  AS Lagerbestand FROM jaldetoWebshopArtikel LEFT OUTER JOIN jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikel.Artikelnummer = jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer LEFT OUTER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer=KHKArtikelVarianten.Artikelnummer INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        End If
                    End If
                Else
                    ' The KatID condition sits in the WHERE clause. Only rows with a matching
                    ' category survive, even though jaldetoWebshopKategorien is outer-joined.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                        ' Both -1 statements below end with ORDER BY on the article number. The
                        ' Replace after the query choice extends them, so rows within one article
                        ' come back sorted by AuspraegungID.
                        If Not mitVarianten Then
                            ' Without SUM or GROUP BY, each AuspraegungID 0 row of
                            ' KHKArtikelVarianten becomes a row of its own.
                            sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,KHKArtikelVarianten.Lagerbestand FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0 AND jaldetoWebshopKategorien.KatID=" & iKatID & " ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        Else
                            ' Every KHKArtikelVarianten row of the article comes back, base row
                            ' and variants alike. AuspraegungID tells the loop which is which.
                            sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,KHKArtikelVarianten.Lagerbestand, KHKArtikelVarianten.AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND jaldetoWebshopKategorien.KatID=" & iKatID & " ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        End If
                    Else
                        ' Only the variant statement differs from the -1 case here. Without
                        ' variants the property has no effect on the rows read.
                        If Not mitVarianten Then
                            ' Identical to the -1 category statement without variants: no SUM, no
                            ' GROUP BY and the same WHERE clause.
                            sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID,KHKArtikelVarianten.Lagerbestand FROM jaldetoWebshopArtikel INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0 AND jaldetoWebshopKategorien.KatID=" & iKatID & " ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        Else
                            ' Child rows for a single category. The fallback to the parent's
                            ' AuspraegungID 0 stock works as in the query without a category
                            ' filter.
                            sSQL = "SELECT jaldetoWebshopArtikel.WebshopID, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikelVariantenChildren.Artikelnummer AS VariantenArtikelnummer, jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer, jaldetoWebshopArtikelVariantenChildren.AuspraegungID, ISNULL(KHKArtikelVarianten.Lagerbestand,(SELECT SUM(Lagerbestand) FROM KHKArtikelVarianten WHERE AuspraegungID = 0 AND Mandant = " & _mandant.Id & " AND Artikelnummer=jaldetoWebshopArtikel.Artikelnummer))  AS Lagerbestand FROM jaldetoWebshopArtikel LEFT OUTER JOIN jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikel.Artikelnummer = jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer LEFT OUTER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer=KHKArtikelVarianten.Artikelnummer INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer WHERE (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") And (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND jaldetoWebshopKategorien.KatID=" & iKatID & " ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        End If
                    End If
                End If
            Else
                ' From here on, sLager holds the place list that limits which
                ' KHKLagerplatzbestaende rows are summed.
                If iKatID = 0 Then
                    ' The -1 statements in this place-list branch carry no ORDER BY, so the later
                    ' Replace leaves them unchanged. KHKArtikelVarianten is inner-joined, so an
                    ' article needs at least one variant row to appear, even when its place stock
                    ' is zero.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                        If Not mitVarianten Then
                            ' The place list sits in the outer join's ON clause, so places outside
                            ' it add nothing but the article row stays. With stock at places 3 and
                            ' 5 and sLager "3", only place 3 is counted. jaldetoWebshopKategorien is
                            ' inner-joined here, so articles whose node has no category row are
                            ' left out.
                            sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND (KHKLagerplatzbestaende.PlatzID IN (" & sLager & ")) AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer INNER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ")  AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0"
                        Else
                            ' Same place-limited sum, split per AuspraegungID.
                            sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND (KHKLagerplatzbestaende.PlatzID IN (" & sLager & ")) AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer INNER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ")"
                        End If
                    Else
                        ' The statement without variants stays the same as under property 71125 =
                        ' -1, while the variant statement moves to the child table.
                        If Not mitVarianten Then
                            ' Matches the -1 statement without variants except for one space in
                            ' HAVING, so both settings read the same rows.
                            sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND (KHKLagerplatzbestaende.PlatzID IN (" & sLager & ")) AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer INNER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0"
                        Else
                            ' Children are read via their AuspraegungID 0 rows and summed over the
                            ' listed places. ISNULL reports 0 when none of those places holds the
                            ' child.
                            sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, ISNULL(SUM(KHKLagerplatzbestaende.Bestand),0) AS Lagerbestand, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikelVariantenChildren.Artikelnummer AS VariantenArtikelnummer, jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer,ISNULL(KHKArtikelVarianten.AuspraegungID,0) AS AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung LEFT OUTER JOIN jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikelVarianten.AuspraegungID=0 LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikelVariantenChildren.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND (KHKLagerplatzbestaende.PlatzID IN (" & sLager & ")) AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer INNER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikelVariantenChildren.Artikelnummer,jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer, KHKArtikel.UmrechnungsfaktorGP, ISNULL(KHKArtikelVarianten.AuspraegungID,0) HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        End If
                    End If
                Else
                    ' As in the branch without a category, the -1 statements below have no ORDER
                    ' BY, so the Replace leaves them as they are.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                        If Not mitVarianten Then
                            ' The category filter is part of the inner join's ON clause, so only
                            ' articles in node iKatID are read.
                            sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND (KHKLagerplatzbestaende.PlatzID IN (" & sLager & ")) AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer INNER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID AND jaldetoWebshopKategorien.KatID=" & iKatID & " INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ")  AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0"
                        Else
                            ' Split per AuspraegungID like the place-list query without a
                            ' category, with the category condition added to the join. Each
                            ' characteristic gets its own summed row, limited to the listed places
                            ' and to articles in node iKatID.
                            sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND (KHKLagerplatzbestaende.PlatzID IN (" & sLager & ")) AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer INNER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID AND jaldetoWebshopKategorien.KatID=" & iKatID & " INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ")"
                        End If
                    Else
                        ' Without variants, property 71125 does not change the statement. Only the
                        ' variant form switches to the child table.
                        If Not mitVarianten Then
                            ' Same text as the -1 category statement without variants, apart from
                            ' one space in HAVING, so the rows read are the same.
                            sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, SUM(KHKLagerplatzbestaende.Bestand) AS Lagerbestand, jaldetoWebshopArtikel.Mandant FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung INNER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikel.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND (KHKLagerplatzbestaende.PlatzID IN (" & sLager & ")) AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer INNER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID AND jaldetoWebshopKategorien.KatID=" & iKatID & " INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikel.Mandant, KHKArtikelVarianten.AuspraegungID, KHKArtikel.UmrechnungsfaktorGP HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") AND KHKArtikelVarianten.AuspraegungID=0"
                        Else
                            ' Child rows for one category and the listed places, with the same 0
                            ' for missing stock.
                            sSQL = "SELECT jaldetoWebshopArtikel.Artikelnummer, KHKArtikel.UmrechnungsfaktorGP, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, ISNULL(SUM(KHKLagerplatzbestaende.Bestand),0) AS Lagerbestand, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikelVariantenChildren.Artikelnummer AS VariantenArtikelnummer, jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer,ISNULL(KHKArtikelVarianten.AuspraegungID,0) AS AuspraegungID FROM jaldetoWebshopArtikel INNER JOIN KHKLagerorte ON jaldetoWebshopArtikel.Mandant = KHKLagerorte.Mandant INNER JOIN KHKLagerplaetze ON KHKLagerorte.Mandant = KHKLagerplaetze.Mandant AND KHKLagerorte.Lagerkennung = KHKLagerplaetze.Lagerkennung LEFT OUTER JOIN jaldetoWebshopArtikelVariantenChildren ON jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer=jaldetoWebshopArtikel.Artikelnummer LEFT OUTER JOIN KHKArtikelVarianten ON jaldetoWebshopArtikelVariantenChildren.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikelVarianten.AuspraegungID=0 LEFT OUTER JOIN KHKLagerplatzbestaende ON KHKLagerplaetze.PlatzID = KHKLagerplatzbestaende.PlatzID AND KHKLagerplaetze.Mandant = KHKLagerplatzbestaende.Mandant AND jaldetoWebshopArtikelVariantenChildren.Artikelnummer = KHKLagerplatzbestaende.Artikelnummer AND (KHKLagerplatzbestaende.PlatzID IN (" & sLager & ")) AND KHKArtikelVarianten.AuspraegungID=KHKLagerplatzbestaende.AuspraegungID INNER JOIN jaldetoWebshopArtikelNode ON jaldetoWebshopArtikelNode.Mandant=jaldetoWebshopArtikel.Mandant AND jaldetoWebshopArtikelNode.WebshopID=jaldetoWebshopArtikel.WebshopID AND jaldetoWebshopArtikelNode.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer INNER JOIN jaldetoWebshopKategorien ON jaldetoWebshopKategorien.KatID=jaldetoWebshopArtikelNode.KatID AND jaldetoWebshopKategorien.Mandant=jaldetoWebshopArtikelNode.Mandant AND jaldetoWebshopKategorien.WebshopID=jaldetoWebshopArtikelNode.WebshopID AND jaldetoWebshopKategorien.KatID=" & iKatID & " INNER JOIN KHKArtikel ON KHKArtikel.Mandant=jaldetoWebshopArtikel.Mandant AND KHKArtikel.Artikelnummer=jaldetoWebshopArtikel.Artikelnummer GROUP BY jaldetoWebshopArtikel.Artikelnummer, jaldetoWebshopArtikel.WebshopID, jaldetoWebshopArtikel.ShopwareID, jaldetoWebshopArtikel.Mandant, jaldetoWebshopArtikelVariantenChildren.Artikelnummer,jaldetoWebshopArtikelVariantenChildren.VaterArtikelnummer, KHKArtikel.UmrechnungsfaktorGP, ISNULL(KHKArtikelVarianten.AuspraegungID,0) HAVING (jaldetoWebshopArtikel.WebshopID = " & WebshopID & ") AND (jaldetoWebshopArtikel.Mandant = " & _mandant.Id & ") ORDER BY jaldetoWebshopArtikel.Artikelnummer"
                        End If
                    End If
                End If
            End If
        End If

        ' This is a plain text replacement. Only statements containing this exact phrase get
        ' AuspraegungID as a second sort key, which puts an article's rows in ascending
        ' AuspraegungID. Statements without ORDER BY return rows in no guaranteed order.
        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
            ' Replace swaps every occurrence, and each -1 statement contains the phrase at most
            ' once. In those -1 statements that also group rows, KHKArtikelVarianten.AuspraegungID
            ' is a GROUP BY column, so the added sort key is valid. For example, rows of article
            ' 1000 with AuspraegungID 7, 0 and 3 come back as 0, 3, 7.
            sSQL = Replace(
                sSQL,
                "ORDER BY jaldetoWebshopArtikel.Artikelnummer",
                "ORDER BY jaldetoWebshopArtikel.Artikelnummer, KHKArtikelVarianten.AuspraegungID"
            )
        End If

        ' Built on the same main device whose connection runs the UPDATE statements inside the
        ' loop. The recordset stays open while those statements execute.
        oRs = New GenericRecordset(DirectCast(_mandant.MainDevice, IGenericDevice))
        ' The recordset has to report RecordCount before iteration starts, because the progress
        ' bar and the counter label both rely on it.
        oRs.Open(sSQL, False)

        ' There is one PerformStep per row, so the bar is full after the last row is sent. With no
        ' rows the loop is skipped, yet the upload date is still written and the success message
        ' shown.
        ProgressBar.Step = 1
        ' The bar's scale is fixed here, before the first step. The label's total, by contrast,
        ' reads RecordCount again on every row.
        ProgressBar.Maximum = oRs.RecordCount

        ' Counting starts at 1, so the label reads "[1 / N]" while the first row is processed.
        iCounter = 1

        ' Each pass sends exactly one request for the current row, then moves on.
        Do While Not oRs.EOF

            ' Properties 71146, 71151 and 71152 are day offsets from dtAppDate. When all three are
            ' 0, the precomputed iAppDateKW is reused instead of computing a week number. The
            ' offsets do not depend on the row, yet they are re-read for each one.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 And
                ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)) = 0 And
                ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)) = 0 Then

                ' With all three offsets at 0, getDispoBestand receives dtAppDate for all three of
                ' its date arguments.
                dtAvailableFrom = dtAppDate
                ' Copies the stored week number, so no week computation runs on this path.
                iAvailableFromKW = iAppDateKW
                dtShipmentTime = dtAppDate
                dtReleaseDate = dtAppDate

            Else

                ' DateAdd counts days here. An offset of 3 puts dtAvailableFrom three days after
                ' dtAppDate, and a negative offset moves it back.
                dtAvailableFrom = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                ' Uses FirstFullWeek with Monday as the first day. Days before a year's first
                ' Monday count as the last week of the previous year, which gives different
                ' numbers from ISO 8601 weeks in some years.
                iAvailableFromKW = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtAvailableFrom, Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                ' Same day-offset rule, from property 71151.
                dtShipmentTime = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                ' Same day-offset rule, from property 71152.
                dtReleaseDate = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)

            End If

            ' The label is updated before the row is sent, so it shows the row in progress.
            lblAnzahl.Text = "[" & iCounter & " / " & oRs.RecordCount & "]"
            ' With an empty recordset the loop body never runs, and the label keeps whatever
            ' visibility it had before.
            lblAnzahl.Visible = True

            ' This is the shop's article id. Every request addresses "articles/<id>".
            id = ConversionHelper.ToInt32(oRs("ShopwareID"))

            ' A row without a ShopwareID ends the whole run after the message. Rows already sent
            ' keep their new stock and flags, later rows are skipped, the form closes and
            ' Uploaddatum is not written.
            If id = 0 Then
                ' The message box is modal, so nothing else runs until it is confirmed. It shows
                ' the row's Artikelnummer, which identifies the jaldetoWebshopArtikel entry that
                ' has no ShopwareID.
                MsgBox("Der Artikel " & oRs("Artikelnummer") & " konnte nicht ermittelt werden!", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Fehler bei Aktualisierung")
                ' Close runs while this method is still on the call stack, so execution goes on
                ' until the Exit Sub that follows.
                Me.Close()
                ' Leaves before MoveNext, the progress step and the Uploaddatum update. Without it
                ' the loop would go on sending later rows after the form had been closed.
                Exit Sub
            End If

            ' When property 71125 is -1, rows carry AuspraegungID and variants are addressed as
            ' Artikelnummer_AuspraegungID. Otherwise variants are addressed by their own article
            ' numbers from jaldetoWebshopArtikelVariantenChildren.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then

                ' Rows from the AuspraegungID 0 queries arrive here. Every payload built in this
                ' block goes through mainDetail, and no AuspraegungID column is read.
                If Not mitVarianten Then ' Keine Varianten

                    ' Inside this branch property 71125 is -1, so instock always comes from
                    ' ArticleValues.Instock, whatever iMode or property 71135 hold.
                    If iMode = 2 Then
                        ' ArticleValues.Instock receives the recordset on the current row together
                        ' with WebshopID. The value it returns is the one the active tests below
                        ' compare with 0.
                        instock = ArticleValues.Instock(oRs, WebshopID)
                    Else
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                            instock = ArticleValues.Instock(oRs, WebshopID)
                        Else

                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                                instock = ConversionHelper.ToDecimal(oRs("Lagerbestand"))
                            Else
                                instock = ArticleValues.Instock(oRs, WebshopID)
                            End If

                        End If
                    End If

                    ' When property 71135 is 0, instock is sent as computed above. For any other
                    ' value, jaldetoWebshopArtikel.StueckBestandU is read per article and the quantity
                    ' sent is either getDispoBestand or ArticleValues.Instock.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                        ' Property 71138 sets the visibility rule. 0 sends stock only. -1
                        ' activates articles with stock above 0, deactivates the rest, and mirrors
                        ' the choice into IstSichtbar. -2 does the same, but only for articles
                        ' LookupAbverkauf accepts.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                            ' The JSON goes into the query string as it is. The quantity is turned
                            ' into text with the current culture, so under a German culture 12.5
                            ' travels as "12,5". It is sent as a JSON string, not a number.
                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                        ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                            ' Zero and negative stock both count as out of stock and deactivate
                            ' the article.
                            If instock > 0 Then
                                ' For id 345 and an instock of 12, the data part reads
                                ' {"active":1,"mainDetail":{"instock":"12"}}. The active key sits
                                ' at the top level, beside mainDetail.
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                ' IstSichtbar uses -1 for visible and 0 for hidden, matching
                                ' active 1 and 0 in the payload. Apostrophes in the article number
                                ' are doubled, so A'1 is matched as 'A''1'.
                                sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                ' The flag is written before the request at the end of the loop.
                                ' If that request throws, the flag already records a state the
                                ' shop never received.
                                DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                            Else
                                ' Reached for an instock of 0 or below. A value of -2, for
                                ' example, goes out as "-2" together with active 0, so the shop
                                ' receives the negative figure as well.
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                ' Writes 0 for the same Mandant, WebshopID and article-number key
                                ' the query returned, so the row just read is the one updated.
                                sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                            End If
                        ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                            ' Only articles LookupAbverkauf accepts have their visibility
                            ' switched. The others receive stock alone.
                            If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                ' Among accepted articles the rule is the same as for property
                                ' 71138 = -1: stock above 0 shows the article, and anything else
                                ' hides it.
                                If instock > 0 Then
                                    ' This payload and UPDATE match the -1 setting, so the two
                                    ' settings differ only in which articles LookupAbverkauf lets
                                    ' through.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    ' An accepted article without stock is hidden in the shop and
                                    ' stored as 0 in IstSichtbar.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            Else
                                ' For articles LookupAbverkauf rejects, IstSichtbar stays as it
                                ' was and the payload has no active key.
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                            End If
                        End If

                    Else
                        ' With property 71135 non-zero, the quantity sent is chosen per article
                        ' from StueckBestandU, not taken from instock. Property 71138 then decides
                        ' only whether an active key and an UPDATE are added.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                            ' When StueckBestandU is 0, the quantity sent is getDispoBestand for
                            ' the base article (AuspraegungID 0) with the three dates computed
                            ' above. Any other value sends ArticleValues.Instock.
                            If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                ' getDispoBestand receives the article number, AuspraegungID 0 and
                                ' the three dates. Its result is concatenated as text into the
                                ' string value of instock.
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                            Else
                                ' Calls ArticleValues.Instock again with the same row and
                                ' WebshopID as the call that set instock, instead of reusing that
                                ' variable.
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                            End If
                        ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                            ' The active flag follows instock, while the quantity sent is computed
                            ' anew. The two can differ: instock 0 with a dispo stock of 5 sends 5
                            ' with active 0.
                            If instock > 0 Then
                                ' Each branch of this block runs its own StueckBestandU lookup, so
                                ' every row costs one extra query here. The -2 branches add a
                                ' LookupAbverkauf call on top of that.
                                If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                    ' For example, an instock of 4, StueckBestandU 0 and a
                                    ' getDispoBestand result of 2 send 2 with active 1, and
                                    ' IstSichtbar becomes -1.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    ' Here the quantity and instock come from the same
                                    ' ArticleValues.Instock call with the same arguments.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            Else
                                ' An out-of-stock article with StueckBestandU 0 is hidden while
                                ' its dispo quantity is still sent.
                                If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    ' Both the hidden flag and the quantity come from
                                    ' ArticleValues.Instock here, so the shop receives the same
                                    ' non-positive figure that led to the deactivation.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            End If
                        ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                            ' Same LookupAbverkauf gate, combined with the StueckBestandU choice
                            ' of quantity.
                            If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                ' Accepted articles follow the same four-way split as property
                                ' 71138 = -1: stock above 0 or not, combined with StueckBestandU 0
                                ' or not.
                                If instock > 0 Then
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                End If
                            Else
                                ' For rejected articles only the quantity goes out, chosen by
                                ' StueckBestandU the same way as when property 71138 is 0.
                                If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                    ' Sends no active key and runs no UPDATE, so both the shop's
                                    ' visibility and IstSichtbar keep their earlier values for
                                    ' this article.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                End If
                            End If
                        End If
                    End If

                Else
                    ' AuspraegungID 0 is the base article. Any other value is a variant
                    ' characteristic and is sent in the variants array.
                    If oRs("AuspraegungID") <> 0 Then

                        ' ArticleValues.InstockVar receives only the recordset. Instock and
                        ' InstockVarOVM also receive WebshopID.
                        If iMode = 2 Then
                            ' iMode 2 and property 71125 = -1 both lead here, so variant rows in
                            ' this branch always use ArticleValues.InstockVar.
                            instock = ArticleValues.InstockVar(oRs)
                        Else
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                                instock = ArticleValues.InstockVar(oRs)
                            Else
                                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                                    instock = ConversionHelper.ToDecimal(oRs("Lagerbestand"))
                                Else
                                    instock = ArticleValues.Instock(oRs, WebshopID)
                                End If
                            End If
                        End If

                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                            ' Each request carries exactly one entry in the variants array, so an
                            ' article with three characteristic rows needs three separate
                            ' requests.
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                ' The shop variant is addressed by Artikelnummer, an underscore
                                ' and AuspraegungID. Article 1000 with characteristic 7 becomes
                                ' "1000_7", so the shop's variant numbers must follow that
                                ' pattern.
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & instock & """}]}"
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                ' For variant rows, active goes inside the variant entry, not at
                                ' the top level as it does for main articles.
                                If instock > 0 Then
                                    ' The flag is stored on the parent article, not on the
                                    ' variant. With several variant rows per article, the last one
                                    ' processed decides IstSichtbar, and the sort order, where the
                                    ' query has one, fixes which row that is.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & instock & """,""active"":1}]}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    ' A variant without stock sets the parent's IstSichtbar to 0,
                                    ' even when other variants of that parent still have stock.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & instock & """,""active"":0}]}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                ' The gate checks the parent's article number. An accepted article
                                ' therefore lets each of its characteristic rows set its own
                                ' active flag.
                                If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                    If instock > 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & instock & """,""active"":1}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & instock & """,""active"":0}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    ' For a rejected article the variant entry carries no active
                                    ' key.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & instock & """}]}"
                                End If
                            End If
                        Else
                            ' With property 71135 non-zero, the variant quantity depends on the
                            ' parent's StueckBestandU. The active tests below still use the
                            ' InstockVar figure computed above.
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                ' The lookup key is the parent's Artikelnummer, so all
                                ' characteristic rows of one article take the same branch here.
                                If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                    ' Variant rows pass their own AuspraegungID to
                                    ' getDispoBestand, while the active flag still follows
                                    ' instock.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & getDispoBestand(oRs("Artikelnummer"), CInt(oRs("AuspraegungID")), dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}]}"
                                Else
                                    ' When StueckBestandU is non-zero, the variant quantity comes
                                    ' from ArticleValues.Instock, not from InstockVar.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}]}"
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                If instock > 0 Then
                                    ' The parent's StueckBestandU, not a per-variant value,
                                    ' decides how the variant's quantity is computed.
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        ' For example, characteristic 7 of article 1000 with
                                        ' InstockVar 5 and StueckBestandU 0 sends number "1000_7",
                                        ' the getDispoBestand result for AuspraegungID 7, and
                                        ' active 1.
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & getDispoBestand(oRs("Artikelnummer"), CInt(oRs("AuspraegungID")), dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """,""active"":1}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        ' Sends ArticleValues.Instock for the row, while active 1
                                        ' was decided from the variant's InstockVar figure.
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """,""active"":1}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        ' A characteristic with an InstockVar of 0 or below is
                                        ' deactivated, even when getDispoBestand reports stock for
                                        ' it.
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & getDispoBestand(oRs("Artikelnummer"), CInt(oRs("AuspraegungID")), dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """,""active"":0}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """,""active"":0}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                ' The LookupAbverkauf result for the parent applies to every one
                                ' of its variants.
                                If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                    If instock > 0 Then
                                        If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & getDispoBestand(oRs("Artikelnummer"), CInt(oRs("AuspraegungID")), dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """,""active"":1}]}"
                                            sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                            DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        Else
                                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """,""active"":1}]}"
                                            sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                            DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        End If
                                    Else
                                        If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & getDispoBestand(oRs("Artikelnummer"), CInt(oRs("AuspraegungID")), dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """,""active"":0}]}"
                                            sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                            DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        Else
                                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """,""active"":0}]}"
                                            sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                            DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        End If
                                    End If
                                Else
                                    ' For a rejected article, active and IstSichtbar keep their
                                    ' values. Only the characteristic's quantity is sent, chosen
                                    ' by StueckBestandU as when property 71138 is 0.
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        ' AuspraegungID is read twice from the same column:
                                        ' through ConversionHelper.ToString for the number and
                                        ' through CInt for getDispoBestand.
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & getDispoBestand(oRs("Artikelnummer"), CInt(oRs("AuspraegungID")), dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}]}"
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("Artikelnummer")) & "_" & ConversionHelper.ToString(oRs("AuspraegungID")) & """,""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}]}"
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' The AuspraegungID 0 row is sent as the main article through mainDetail,
                        ' under the same rules as articles without variants. Its instock again
                        ' always comes from ArticleValues.Instock.
                        If iMode = 2 Then
                            instock = ArticleValues.Instock(oRs, WebshopID)
                        Else
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                                instock = ArticleValues.Instock(oRs, WebshopID)
                            Else
                                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                                    instock = ConversionHelper.ToDecimal(oRs("Lagerbestand"))
                                Else
                                    instock = ArticleValues.Instock(oRs, WebshopID)
                                End If
                            End If
                        End If

                        ' The base row's mainDetail payloads below repeat those for articles
                        ' without variants. A change to one block has to be copied to the other
                        ' for both kinds of article to behave alike.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                ' IstSichtbar written for the base row can be overwritten by a
                                ' later characteristic row of the same article, because both
                                ' update the parent's jaldetoWebshopArtikel row.
                                If instock > 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                ' Called with the same article number for the base row and for
                                ' each characteristic row, so LookupAbverkauf runs once per row,
                                ' not once per article.
                                If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                    If instock > 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                                End If
                            End If
                        Else
                            ' As for articles without variants, StueckBestandU picks the quantity
                            ' sent while the active test uses instock.
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                ' getDispoBestand is passed the constant 0 as AuspraegungID, which
                                ' in this branch equals the row's own AuspraegungID.
                                If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                If instock > 0 Then
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                    If instock > 0 Then
                                        If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                            sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                            DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        Else
                                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                            sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                            DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        End If
                                    Else
                                        If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                            sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                            DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        Else
                                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                            sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                            DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                        End If
                                    End If
                                Else
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else

                ' Property 71125 is not -1 here. Rows with variants come from the child-table
                ' queries and carry VariantenArtikelnummer instead of an AuspraegungID-based
                ' number.
                If Not mitVarianten Then ' Keine Varianten

                    ' Every path in this block ends in ArticleValues.Instock, so without variants
                    ' instock depends neither on iMode nor on property 71135.
                    If iMode = 2 Then
                        instock = ArticleValues.Instock(oRs, WebshopID)
                    Else
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                            instock = ArticleValues.Instock(oRs, WebshopID)
                        Else

                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                                instock = ArticleValues.Instock(oRs, WebshopID)
                            Else
                                instock = ArticleValues.Instock(oRs, WebshopID)
                            End If

                        End If
                    End If

                    ' When property 71135 is 0, the quantity sent is instock. In this branch that
                    ' is ArticleValues.Instock, not the Lagerbestand column.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                        ' These payloads match the 71125 = -1 branch for articles without
                        ' variants, and in both, instock comes from ArticleValues.Instock. The two
                        ' settings therefore differ only in the query that produced the row.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                            sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                        ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                            If instock > 0 Then
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                            Else
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                            End If
                        ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                            If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                If instock > 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            Else
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                            End If
                        End If
                    Else
                        ' This StueckBestandU block matches the one under property 71125 = -1
                        ' statement for statement, with the same lookups, payloads and UPDATE
                        ' statements.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                            If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                            Else
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                            End If
                        ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                            If instock > 0 Then
                                If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            Else
                                If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            End If
                        ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                            If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                If instock > 0 Then
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                End If
                            Else
                                If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate) & """}}"
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & ArticleValues.Instock(oRs, WebshopID) & """}}"
                                End If
                            End If
                        End If
                    End If

                Else ' mit Varianten

                    ' With iMode 2, StueckBestandU chooses between InstockVarOVM and
                    ' ArticleValues.Instock. For other modes, property 71125 is not -1 here, so
                    ' instock comes from ArticleValues.Instock.
                    If iMode = 2 Then
                        ' With iMode 2, child rows and parent rows both go through the parent's
                        ' StueckBestandU, so the instock of a child row depends on a value stored
                        ' on its parent.
                        If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                            ' InstockVarOVM receives the recordset and WebshopID. On a parent row
                            ' without children, the child columns of that row are null, because
                            ' they come from the outer join.
                            instock = ArticleValues.InstockVarOVM(oRs, WebshopID)
                        Else
                            instock = ArticleValues.Instock(oRs, WebshopID)
                        End If
                    Else
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71125)) = -1 Then
                            If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                instock = ArticleValues.InstockVarOVM(oRs, WebshopID)
                            Else
                                instock = ArticleValues.Instock(oRs, WebshopID)
                            End If
                        Else
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                                instock = ArticleValues.Instock(oRs, WebshopID)
                            Else
                                instock = ArticleValues.Instock(oRs, WebshopID)
                            End If
                        End If
                    End If

                    ' A VariantenArtikelnummer that converts to a non-empty string marks a child
                    ' row. Parent rows read without children fall to the main-article branch
                    ' below.
                    If ConversionHelper.ToString(oRs("VariantenArtikelnummer")) <> "" Then
                        ' With property 71135 = 0, the instock computed above is sent for every
                        ' 71138 setting, so the quantity and the active test always agree for
                        ' child rows.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                ' Children are addressed by their own article number, not by
                                ' Artikelnummer_AuspraegungID.
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """}]}"
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                ' For example, a child "1000-RED" with instock 6 sends
                                ' {"variants":[{"number":"1000-RED","instock":"6","active":1}]} to
                                ' the parent's shop id.
                                If instock > 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """,""active"":1}]}"
                                    ' The flag again lands on the parent's jaldetoWebshopArtikel row,
                                    ' so the last child returned decides it. These queries sort
                                    ' only by the parent number, so the order among children is
                                    ' not fixed.
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """,""active"":0}]}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                ' The LookupAbverkauf check uses the parent's number, so all
                                ' children of one parent share its result.
                                If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                    If instock > 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """,""active"":1}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """,""active"":0}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    ' A rejected child gets no active key, and the parent's
                                    ' IstSichtbar stays unchanged.
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """}]}"
                                End If
                            End If

                        Else
                            ' When property 71135 is non-zero, the quantity is recomputed per
                            ' child. A parent StueckBestandU of 0 calls getDispoBestand with the
                            ' child's number and AuspraegungID; otherwise InstockVarOVM is used.
                            ' The visibility test below uses this recomputed value.
                            If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                instock = getDispoBestand(oRs("VariantenArtikelnummer"), CInt(oRs("AuspraegungID")), dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                            Else
                                ' InstockVarOVM receives the same recordset row that carries the
                                ' child's number and AuspraegungID.
                                instock = ArticleValues.InstockVarOVM(oRs, WebshopID)
                            End If
                            ' From here on, the recomputed value replaces the one set before the
                            ' child test. A child whose earlier instock was 0 is activated when
                            ' its recomputed figure is above 0.
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """}]}"
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                If instock > 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """,""active"":1}]}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """,""active"":0}]}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                    If instock > 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """,""active"":1}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """,""active"":0}]}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""variants"":[{""number"":""" & ConversionHelper.ToString(oRs("VariantenArtikelnummer")) & """,""instock"":""" & instock & """}]}"
                                End If
                            End If

                        End If
                    Else
                        ' A parent without child rows is sent through mainDetail with the stock
                        ' computed above.
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71135)) = 0 Then
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                If instock > 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                    If instock > 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                                End If
                            End If
                        Else
                            ' The recomputed value feeds both the quantity and the visibility test
                            ' here. In the branches for articles without variants, the test uses
                            ' the earlier instock instead.
                            If ConversionHelper.ToInt32(oData.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'")) = 0 Then
                                ' Passes the parent's own number with AuspraegungID 0. The child
                                ' branch, by contrast, passes the child's number and the row's
                                ' AuspraegungID.
                                instock = getDispoBestand(oRs("Artikelnummer"), 0, dtAvailableFrom, dtShipmentTime, dtReleaseDate)
                            Else
                                ' When StueckBestandU is non-zero, the parent row takes its figure
                                ' from ArticleValues.Instock, not from InstockVarOVM.
                                instock = ArticleValues.Instock(oRs, WebshopID)
                            End If
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = 0 Then
                                sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -1 Then
                                ' For example, a getDispoBestand result of 0 for the parent sends
                                ' instock "0" with active 0 and writes 0 to IstSichtbar.
                                If instock > 0 Then
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                    sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                    DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                End If
                            ElseIf ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71138)) = -2 Then
                                If LookupAbverkauf(oRs("Artikelnummer"), WebshopID) = True Then
                                    If instock > 0 Then
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":1,""mainDetail"":{""instock"":""" & instock & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=-1 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    Else
                                        sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""active"":0,""mainDetail"":{""instock"":""" & instock & """}}"
                                        sSQL = "UPDATE jaldetoWebshopArtikel SET IstSichtbar=0 WHERE Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(oRs("Artikelnummer")), "'", "''") & "'"
                                        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                                    End If
                                Else
                                    sUrl = sUrlAuth & "&mode=15&id=articles/" & id & "&data={""mainDetail"":{""instock"":""" & instock & """}}"
                                End If
                            End If
                        End If
                    End If

                End If

            End If
            ' The whole update travels as one GET request. A network failure or a non-success
            ' status raises a WebException that ends the run at this row. Earlier rows are already
            ' updated, and Uploaddatum is not written.
            sOut = oClient.DownloadString(sUrl)
            ' The loop never yields to the message queue, so the bar, the form and the label are
            ' repainted explicitly.
            ProgressBar.PerformStep()
            ' Redraws the bar at once. Otherwise the step would only appear when the message loop
            ' runs again, which happens after the whole method returns.
            ProgressBar.Refresh()
            ' Repaints the whole form, including lblAnzahl with the text set at the start of this
            ' row.
            Me.Refresh()
            ' The recordset advances before the counter increments, so iCounter always names the
            ' next row shown in the label.
            oRs.MoveNext()
            ' After the last row this holds RecordCount + 1, but the label is not updated again,
            ' so it keeps showing "[N / N]".
            iCounter += 1
        Loop

        ' The recordset is closed only after a complete pass. Early exits and exceptions skip this
        ' line.
        oRs.Close()

        ' Close does not leave the method, so the statements below still run after the form
        ' closes.
        Me.Close()
        ' The date is rendered in the current culture's format, so the database must accept that
        ' text. The stamp covers the whole webshop, even when the run was limited by category or
        ' storage place.
        sSQL = "UPDATE jaldetoWebshop SET Uploaddatum='" & Now & "' WHERE WebshopID=" & WebshopID & " AND Mandant=" & _mandant.Id & ""
        ' Runs on the Mandant's main connection after the form has been asked to close. If it
        ' throws, the success message below is not shown.
        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
        ' This is reached only when every row was sent without an early exit or exception.
        MsgBox("Die Lagerbestände wurden aktualisiert!", MsgBoxStyle.Information, "Aktualisierung Lagerbestände")

    End Sub

End Class
