' Computes the stock figure for an article variant, taken either from warehouse stock or from a
' dispo quantity depending on mandant property 71135. For bills of materials it also works out how
' many complete sets the components allow. InstockVar reads one article row and chooses the
' source. get_StuecklistenLagerbestand loads a bill's component rows, resolves each component's
' stock (recursing into nested bills), divides it by the quantity needed per set and keeps the
' smallest result. Both depend on module state shared across the partial module: _mandant, sLager
' (a list placed inside an SQL IN clause) and dtAppDate.
#Region "Imports"

Imports System.Globalization
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Entities
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Wawi.Tools
Imports Sagede.OfficeLine.Wawi.Tools.Entities

#End Region ' Imports

Partial Friend Module ArticleValues

#Region "Functions"

    ''' <summary>
    ''' Returns how many sets of bill sStuecklistenArtikelnummer the component stock covers. iMode 1
    ''' uses variant stock, 2 sums place stock over sLager, and 3 uses dispo. Any other mode reaches
    ''' the end without a Return and gives the Decimal default 0. iWebshopID is only handed on to
    ''' recursive calls.
    ''' </summary>
    Private Function get_StuecklistenLagerbestand(iWebshopID As Integer, iMode As Integer, sStuecklistenArtikelnummer As String) As Decimal
        Dim oGenericConnection = _mandant.MainDevice.GenericConnection
        Dim oGenericDataLookup As New GenericDataLookup(oGenericConnection)

        Dim sSQL As String
        ' Only rows with Menge>0 are loaded, which keeps the later divisions by lMengeSt from
        ' dividing by zero. Apostrophes are doubled so the article number fits inside the quoted
        ' literal.
        sSQL = "SELECT * FROM KHKArtikelStueckliste WHERE Mandant=" & _mandant.Id & " AND Stueckliste='" & Replace(ConversionHelper.ToString(sStuecklistenArtikelnummer), "'", "''") & "' AND Menge>0"
        Dim rsStuecklistenartikel As New GenericRecordset(_mandant.MainDevice)
        rsStuecklistenartikel.Open(sSQL, False)

        ' A bill with no positive-quantity components returns 0 here, before the minimum loops
        ' below, which read slot 0 of their arrays.
        If rsStuecklistenartikel.EOF Then
            rsStuecklistenartikel.Close()
            Return 0
        End If

        Dim sArtikel() As String = Nothing
        Dim iVariante() As Integer = Nothing
        Dim lMengeSt() As Decimal = Nothing
        ' The three arrays run in parallel and grow by one slot per component row. index ends on
        ' the last filled slot, so every later loop runs 0 To index.
        Dim index As Integer = -1

        Do Until rsStuecklistenartikel.EOF
            index = index + 1
            ReDim Preserve sArtikel(index)
            ReDim Preserve iVariante(index)
            ReDim Preserve lMengeSt(index)
            sArtikel(index) = ConversionHelper.ToString(rsStuecklistenartikel("Element"))
            iVariante(index) = ConversionHelper.ToInt32(rsStuecklistenartikel("AuspraegungID"))
            lMengeSt(index) = ConversionHelper.ToDecimal(rsStuecklistenartikel("Menge"))

            rsStuecklistenartikel.MoveNext()
        Loop
        rsStuecklistenartikel.Close()
        rsStuecklistenartikel = Nothing

        If iMode = 1 Then '--- verfügbarer Lagerbestand
            Dim verfuegbar() As Decimal = Nothing
            Dim i As Integer
            For i = 0 To index
                ReDim Preserve verfuegbar(i)
                ' Stuecklistentyp 0 means a plain component whose stock is read directly. Any
                ' other value is resolved by a recursive call with the same mode, so that result
                ' already counts sets of the sub-bill.
                If ConversionHelper.ToInt32(oGenericDataLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'")) = 0 Then
                    verfuegbar(i) = ConversionHelper.ToDecimal(oGenericDataLookup.GetDecimal("Lagerbestand", "KHKArtikelVarianten", "Mandant=" & _mandant.Id & " AND AuspraegungID=" & iVariante(i) & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'"))
                    ' When the base unit and the storage unit differ, the stock is multiplied by
                    ' UmrechnungsFaktorLME to put it into the other unit before dividing by the
                    ' per-set quantity.
                    If ConversionHelper.ToString(oGenericDataLookup.GetString("Basismengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'")) <> ConversionHelper.ToString(oGenericDataLookup.GetString("Lagermengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'")) Then
                        verfuegbar(i) = verfuegbar(i) * ConversionHelper.ToDecimal(oGenericDataLookup.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'"))
                    End If
                Else
                    verfuegbar(i) = get_StuecklistenLagerbestand(iWebshopID, 1, sArtikel(i))
                End If
                ' Dividing by the quantity per set turns stock into sets. For example, 10 in stock
                ' with 2 needed per set gives 5.
                verfuegbar(i) = verfuegbar(i) / lMengeSt(i)
            Next i
            ' The scarcest component limits the bill. If A gives 5 and B gives 7/3 ≈ 2.33, the
            ' result is 2.33. Nothing is rounded, so fractional sets can be returned.
            Dim minVerfuegbar As Decimal = verfuegbar(0)
            For i = 0 To index
                If verfuegbar(i) < minVerfuegbar Then minVerfuegbar = verfuegbar(i)
            Next i
            Return minVerfuegbar

        ElseIf iMode = 2 Then '--- physischer Lagerbestand
            Dim physisch() As Decimal = Nothing
            Dim i As Integer
            For i = 0 To index
                ReDim Preserve physisch(i)
                If ConversionHelper.ToInt32(oGenericDataLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'")) = 0 Then
                    ' Unlike mode 1, stock here is the sum of Bestand over the places listed in
                    ' sLager for this variant.
                    physisch(i) = ConversionHelper.ToDecimal(oGenericDataLookup.Sum("Bestand", "KHKLagerplatzbestaende", "Mandant=" & _mandant.Id & " AND PlatzID IN (" & sLager & ") AND AuspraegungID=" & iVariante(i) & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'"))
                    If ConversionHelper.ToString(oGenericDataLookup.GetString("Basismengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'")) <> ConversionHelper.ToString(oGenericDataLookup.GetString("Lagermengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'")) Then
                        physisch(i) = physisch(i) * ConversionHelper.ToDecimal(oGenericDataLookup.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'"))
                    End If
                Else
                    physisch(i) = get_StuecklistenLagerbestand(iWebshopID, 2, sArtikel(i))
                End If
                physisch(i) = physisch(i) / lMengeSt(i)
            Next i
            Dim minPhysisch As Decimal = physisch(0)
            For i = 0 To index
                If physisch(i) < minPhysisch Then minPhysisch = physisch(i)
            Next i
            Return minPhysisch

        ElseIf iMode = 3 Then '--- Dispo
            Dim lDispo() As Decimal = Nothing
            Dim dispoSaetze() As Decimal = Nothing
            Dim i As Integer
            For i = 0 To index
                ReDim Preserve lDispo(i)
                If ConversionHelper.ToInt32(oGenericDataLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel(i), "'", "''") & "'")) = 0 Then
                    Dim dtLieferdatum As Date
                    Dim iKWDate As Integer
                    Dim dtDateFrom As Date
                    Dim dtDateUntil As Date
                    ' If properties 71146, 71151 and 71152 are all 0, every date equals dtAppDate.
                    ' Otherwise each value is a day offset from dtAppDate. For example, 71146 = 3
                    ' puts the delivery date three days later, and 71151 = -2 starts the window
                    ' two days earlier.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)) = 0 Then
                        dtLieferdatum = dtAppDate
                        iKWDate = iAppDateKW
                        dtDateFrom = dtAppDate
                        dtDateUntil = dtAppDate
                    Else
                        dtLieferdatum = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                        iKWDate = CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtLieferdatum, CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                        dtDateFrom = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                        dtDateUntil = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)
                    End If
                    lDispo(i) = getDispoBestand(sArtikel(i), iVariante(i), dtLieferdatum, dtDateFrom, dtDateUntil)
                Else
                    lDispo(i) = get_StuecklistenLagerbestand(iWebshopID, 3, sArtikel(i))
                End If
                ' Any component with no positive dispo ends the whole bill with 0 at once, so the
                ' set loop below only ever divides positive amounts.
                If lDispo(i) <= 0 Then
                    Return 0
                End If
            Next i
            For i = 0 To index
                ReDim Preserve dispoSaetze(i)
                dispoSaetze(i) = lDispo(i) / lMengeSt(i)
                ' Having less than one full set of any component also returns 0. Above that, the
                ' minimum is returned and may be fractional, for example 2.5.
                If dispoSaetze(i) < 1 Then
                    Return 0
                End If
            Next i
            Dim minDispo As Decimal = dispoSaetze(0)
            For i = 0 To index
                If dispoSaetze(i) < minDispo Then minDispo = dispoSaetze(i)
            Next i
            Return minDispo
        End If
    End Function

    Public Function InstockVar(ByVal rs As IGenericRecordset) As Decimal
        Dim lBestand As Decimal = 0

        ' The value "0" selects physical stock. Any other value selects the dispo calculation.
        If _mandant.PropertyManager.GetValue(71135) = "0" Then
            ' sLager "0" means there is no place filter, so the row's own Lagerbestand is returned
            ' as is and skips the UmrechnungsfaktorGP division below.
            If sLager = "0" Then
                Return ConversionHelper.ToDecimal(rs("Lagerbestand"))
            Else
                Dim oGenericConnection = _mandant.MainDevice.GenericConnection
                Dim oGenericDataLookup As New GenericDataLookup(oGenericConnection)
                ' Sums Bestand across the listed places for this variant and article number.
                lBestand = ConversionHelper.ToDecimal(oGenericDataLookup.Sum("Bestand", "KHKLagerplatzbestaende", "Mandant=" & _mandant.Id & " AND PlatzID IN (" & sLager & ") AND AuspraegungID=" & rs("AuspraegungID") & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "'", True))
                ' When property 71144 is -1, stock is divided by UmrechnungsfaktorGP, but only for
                ' factors above 1. For example, 24 with factor 12 gives 2. A factor of 1 or less
                ' leaves the stock unchanged.
                If _mandant.PropertyManager.GetValue(71144) = -1 Then
                    If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then lBestand = lBestand / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                End If
                Return lBestand
            End If
        Else
            Dim dtLieferdatum As Date
            Dim iKWDate As Integer
            Dim dtDateFrom As Date
            Dim dtDateUntil As Date
            ' Builds the same date window as the dispo branch of get_StuecklistenLagerbestand,
            ' from the same three properties.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)) = 0 Then
                dtLieferdatum = dtAppDate
                iKWDate = iAppDateKW
                dtDateFrom = dtAppDate
                dtDateUntil = dtAppDate
            Else
                dtLieferdatum = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                iKWDate = CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtLieferdatum, CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                dtDateFrom = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                dtDateUntil = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)
            End If
            ' Article number and variant are taken straight from the row and passed to
            ' getDispoBestand with the computed dates.
            lBestand = getDispoBestand(CStr(rs("Artikelnummer")), CInt(rs("AuspraegungID")), dtLieferdatum, dtDateFrom, dtDateUntil)
            ' The same optional UmrechnungsfaktorGP division as in the place-stock branch is
            ' applied to the dispo quantity.
            If _mandant.PropertyManager.GetValue(71144) = -1 Then
                If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then lBestand = lBestand / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
            End If
            Return lBestand
        End If
    End Function

#End Region ' Functions

End Module
