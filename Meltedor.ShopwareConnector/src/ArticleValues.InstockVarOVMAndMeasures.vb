' Computes the per-article values sent to the webshop: available stock, reorder level, weight,
' dimensions, EAN and purchase unit, all read from the article row passed in as rs. Stock is
' either the article's stored stock, a sum over the stock locations listed in sLager, or a
' disposition figure from getDispoBestand; numbered mandant settings read through PropertyManager
' pick which one. For a bill-of-materials parent, stock becomes the smallest number of parents its
' components can cover, recursing through get_StuecklistenLagerbestand for nested lists. The
' module-level _mandant, sLager, dtAppDate and iAppDateKW must be set before any property is read.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.Text
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Entities
Imports Sagede.OfficeLine.Data.Model
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Shared.Security
Imports Sagede.OfficeLine.Wawi.BelegEngine
Imports jaldeto.Shopware81

Partial Module ArticleValues

    ''' <summary>
    ''' Setting StueckBestandU to zero for the parent article (VaterArtikelnummer) in the webshop
    ''' article table takes the plain-stock path for rs's own Artikelnummer. Any other value treats
    ''' Artikelnummer as a bill-of-materials parent. Either path may divide the result by
    ''' UmrechnungsfaktorGP at the end.
    ''' </summary>
    Public ReadOnly Property InstockVarOVM(rs As IGenericRecordset, WebshopID As Integer) As Decimal
        Get
            Dim VaterSTKL() As String
            Dim VaterSTKLAusp() As Integer
            Dim VaterSTKLMenge() As Decimal
            Dim tCount As Integer
            Dim dBestand As Decimal
            Dim lSLBestand() As Decimal
            Dim lSLDispo() As Decimal
            Dim hMin As Decimal
            Dim tDateAppKalk As Date
            Dim tIntAppKalkKW As Integer
            Dim dtLieferdatum As DateTime
            Dim iLieferKW As Integer
            Dim dtSDate As DateTime
            Dim dtEDate As DateTime
            Dim dtSTermDelivery As DateTime
            Dim dtETermDelivery As DateTime

            Dim oGenericConnection As Sagede.OfficeLine.Data.IGenericConnection
            ' One lookup object on the mandant's main connection serves every single-value query
            ' below, including those made once per component.
            oGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim oGenericDataLookup As New GenericDataLookup(oGenericConnection)

            ' Single quotes in article numbers are doubled so the number can be embedded in the
            ' SQL string literal; each later query does the same.
            If ConversionHelper.ToInt32(oGenericDataLookup.GetInt32("StueckBestandU", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("VaterArtikelnummer")), "'", "''") & "'")) = 0 Then
                ' Setting 71135 equal to "0" selects stored stock figures, and any other value
                ' selects disposition stock via getDispoBestand.
                If _mandant.PropertyManager.GetValue(71135) = "0" Then
                    ' sLager "0" means no location filter. Any other value is pasted verbatim into
                    ' an IN (...) clause, so it must be a comma-separated list of PlatzID values.
                    If sLager = "0" Then
                        dBestand = ConversionHelper.ToDecimal(rs("Lagerbestand"))
                        ' Only when setting 71144 is -1 and the factor exceeds 1 is stock
                        ' converted, e.g. 24 pieces with UmrechnungsfaktorGP 6 gives 4. Factors of
                        ' 1 or less, including 0, leave the value unchanged, which also avoids
                        ' division by zero.
                        If _mandant.PropertyManager.GetValue(71144) = -1 Then
                            If ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) > 1 Then
                                dBestand = dBestand / ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP"))
                            End If
                        End If
                        Return dBestand
                    Else

                        Dim rsLager As IGenericRecordset
                        ' Only rows with AuspraegungID=0 are summed, so variant-specific location
                        ' stock of this article is not counted here.
                        Dim sSQL As String = "SELECT SUM(Bestand) AS Bestand FROM KHKLagerplatzbestaende WHERE Mandant=" & _mandant.Id & " AND PlatzID IN (" & sLager & ") AND AuspraegungID=0 AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs.Item("Artikelnummer")), "'", "''") & "'"
                        rsLager = New GenericRecordset(DirectCast(_mandant.MainDevice, IGenericDevice))
                        rsLager.Open(sSQL, False)
                        If Not rsLager.EOF() Then
                            dBestand = ConversionHelper.ToDecimal(rsLager("Bestand"))

                            If _mandant.PropertyManager.GetValue(71144) = -1 Then
                                If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) > 1 Then
                                    dBestand = dBestand / ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP"))
                                End If
                            End If
                            Return dBestand
                        Else
                            Return 0
                        End If
                    End If
                Else

                    ' The three offsets are day counts added to dtAppDate: 71146 for the delivery
                    ' date, 71151 and 71152 for the start and end of the term window. When all are
                    ' zero, the dates equal dtAppDate anyway, and only the week number is taken
                    ' from iAppDateKW instead of being recomputed. Example: offsets 3, 0, 14 on
                    ' the 10th give delivery on the 13th and a window from the 10th to the 24th.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)) = 0 Then
                        dtLieferdatum = dtAppDate
                        iLieferKW = iAppDateKW
                        dtSTermDelivery = dtAppDate
                        dtETermDelivery = dtAppDate
                    Else
                        dtLieferdatum = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                        ' The week number uses the current culture's calendar with Monday-started,
                        ' first-full-week numbering.
                        iLieferKW = CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dtLieferdatum, CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                        dtSTermDelivery = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                        dtETermDelivery = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)
                    End If
                    ' Variant ID 0 asks for the disposition of the article itself rather than of
                    ' one of its variants.
                    dBestand = getDispoBestand(CStr(rs.Item("Artikelnummer")), 0, dtLieferdatum, dtSTermDelivery, dtETermDelivery)
                    If _mandant.PropertyManager.GetValue(71144) = -1 Then
                        If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) > 1 Then
                            dBestand = dBestand / ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP"))
                        End If
                    End If
                    Return dBestand
                End If


            Else

                Dim rsStueckliste As GenericRecordset
                Dim sSQL As String
                ' Starts at -1 so the first component lands at index 0. After the loop it holds
                ' the last valid index, which the For loops below use as their upper bound.
                Dim ListCount As Integer = -1

                ' Menge>0 excludes zero quantities, so every later division by VaterSTKLMenge has
                ' a positive divisor.
                sSQL = "SELECT * FROM KHKArtikelStueckliste WHERE Mandant=" & _mandant.Id & " AND Stueckliste='" & Replace(ConversionHelper.ToString(rs.Item("Artikelnummer")), "'", "''") & "' AND Menge>0"
                rsStueckliste = New GenericRecordset(DirectCast(_mandant.MainDevice, IGenericDevice))
                rsStueckliste.Open(sSQL, False)
                ' A parent without qualifying components reports no stock.
                If rsStueckliste.EOF Then
                    Return 0
                End If

                ' Element, AuspraegungID and Menge are kept in three parallel arrays that share
                ' one index per component.
                Do While Not rsStueckliste.EOF
                    ListCount += 1
                    ReDim Preserve VaterSTKL(ListCount)
                    ReDim Preserve VaterSTKLAusp(ListCount)
                    ReDim Preserve VaterSTKLMenge(ListCount)
                    VaterSTKL(ListCount) = ConversionHelper.ToString(rsStueckliste("Element"))
                    VaterSTKLAusp(ListCount) = ConversionHelper.ToInt32(rsStueckliste("AuspraegungID"))
                    VaterSTKLMenge(ListCount) = ConversionHelper.ToDecimal(rsStueckliste("Menge"))
                    rsStueckliste.MoveNext()
                Loop
                rsStueckliste.Close()
                rsStueckliste = Nothing

                If _mandant.PropertyManager.GetValue(71135) = "0" Then
                    If sLager = "0" Then
                        For tCount = 0 To ListCount
                            ReDim Preserve lSLBestand(tCount)
                            Dim sElement As String = Replace(VaterSTKL(tCount), "'", "''")
                            ' Stuecklistentyp 0 marks a plain component. Its stock is read from
                            ' the variant table for the component's AuspraegungID. A component
                            ' that is itself a list is resolved recursively, with mode 1 here, 2
                            ' for the location path and 3 for the disposition path.
                            If ConversionHelper.ToInt32(oGenericDataLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & ConversionHelper.ToString(sElement) & "'")) = 0 Then
                                lSLBestand(tCount) = ConversionHelper.ToDecimal(oGenericDataLookup.GetDecimal("Lagerbestand", "KHKArtikelVarianten", "Mandant=" & _mandant.Id & " AND AuspraegungID=" & VaterSTKLAusp(tCount) & " AND Artikelnummer='" & sElement & "'"))
                                ' When base and stock units differ, stock is scaled by
                                ' UmrechnungsFaktorLME, e.g. 5 stock units at factor 12 become 60
                                ' base units, before dividing by the list quantity.
                                If ConversionHelper.ToString(oGenericDataLookup.GetString("Basismengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & sElement & "'")) <> ConversionHelper.ToString(oGenericDataLookup.GetString("Lagermengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & sElement & "'")) Then
                                    lSLBestand(tCount) = lSLBestand(tCount) * ConversionHelper.ToDecimal(oGenericDataLookup.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & sElement & "'"))
                                End If
                            Else
                                lSLBestand(tCount) = get_StuecklistenLagerbestand(WebshopID, 1, VaterSTKL(tCount))
                            End If
                            ' Turns component stock into the number of parents it can supply, e.g.
                            ' 10 in stock at 2 per parent gives 5. The result is not rounded, so 7
                            ' at 2 per parent gives 3.5.
                            lSLBestand(tCount) = lSLBestand(tCount) / VaterSTKLMenge(tCount)
                        Next
                        ' The parent's stock is the smallest per-component coverage: components
                        ' covering 5, 3 and 8 parents give 3.
                        hMin = lSLBestand(0)
                        For tCount = 0 To ListCount
                            If lSLBestand(tCount) < hMin Then hMin = lSLBestand(tCount)
                        Next
                        If _mandant.PropertyManager.GetValue(71144) = -1 Then
                            If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) > 1 Then
                                hMin = hMin / ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP"))
                            End If
                        End If
                        Return hMin
                    Else
                        For tCount = 0 To ListCount
                            ReDim Preserve lSLBestand(tCount)
                            Dim sElement As String = Replace(VaterSTKL(tCount), "'", "''")
                            If ConversionHelper.ToInt32(oGenericDataLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & ConversionHelper.ToString(sElement) & "'")) = 0 Then
                                ' Same calculation as the branch above, except component stock is
                                ' summed over the sLager locations for the component's variant.
                                lSLBestand(tCount) = ConversionHelper.ToDecimal(oGenericDataLookup.Sum("Bestand", "KHKLagerplatzbestaende", "Mandant=" & _mandant.Id & " AND PlatzID IN (" & sLager & ") AND AuspraegungID=" & VaterSTKLAusp(tCount) & " AND Artikelnummer='" & sElement & "'"))
                                If ConversionHelper.ToString(oGenericDataLookup.GetString("Basismengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & sElement & "'")) <> ConversionHelper.ToString(oGenericDataLookup.GetString("Lagermengeneinheit", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & sElement & "'")) Then
                                    lSLBestand(tCount) = lSLBestand(tCount) * ConversionHelper.ToDecimal(oGenericDataLookup.GetDecimal("UmrechnungsFaktorLME", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & sElement & "'"))
                                End If
                            Else
                                lSLBestand(tCount) = get_StuecklistenLagerbestand(WebshopID, 2, VaterSTKL(tCount))
                            End If
                            lSLBestand(tCount) = lSLBestand(tCount) / VaterSTKLMenge(tCount)
                        Next
                        hMin = lSLBestand(0)
                        For tCount = 0 To ListCount
                            If lSLBestand(tCount) < hMin Then hMin = lSLBestand(tCount)
                        Next
                        If _mandant.PropertyManager.GetValue(71144) = -1 Then
                            If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) > 1 Then
                                hMin = hMin / ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP"))
                            End If
                        End If
                        Return hMin
                    End If
                Else
                    ' Disposition path. Each component's dates are recomputed from the same
                    ' settings, so every iteration gets identical dates.
                    For tCount = 0 To ListCount
                        ReDim Preserve lSLDispo(tCount)
                        Dim sElement As String = Replace(VaterSTKL(tCount), "'", "''")
                        If ConversionHelper.ToInt32(oGenericDataLookup.GetInt32("Stuecklistentyp", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & ConversionHelper.ToString(sElement) & "'")) = 0 Then
                            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)) = 0 And ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)) = 0 Then
                                tDateAppKalk = dtAppDate
                                tIntAppKalkKW = iAppDateKW
                                dtSDate = dtAppDate
                                dtEDate = dtAppDate
                            Else
                                tDateAppKalk = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71146)), dtAppDate)
                                tIntAppKalkKW = CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(tDateAppKalk, CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
                                dtSDate = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71151)), dtAppDate)
                                dtEDate = DateAdd("d", ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71152)), dtAppDate)
                            End If
                            lSLDispo(tCount) = getDispoBestand(VaterSTKL(tCount), VaterSTKLAusp(tCount), tDateAppKalk, dtSDate, dtEDate)
                        Else

                            ' Nested lists are resolved through get_StuecklistenLagerbestand in
                            ' mode 3.
                            lSLDispo(tCount) = get_StuecklistenLagerbestand(WebshopID, 3, VaterSTKL(tCount))
                        End If
                        ' A single component with zero or negative disposition makes the whole
                        ' parent unavailable and ends the loop early.
                        If lSLDispo(tCount) <= 0 Then
                            Return 0
                        End If
                    Next
                    ' The second pass rejects coverage of 1 or less. For example, disposition 4
                    ' with quantity 4 gives exactly 1 and returns 0, so in this path at least one
                    ' component must cover more than one parent.
                    For tCount = 0 To ListCount
                        ReDim Preserve lSLBestand(tCount)
                        lSLBestand(tCount) = lSLDispo(tCount) / VaterSTKLMenge(tCount)
                        If lSLBestand(tCount) <= 1 Then
                            Return 0
                        End If
                    Next

                    ' The minimum coverage is then converted by UmrechnungsfaktorGP exactly as in
                    ' the stored-stock branches.
                    hMin = lSLBestand(0)
                    For tCount = 0 To ListCount
                        If lSLBestand(tCount) < hMin Then hMin = lSLBestand(tCount)
                    Next
                    If _mandant.PropertyManager.GetValue(71144) = -1 Then
                        If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) > 1 Then
                            hMin = hMin / ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP"))
                        End If
                    End If
                    Return hMin
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the article's reorder level (Meldebestand). Any non-zero value of setting 71144, not
    ''' only -1, takes the converting path. Example: 12 with factor 4 gives 3.
    ''' </summary>
    Public ReadOnly Property [Stockmin](rs As IGenericRecordset) As Decimal
        Get

            Dim dStockmin As Decimal = Nothing

            'Meldebestand
            If _mandant.PropertyManager.GetValue(71144) = 0 Then
                Return ConversionHelper.ToDecimal(rs.Item("Meldebestand"))
            Else
                dStockmin = ConversionHelper.ToDecimal(rs.Item("Meldebestand"))
                If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) > 1 Then
                    dStockmin = dStockmin / ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP"))
                End If
                Return dStockmin
            End If
        End Get
    End Property

    ''' <summary>
    ''' With setting 71144 non-zero and GrundpreisBasis non-zero, weight is scaled by
    ''' UmrechnungsfaktorGP / GrundpreisBasis. Example: weight 2, factor 3, basis 2 gives 3.
    ''' </summary>
    Public ReadOnly Property [Weight](rs As IGenericRecordset) As String
        Get

            Dim sWeight As String

            If _mandant.PropertyManager.GetValue(71144) = 0 Then
                sWeight = ConversionHelper.ToString(rs.Item("Gewicht"))
            Else
                sWeight = ConversionHelper.ToString(rs.Item("Gewicht"))
                If ConversionHelper.ToDecimal(rs.Item("GrundpreisBasis")) <> 0 Then
                    ' CDbl parses and CStr formats using the current culture, so under a
                    ' comma-decimal culture the intermediate string still contains a comma until
                    ' the replace below.
                    sWeight = CStr(CDbl(sWeight) * ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) / ConversionHelper.ToDecimal(rs.Item("GrundpreisBasis")))
                End If

            End If

            ' The decimal comma is replaced by a dot, and an empty value becomes "0", so the
            ' webshop always receives a dot-decimal number string.
            sWeight = Replace(sWeight, ",", ".")
            If sWeight = "" Then Return "0" Else Return sWeight

        End Get
    End Property

    ''' <summary>
    ''' Breite is sent as a dot-decimal string, with an empty column reported as "0".
    ''' </summary>
    Public ReadOnly Property [Width](rs As IGenericRecordset) As String
        Get

            Dim sWidth As String
            sWidth = ConversionHelper.ToString(rs.Item("Breite"))
            sWidth = Replace(sWidth, ",", ".")
            If sWidth = "" Then Return "0" Else Return sWidth

        End Get
    End Property

    ''' <summary>
    ''' Same normalisation as Width, applied to Laenge.
    ''' </summary>
    Public ReadOnly Property [Length](rs As IGenericRecordset) As String
        Get

            Dim sLen As String
            sLen = ConversionHelper.ToString(rs.Item("Laenge"))
            sLen = Replace(sLen, ",", ".")
            If sLen = "" Then Return "0" Else Return sLen

        End Get
    End Property

    ''' <summary>
    ''' Same normalisation as Width, applied to Hoehe.
    ''' </summary>
    Public ReadOnly Property [Height](rs As IGenericRecordset) As String
        Get

            Dim sHeight As String
            sHeight = ConversionHelper.ToString(rs.Item("Hoehe"))
            sHeight = Replace(sHeight, ",", ".")
            If sHeight = "" Then Return "0" Else Return sHeight

        End Get
    End Property

    Public ReadOnly Property EAN(rs As IGenericRecordset) As String
        Get
            Return ConversionHelper.ToString(rs.Item("EANNummer"))
        End Get
    End Property

    ''' <summary>
    ''' Setting 71100 chooses the factor: UmrechnungsfaktorVK when it is 0, UmrechnungsfaktorGP
    ''' otherwise. Setting 71145 decides whether a factor of 1 is sent. When 71145 is 0, a factor of
    ''' exactly 1 falls through to an empty string; otherwise the factor is always returned, e.g.
    ''' "1".
    ''' </summary>
    Public ReadOnly Property [Purchaseunit](rs As IGenericRecordset) As String
        Get

            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71145)) = 0 Then
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71100)) = 0 Then
                    If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorVK")) <> 1 Then
                        Return ConversionHelper.ToString(Replace(ConversionHelper.ToString(rs.Item("UmrechnungsfaktorVK")), ",", "."))
                    End If
                Else
                    If ConversionHelper.ToDecimal(rs.Item("UmrechnungsfaktorGP")) <> 1 Then
                        Return ConversionHelper.ToString(Replace(ConversionHelper.ToString(rs.Item("UmrechnungsfaktorGP")), ",", "."))
                    End If
                End If
            Else
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71100)) = 0 Then
                    Return ConversionHelper.ToString(Replace(ConversionHelper.ToString(rs.Item("UmrechnungsfaktorVK")), ",", "."))
                Else
                    Return ConversionHelper.ToString(Replace(ConversionHelper.ToString(rs.Item("UmrechnungsfaktorGP")), ",", "."))
                End If
            End If

            ' Reached only when 71145 is 0 and the chosen factor equals 1.
            Return String.Empty

        End Get
    End Property

End Module
