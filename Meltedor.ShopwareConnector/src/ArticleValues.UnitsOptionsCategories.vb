' Derives webshop values for one article from its recordset row: a reference unit for the base
' price, a pack unit, a shipping-free flag, a configurator option name and a list of category ids.
' Each property takes the caller's recordset and reads its own fields by name, with no state
' passed between them. Mandant settings fetched through _mandant.PropertyManager pick which fields
' and branches apply, and _mandant.Id limits every lookup to the current mandant. confoptionname
' and CatIds open their own recordsets on _mandant.MainDevice and close them before returning, so
' the caller's recordset position is never moved.
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Sagede.Core.Tools
Imports Newtonsoft.Json
Imports Sagede.OfficeLine.Wawi.BelegEngine

Partial Module ArticleValues
    ''' <summary>
    ''' Returns GrundpreisBasis as text, or an empty string. When setting 71145 is nonzero the basis
    ''' is returned unchanged, whichever value 71100 has. Otherwise it is returned only if the basis
    ''' is nonzero and the conversion factor differs from 1. For example, basis 100 with factor 1
    ''' gives an empty string, and basis 100 with factor 0.5 gives "100".
    ''' </summary>
    Public ReadOnly Property Referenceunit(ByVal rs As IGenericRecordset) As String
        Get
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71145)) = 0 Then
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71100)) = 0 Then
                    ' With setting 71100 at zero the sales factor UmrechnungsfaktorVK is tested,
                    ' and in the Else branch the base-price factor UmrechnungsfaktorGP is tested.
                    If ConversionHelper.ToDecimal(rs("GrundpreisBasis")) <> 0 And ConversionHelper.ToDecimal(rs("UmrechnungsfaktorVK")) <> 1 Then
                        Return ConversionHelper.ToString(rs("GrundpreisBasis"))
                    End If
                Else
                    If ConversionHelper.ToDecimal(rs("GrundpreisBasis")) <> 0 And ConversionHelper.ToDecimal(rs("UmrechnungsfaktorGP")) <> 1 Then
                        Return ConversionHelper.ToString(rs("GrundpreisBasis"))
                    End If
                End If
            Else
                If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71100)) = 0 Then
                    Return ConversionHelper.ToString(rs("GrundpreisBasis"))
                Else
                    Return ConversionHelper.ToString(rs("GrundpreisBasis"))
                End If
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Mengeneinheit is preferred, and Verkaufsmengeneinheit is used only when Mengeneinheit is an
    ''' empty string. Setting 71071 decides between returning the raw unit code and its Bezeichnung
    ''' from KHKGruppen.
    ''' </summary>
    Public ReadOnly Property Packunit(ByVal rs As IGenericRecordset) As String
        Get
            Dim Connection As IGenericConnection = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim genericLookup As New GenericDataLookup(Connection)
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71071)) = 0 Then
                If ConversionHelper.ToString(rs("Mengeneinheit")) = "" Then
                    Return ConversionHelper.ToString(rs("Verkaufsmengeneinheit"))
                Else
                    Return ConversionHelper.ToString(rs("Mengeneinheit"))
                End If
            Else
                If ConversionHelper.ToString(rs("Mengeneinheit")) = "" Then
                    ' The unit code is looked up as a KHKGruppen row of Typ 40001 for this
                    ' mandant. Single quotes are doubled so the code stays inside the SQL string
                    ' literal.
                    Return ConversionHelper.ToString(genericLookup.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ=40001 AND Gruppe='" & ConversionHelper.ToString(rs("Verkaufsmengeneinheit")).Replace("'", "''") & "'"))
                Else
                    Return ConversionHelper.ToString(genericLookup.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ=40001 AND Gruppe='" & ConversionHelper.ToString(rs("Mengeneinheit")).Replace("'", "''") & "'"))
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property ShippingFree(ByVal rs As IGenericRecordset) As String
        Get
            ' Returns lowercase "true" or "false" text rather than a Boolean, so the caller
            ' receives a fixed string form.
            If ConversionHelper.ToBoolean(rs("Versandkostenfrei")) Then
                Return "true"
            Else
                Return "false"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Mode 1 reads variant values joined with the webshop's active variant rows for this article
    ''' and WebshopID. Any other mode reads tswiWebshopVarianten by the row's Option1 and Option2.
    ''' The returned text then passes through ReplaceZeichen.
    ''' </summary>
    Public ReadOnly Property confoptionname(ByVal rs As IGenericRecordset, ByVal WebshopID As Integer, ByVal VarConfGroup As String, ByVal Artikelnummer As String, ByVal mode As Integer) As String
        Get
            Dim FilterColArray = New List(Of String)()

            Dim sql, ausgabe As String
            Dim rsOpt As IGenericRecordset


            If mode = 1 Then
                sql = "SELECT KHKArtikelVarianten.*, KHKVariantenAuspraegungen.Auspraegung1, KHKVariantenAuspraegungen.Auspraegung2, KHKVariantenAuspraegungen.Variante, jaldetoWebshopArtikelVarianten.Aktiv FROM KHKArtikelVarianten INNER JOIN KHKVariantenAuspraegungen ON KHKArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID " &
               "INNER JOIN jaldetoWebshopArtikelVarianten ON KHKArtikelVarianten.Artikelnummer = jaldetoWebshopArtikelVarianten.Artikelnummer AND KHKVariantenAuspraegungen.AuspraegungID = jaldetoWebshopArtikelVarianten.AuspraegungID And KHKVariantenAuspraegungen.Mandant = jaldetoWebshopArtikelVarianten.Mandant " &
               "WHERE (KHKArtikelVarianten.Artikelnummer = '" & ConversionHelper.ToString(Artikelnummer).Replace("'", "''") & "') " &
               "AND (KHKArtikelVarianten.Mandant = " & _mandant.Id & ") AND (KHKVariantenAuspraegungen.Variante = '" & ReplaceHochkomma(ConversionHelper.ToString(rs("Variante"))) & "') AND jaldetoWebshopArtikelVarianten.Aktiv=-1 AND jaldetoWebshopArtikelVarianten.WebshopID=" & WebshopID &
               " AND KHKVariantenAuspraegungen.Auspraegung2='" & ReplaceHochkomma(ConversionHelper.ToString(rs("Option2"))) & "' AND " &
               "KHKVariantenAuspraegungen.Auspraegung1='" & ReplaceHochkomma(ConversionHelper.ToString(rs("Option1"))) & "'"
            Else
                ' When Option2 is an empty string, the query matches rows whose Option2 is NULL
                ' instead of comparing with an empty literal.
                If ConversionHelper.ToString(rs("Option2")) <> "" Then
                    sql = "SELECT * FROM tswiWebshopVarianten WHERE Aktiv=-1 AND Option1='" & ReplaceHochkomma(ConversionHelper.ToString(rs("Option1"))) & "' AND Option2='" & ReplaceHochkomma(ConversionHelper.ToString(rs("Option2"))) & "'"
                Else
                    sql = "SELECT * FROM tswiWebshopVarianten WHERE Aktiv=-1 AND Option1='" & ReplaceHochkomma(ConversionHelper.ToString(rs("Option1"))) & "' AND Option2 is NULL"
                End If
            End If
            rsOpt = New GenericRecordset(_mandant.MainDevice)
            rsOpt.Open(sql, False)
            While Not rsOpt.EOF
                ' The group test reads the caller's rs and not rsOpt, so every loop pass takes the
                ' same branch. ausgabe is overwritten on each pass, so the last returned row
                ' supplies the value. When VarConfGroup matches both Auspraegung1 and
                ' Auspraegung2, the first option wins.
                If rs("Auspraegung1") = VarConfGroup Then
                    If mode = 1 Then
                        ausgabe = ConversionHelper.ToString(rsOpt("Auspraegung1"))
                    Else
                        ausgabe = ConversionHelper.ToString(rsOpt("Option1"))
                    End If
                ElseIf rs("Auspraegung2") = VarConfGroup Then
                    If mode = 1 Then
                        ausgabe = ConversionHelper.ToString(rsOpt("Auspraegung2"))
                    Else
                        ausgabe = ConversionHelper.ToString(rsOpt("Option2"))
                    End If
                Else
                    ' A group that matches neither option gives an empty name.
                    ausgabe = ""
                End If
                rsOpt.MoveNext()
            End While
            rsOpt.Close()

            ausgabe = ReplaceZeichen(ausgabe, False, False)


            Return ausgabe
        End Get
    End Property

    ''' <summary>
    ''' Returns the distinct KatIDs for the article in the record's webshop, read from two tables.
    ''' For example, node rows 5, 7 and category rows 7, 9 give [5, 7, 9]. The list is empty when
    ''' neither table has matching rows.
    ''' </summary>
    Public ReadOnly Property CatIds(ByVal rs As IGenericRecordset) As List(Of Integer)
        Get
            Dim sql As String
            Dim ret As List(Of Integer)
            Dim tmp As IGenericRecordset

            ret = New List(Of Integer)

            ' The article number has its single quotes doubled, and WebshopID is taken from the
            ' caller's row, not from a parameter.
            sql = "SELECT KatID FROM jaldetoWebshopArtikelNode WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & ConversionHelper.ToString(rs("Artikelnummer")).Replace("'", "''") & "' AND WebshopID =" & rs("WebshopID") & ""

            tmp = New GenericRecordset(_mandant.MainDevice)
            tmp.Open(sql, False)
            While Not tmp.EOF
                ' A KatID found by both queries is added once. Ids from jaldetoWebshopArtikelNode come
                ' first, in query order.
                If Not ret.Contains(tmp("KatID")) Then ret.Add(tmp("KatID"))
                tmp.MoveNext()
            End While
            tmp.Close()

            ' This query takes category rows whose WebshopID matches the record's own.
            sql = "SELECT KatID FROM jaldetoWebshopArtikelKategorien WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & ConversionHelper.ToString(rs("Artikelnummer")).Replace("'", "''") & "' AND WebshopID =" & rs("WebshopID") & ""

            ' tmp is reassigned to a new recordset only after the first one is closed, so a single
            ' variable serves both queries.
            tmp = New GenericRecordset(_mandant.MainDevice)
            tmp.Open(sql, False)
            While Not tmp.EOF
                ' Ids from jaldetoWebshopArtikelKategorien are appended after all node ids.
                If Not ret.Contains(tmp("KatID")) Then ret.Add(tmp("KatID"))
                tmp.MoveNext()
            End While
            tmp.Close()

            Return ret
        End Get
    End Property

End Module
