' Builds webshop text and id values for an article from Office Line tables: the variant option
' names tied to one image, the next free option id, a readable option summary, a unit id and the
' HArtikelnummer value. Each property reads settings and its database connection from the shared
' _mandant, opens its own recordsets and closes them before returning. No state is kept between
' calls, so the properties can be read in any order.
Imports Sagede.OfficeLine
Imports System.Text
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Wawi.Tools
Imports Sagede.OfficeLine.Wawi.Tools.Places
Imports Sagede.Core.Tools

Partial Module ArticleValues

    ''' <summary>
    ''' Returns the option names of the variant shown by the image in rsImages, as JSON objects of
    ''' the form {"name":...} wrapped in double brackets. Inside Get the property name acts as the
    ''' result variable, which starts as Nothing and collects the objects.
    ''' </summary>
    Public ReadOnly Property Relations(ByVal rsImages As IGenericRecordset, ByVal Artikelnummer As String, ByVal WebshopID As Integer) As String
        Get
            Dim Zusatz1 As String = ""
            Dim Zusatz2 As String = ""
            Dim AusID As Integer
            Dim Artikelnummer_vorhanden As String = ""
            Dim rs As IGenericRecordset
            Dim Relations_Rec As String
            Dim rsGen As IGenericRecordset
            Dim bestbefore As Boolean

            Dim arrRelationGroupNames As New Dictionary(Of String, String)

            Dim sRelations As StringBuilder = New StringBuilder()

            Dim con As IGenericConnection
            Dim GenericLookup As GenericDataLookup
            con = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            GenericLookup = New GenericDataLookup(con)


            ' The setting decides where option names come from: with -1, the option record of the
            ' image's AuspraegungID; otherwise, the variant child rows linked through
            ' VariantenArtikelnummer.
            If _mandant.PropertyManager.GetValue(71125) = -1 Then
                'check for subarticles variants field
                Relations_Rec = ("SELECT * FROM jaldetoWebshopImages " & "WHERE Mandant =" & _mandant.Id & " AND Artikelnummer='" & Artikelnummer.Replace("'", "''") & "' " & "AND WebshopID =" & WebshopID & " AND AuspraegungID <> 0")
                rs = New GenericRecordset(_mandant.MainDevice)
                rs.Open(Relations_Rec, False)
                ' This branch answers "[[]]" when nothing matches, while the other branch answers
                ' "[]" when its first query is empty, so callers see both shapes.
                If rs.EOF Then
                    rs.Close()
                    Return "[[]]"
                Else
                    AusID = 0
                    ' Every row is scanned without stopping, so if several rows carry the same
                    ' Bild, the AuspraegungID of the last one wins.
                    While Not rs.EOF
                        If rsImages("Bild") = rs("Bild") Then
                            AusID = ConversionHelper.ToInt32(rs("AuspraegungID"))
                        End If
                        rs.MoveNext()
                    End While
                    ' AusID stays 0 when no row has the image's Bild, which this branch treats the
                    ' same as having no rows at all.
                    If AusID = 0 Then
                        rs.Close()
                        Return "[[]]"
                    End If


                    Relations_Rec = ("SELECT * FROM KHKVariantenAuspraegungen " & "WHERE Mandant=" & _mandant.Id & " AND AuspraegungID=" & AusID) & ""
                    rsGen = New GenericRecordset(_mandant.MainDevice)
                    rsGen.Open(Relations_Rec, False)
                    If rsGen.EOF Then
                        rsGen.Close()
                        rs.Close()
                        Return "[[]]"
                    End If

                    ' Only Zusatz2 is used here: when the variant defines no second option label,
                    ' just one name object is written, even if the option record has an
                    ' Auspraegung2 value.
                    Zusatz1 = ConversionHelper.ToString(GenericLookup.GetString("BezAuspraegung1", "KHKVarianten", "Mandant=" & _mandant.Id & " AND Variante='" & Tools.ReplaceHochkomma(CStr(rsGen.Item("Variante"))) & "'"))
                    Zusatz2 = ConversionHelper.ToString(GenericLookup.GetString("BezAuspraegung2", "KHKVarianten", "Mandant=" & _mandant.Id & " AND Variante='" & Tools.ReplaceHochkomma(CStr(rsGen.Item("Variante"))) & "'"))
                    If Zusatz2 = "" Then
                        bestbefore = False
                    Else
                        bestbefore = True
                    End If
                    If Zusatz2 = "" Then
                        ' With Auspraegung1 "A" this gives {"name":"A"}; with a second label it
                        ' becomes {"name":"A"},{"name":"B"}, where each text is first passed
                        ' through Tools.ReplaceZeichen.
                        Relations = "{""name"":""" & Tools.ReplaceZeichen(ConversionHelper.ToString(rsGen("Auspraegung1")), False, False) & """}"
                    Else
                        Relations = "{""name"":""" & Tools.ReplaceZeichen(ConversionHelper.ToString(rsGen("Auspraegung1")), False, False) & """}" & "," & "{" & """" & "name" & """" & ":" & """" & Tools.ReplaceZeichen(ConversionHelper.ToString(rsGen("Auspraegung2")), False, False) & """" & "}"
                    End If
                    rsGen.Close()
                End If
            Else
                Relations_Rec = ("SELECT * FROM jaldetoWebshopImages " & "WHERE Mandant =" & _mandant.Id & " AND Artikelnummer='" & Artikelnummer.Replace("'", "''") & "' " & "AND WebshopID =" & WebshopID & " AND (VariantenArtikelnummer <> '' OR VariantenArtikelnummer IS NOT NULL)")
                rs = New GenericRecordset(_mandant.MainDevice)
                rs.Open(Relations_Rec, False)
                If rs.EOF Then
                    rs.Close()
                    Return "[]"
                End If

                Artikelnummer_vorhanden = ""


                ' Unlike the first branch, every row matching the image adds its names, so several
                ' child variants can share one image and contribute more than one object.
                While Not rs.EOF
                    If rsImages("Bild") = rs("Bild") Then
                        Artikelnummer_vorhanden = ConversionHelper.ToString(rs("VariantenArtikelnummer"))


                        Relations_Rec = ("SELECT * FROM jaldetoWebshopArtikelVariantenChildren " & "WHERE Mandant=" & _mandant.Id & " AND VaterArtikelnummer='" & Artikelnummer.Replace("'", "''") & "' AND Artikelnummer='" & Artikelnummer_vorhanden.Replace("'", "''") & "' AND AuspraegungID= " & ConversionHelper.ToInt32(rs("AuspraegungID")) & "") & ""
                        rsGen = New GenericRecordset(_mandant.MainDevice)
                        rsGen.Open(Relations_Rec, False)


                        If Not rsGen.EOF Then
                            Zusatz1 = ConversionHelper.ToString(rsGen("Variantentext"))
                            Zusatz2 = ConversionHelper.ToString(rsGen("Variantentext2"))
                            If Zusatz2 = "" Then
                                bestbefore = False
                            Else
                                bestbefore = True
                            End If
                            ' Nothing compares equal to String.Empty with VB's = on strings, so
                            ' the first match writes without a leading comma and later matches
                            ' prepend one.
                            If Relations = String.Empty Then
                                If Zusatz2 = "" Then
                                    Relations = "{""name"":""" & Tools.ReplaceZeichen(Zusatz1, False, False) & """}"
                                Else
                                    Relations = "{""name"":""" & Tools.ReplaceZeichen(Zusatz1, False, False) & """}" & "," & "{" & """" & "name" & """" & ":" & """" & Tools.ReplaceZeichen(Zusatz2, False, False) & """" & "}"
                                End If
                            Else
                                If Zusatz2 = "" Then
                                    Relations = Relations & ",{""name"":""" & Tools.ReplaceZeichen(Zusatz1, False, False) & """}"
                                Else
                                    Relations = Relations & ",{""name"":""" & Tools.ReplaceZeichen(Zusatz1, False, False) & """}" & "," & "{" & """" & "name" & """" & ":" & """" & Tools.ReplaceZeichen(Zusatz2, False, False) & """" & "}"
                                End If
                            End If
                        End If

                        ' The child recordset is closed on each match, so only one child query is
                        ' open at a time.
                        Artikelnummer_vorhanden = ""
                        rsGen.Close()
                    End If

                    rs.MoveNext()
                End While
            End If
            rs.Close()
            ' For matches giving "A" alone and then "B" with "C", the result is
            ' [[{"name":"A"},{"name":"B"},{"name":"C"}]].
            Return "[[" & Relations & "]]"
        End Get
    End Property

    ''' <summary>
    ''' Proposes the next option id as one above the highest AuspraegungID of this Mandant; for a
    ''' maximum of 41 it returns 42. The Else branch returns 0 only when the query yields no row.
    ''' </summary>
    Public ReadOnly Property MaxID() As Integer
        Get
            Dim rsMaxID As IGenericRecordset
            Dim sSQL = ("SELECT Max(AuspraegungID) as MaxID FROM KHKVariantenAuspraegungen " & _
                                "WHERE Mandant=" & _mandant.Id) & ""
            rsMaxID = New GenericRecordset(_mandant.MainDevice)
            rsMaxID.Open(sSQL, False)
            If Not rsMaxID.EOF Then
                MaxID = ConversionHelper.ToInt32(rsMaxID("MaxID")) + 1
            Else
                MaxID = 0
            End If
            rsMaxID.Close()
        End Get
    End Property

    ''' <summary>
    ''' Formats the current option row as "label: value" pairs. For Auspraegung1 "A", Option1 "x",
    ''' Auspraegung2 "B" and Option2 "y", the result is "A: x, B: y". When Auspraegung2 is empty,
    ''' only "A: x" is returned. Every part is passed through Tools.ReplaceZeichen.
    ''' </summary>
    Public ReadOnly Property additionaltext(ByVal rs As Sagede.OfficeLine.Data.IGenericRecordset) As String
        Get
            If ConversionHelper.ToString(rs("Auspraegung2")) = "" Then
                Return ConversionHelper.ToString(Tools.ReplaceZeichen(CStr(rs("Auspraegung1")), False, False)) + ": " + ConversionHelper.ToString(Tools.ReplaceZeichen(CStr(rs("Option1")), False, False))
            Else
                Return ConversionHelper.ToString(Tools.ReplaceZeichen(CStr(rs("Auspraegung1")), False, False)) + ": " + ConversionHelper.ToString(Tools.ReplaceZeichen(CStr(rs("Option1")), False, False)) + ", " + ConversionHelper.ToString(Tools.ReplaceZeichen(CStr(rs("Auspraegung2")), False, False)) + ": " + ConversionHelper.ToString(Tools.ReplaceZeichen(CStr(rs("Option2")), False, False))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Finds the unit group of Typ 40001 whose Gruppe equals the article's unit name and hands that
    ''' group name to Tools.GetUnitID to get the id.
    ''' </summary>
    Public ReadOnly Property UnitId(ByVal rs As Sagede.OfficeLine.Data.IGenericRecordset) As Integer
        Get
            Dim con As IGenericConnection
            Dim GenericLookup As GenericDataLookup
            con = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection
            GenericLookup = New GenericDataLookup(con)


            ' With the setting at 0 the base quantity unit (Basismengeneinheit) is used. Any other
            ' value uses the base price unit (Grundpreiseinheit) instead.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71100)) = 0 Then
                Return Tools.GetUnitID(ConversionHelper.ToString(GenericLookup.GetString("Gruppe", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ=40001 AND Gruppe='" & ConversionHelper.ToString(rs("Basismengeneinheit")).Replace("'", "''") & "'")))
            Else
                Return Tools.GetUnitID(ConversionHelper.ToString(GenericLookup.GetString("Gruppe", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ=40001 AND Gruppe='" & ConversionHelper.ToString(rs("Grundpreiseinheit")).Replace("'", "''") & "'")))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns String.Empty when HArtikelnummer converts to an empty string. Otherwise the raw
    ''' field value is returned and converted to String by the property's return type.
    ''' </summary>
    Public ReadOnly Property SupplierNumber(ByVal rs As Sagede.OfficeLine.Data.IGenericRecordset) As String
        Get
            If ConversionHelper.ToString(rs("HArtikelnummer")) = "" Then
                Return String.Empty
            Else
                Return rs("HArtikelnummer")
            End If
        End Get
    End Property

End Module
