' Builds the JSON object text that lists an article's shop attributes "attr1" to "attr20",
' followed by optional extra fields, for one article row. Each value is taken from one of two
' places: a user column of KHKArtikel named in jaldetoWebshopUserFelder, or a per-shop column of
' jaldetoWebshopArtikel. Company properties 71154, 71362 and 71088 on the module-level _mandant
' choose which source is used and which keys are written. All values are read through single-value
' lookups on the company's main connection. SqlText escapes every quoted text literal that goes
' into those lookup filters.
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data

Partial Module ArticleValues

    ''' <summary>
    ''' rs must provide Artikelnummer and WebshopID, and also Freitextfeld1 and Freitextfeld2 when
    ''' property 71154 is -1. The result is always wrapped in braces, so an article with no written
    ''' entries still gives "{}". Every value passes through ReplaceZeichen before it is appended.
    ''' </summary>
    Public ReadOnly Property Attributes(rs As IGenericRecordset) As String
        Get
            Dim lsSQL As String
            Dim rsAttr As IGenericRecordset
            Dim lsAttr As String = ""
            ' After each Append, lsAttr is set to the builder's full text. The extra-field comma
            ' check and the final trailing-comma strip depend on lsAttr always matching what has
            ' been built so far.
            Dim lsAttrb As New Text.StringBuilder
            Dim j As Integer = 0
            Dim lsTemp As String
            Dim lsVariantField As String = ""
            ' This connection only backs lLookUp. The recordsets below are opened on
            ' _mandant.MainDevice directly.
            Dim lConn As IGenericConnection = CType(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim lLookUp As New GenericDataLookup(lConn)
            ' Row j-1 holds attribute j; column 0 is the user field name, column 1 its value in
            ' KHKArtikel, column 2 the shop override from jaldetoWebshopArtikel. An Attribut outside 1
            ' to 20 throws IndexOutOfRangeException.
            Dim attrSearch(19, 2) As String
            Dim lsComboboxName As String = ""
            Dim lnComboboxVal As Integer = 0

            ' When property 71154 is -1, the layout is fixed: attr1 and attr2 come straight from
            ' rs, and every key from attr3 to attr20 is written, even when its value is empty. Any
            ' other value takes the Else branch, where the article's variant status and property
            ' 71362 decide both the values and which keys appear.
            If _mandant.PropertyManager.GetValue(71154) = -1 Then
                ' In this mode, attr1 and attr2 ignore any user-field mapping and any per-shop
                ' override.
                lsTemp = ReplaceZeichen(ConversionHelper.ToString(rs("Freitextfeld1")), False, False)
                lsAttr = lsAttrb.Append("""attr1"":""" & lsTemp & """,").ToString

                lsTemp = ReplaceZeichen(ConversionHelper.ToString(rs("Freitextfeld2")), False, False)
                lsAttr = lsAttrb.Append("""attr2"":""" & lsTemp & """,").ToString

                ' Attributes 1 and 2 are already written above, so only mappings for 3 and up are
                ' read.
                lsSQL = "SELECT * FROM jaldetoWebshopUserFelder " &
                "WHERE Type=2 AND Attribut>2"
                rsAttr = New GenericRecordset(CType(_mandant.MainDevice, IGenericDevice))
                rsAttr.Open(lsSQL, False)
                While Not rsAttr.EOF
                    ' The Attribut value picks the array row. For example, Attribut 5 fills row 4.
                    attrSearch(rsAttr("Attribut") - 1, 0) = ConversionHelper.ToString(rsAttr("USER_Feld"))
                    ' The USER_Feld text from the mapping table is used as the column name that is
                    ' read. It is not quoted or escaped, unlike the article number.
                    attrSearch(rsAttr("Attribut") - 1, 1) = ConversionHelper.ToString(lLookUp.GetString(ConversionHelper.ToString(rsAttr("USER_Feld")), "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'"))
                    If rsAttr("Attribut") = 1 Then
                        attrSearch(rsAttr("Attribut") - 1, 2) = ConversionHelper.ToString(lLookUp.GetString("Freitextfeld1", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & ""))
                    Else
                        If rsAttr("Attribut") = 2 Then
                            attrSearch(rsAttr("Attribut") - 1, 2) = ConversionHelper.ToString(lLookUp.GetString("Freitextfeld2", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & ""))
                        Else
                            ' The per-shop override column is named after the attribute number, so
                            ' Attribut 5 reads column Attr5.
                            attrSearch(rsAttr("Attribut") - 1, 2) = ConversionHelper.ToString(lLookUp.GetString("Attr" & rsAttr("Attribut"), "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & "")) 'ist bei den anderen Typen immer schon so gefüllt, auch wenn es nicht notwendig ist
                        End If
                    End If
                    rsAttr.MoveNext()
                End While
                rsAttr.Close()

                ' Fallback order for attributes 3 to 20: override already read in the loop above,
                ' then the AttrN column of jaldetoWebshopArtikel, then the KHKArtikel value. Attribute
                ' 17 skips this and keeps only what a configured user field gave it, else empty.
                For j = 3 To 20
                    If Not j = 17 Then
                        If attrSearch(j - 1, 2) = "" Then
                            attrSearch(j - 1, 2) = ConversionHelper.ToString(lLookUp.GetString("Attr" & j, "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & ""))
                            If attrSearch(j - 1, 2) = "" Then attrSearch(j - 1, 2) = attrSearch(j - 1, 1)
                        End If
                    End If
                Next

                ' Only attr20 is written without a trailing comma. The text therefore ends in a
                ' quote, so the extra-field code below adds its own separating comma.
                For j = 3 To 20
                    If Not j = 20 Then
                        lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(j - 1, 2)), False, False)
                        lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """,").ToString
                    Else
                        lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(j - 1, 2)), False, False)
                        lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """").ToString
                    End If
                Next

            Else

                ' Unlike the first branch, this query includes the mappings for attributes 1 and
                ' 2.
                lsSQL = "SELECT * FROM jaldetoWebshopUserFelder " &
                "WHERE Type=2"
                rsAttr = New GenericRecordset(CType(_mandant.MainDevice, IGenericDevice))
                rsAttr.Open(lsSQL, False)
                ' An empty result means no attribute mapping exists at all. In that case the loop
                ' below does not run, and only the attr1 and attr2 overrides are filled here.
                If rsAttr.EOF Then
                    attrSearch(0, 2) = ConversionHelper.ToString(lLookUp.GetString("Freitextfeld1", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & ""))
                    If attrSearch(0, 2) = "" Then attrSearch(0, 2) = attrSearch(0, 1)

                    attrSearch(1, 2) = ConversionHelper.ToString(lLookUp.GetString("Freitextfeld2", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & ""))
                    If attrSearch(1, 2) = "" Then attrSearch(1, 2) = attrSearch(1, 1)
                End If

                While Not rsAttr.EOF
                    ' These are the same three per-row reads as in the first branch's loop, now
                    ' also covering attributes 1 and 2.
                    attrSearch(rsAttr("Attribut") - 1, 0) = ConversionHelper.ToString(rsAttr("USER_Feld"))
                    attrSearch(rsAttr("Attribut") - 1, 1) = ConversionHelper.ToString(lLookUp.GetString(ConversionHelper.ToString(rsAttr("USER_Feld")), "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'"))
                    If rsAttr("Attribut") = 1 Then
                        attrSearch(rsAttr("Attribut") - 1, 2) = ConversionHelper.ToString(lLookUp.GetString("Freitextfeld1", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & ""))
                    Else
                        If rsAttr("Attribut") = 2 Then
                            attrSearch(rsAttr("Attribut") - 1, 2) = ConversionHelper.ToString(lLookUp.GetString("Freitextfeld2", "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & ""))
                        Else
                            attrSearch(rsAttr("Attribut") - 1, 2) = ConversionHelper.ToString(lLookUp.GetString("Attr" & rsAttr("Attribut"), "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & "")) 'ist bei den anderen Typen immer schon so gefüllt, auch wenn es nicht notwendig ist
                        End If
                    End If
                    rsAttr.MoveNext()
                End While
                rsAttr.Close()

                ' A non-empty Vaterartikelnummer for this article and shop selects the block
                ' marked 'Vater. That block writes the KHKArtikel value from column 1. Otherwise
                ' the 'Kind block writes the per-shop value from column 2.
                If Not ConversionHelper.ToString(lLookUp.GetString("Vaterartikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant = " & _mandant.Id & " AND ARtikelnummer ='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & "")) = "" Then 'Vater
                    lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(0, 1)), False, False)
                    ' Combobox resolution: if the mapped user field is declared with
                    ' ComboBoxMode=2 and a ComboBoxSource, the stored value is treated as a group
                    ' code. For example, a source whose USysUserdefinedGroups ID is 7 and a stored
                    ' code G1 output the Bezeichnung of the KHKGruppen row with Typ 7 and Gruppe
                    ' G1.
                    lsComboboxName = ConversionHelper.ToString(lLookUp.GetString("ComboBoxSource", "USysClassFields", "Field='" & SqlText(attrSearch(0, 0)) & "' AND ComboBoxMode=2"))
                    If Not lsComboboxName = "" Then
                        lnComboboxVal = lLookUp.GetInt32("ID", "USysUserdefinedGroups", "Property ='" & SqlText(lsComboboxName) & "'")
                        lsTemp = ReplaceZeichen(ConversionHelper.ToString(lLookUp.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ = " & lnComboboxVal & " AND Gruppe = '" & SqlText(attrSearch(0, 1)) & "'")), False, False)
                    End If
                    ' In this block attr1 is always written, whatever property 71362 says.
                    lsAttr = lsAttrb.Append("""attr1"":""" & lsTemp & """,").ToString

                    ' This is the same code-to-Bezeichnung resolution as for attr1, applied to
                    ' attribute 2's field.
                    lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(1, 1)), False, False)
                    lsComboboxName = ConversionHelper.ToString(lLookUp.GetString("ComboBoxSource", "USysClassFields", "Field='" & SqlText(attrSearch(1, 0)) & "' AND ComboBoxMode=2"))
                    If Not lsComboboxName = "" Then
                        lnComboboxVal = lLookUp.GetInt32("ID", "USysUserdefinedGroups", "Property ='" & SqlText(lsComboboxName) & "'")
                        lsTemp = ReplaceZeichen(ConversionHelper.ToString(lLookUp.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ = " & lnComboboxVal & " AND Gruppe = '" & SqlText(attrSearch(1, 1)) & "'")), False, False)
                    End If
                    lsAttr = lsAttrb.Append("""attr2"":""" & lsTemp & """,").ToString
                Else 'Kind
                    ' Column 2 of row 0 holds Freitextfeld1 from jaldetoWebshopArtikel for this
                    ' shop, or stays empty when no attribute-1 mapping was read.
                    lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(0, 2)), False, False)

                    ' When property 71362 is -1, attr1 is written only if a Type=2 mapping exists
                    ' for Attribut 1. Otherwise the key is left out entirely, not written empty.
                    If _mandant.PropertyManager.GetValue(71362) = -1 Then
                        lsVariantField = ConversionHelper.ToString(lLookUp.GetString("USER_Feld", "jaldetoWebshopUserFelder", "Type=2 AND Attribut=1"))
                        If Not lsVariantField = "" Then lsAttr = lsAttrb.Append("""attr1"":""" & lsTemp & """,").ToString
                    Else
                        lsAttr = lsAttrb.Append("""attr1"":""" & lsTemp & """,").ToString
                    End If

                    ' This applies the same presence rule to attr2, checked against the Attribut 2
                    ' mapping.
                    lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(1, 2)), False, False)

                    If _mandant.PropertyManager.GetValue(71362) = -1 Then
                        lsVariantField = ConversionHelper.ToString(lLookUp.GetString("USER_Feld", "jaldetoWebshopUserFelder", "Type=2 AND Attribut=2"))
                        If Not lsVariantField = "" Then lsAttr = lsAttrb.Append("""attr2"":""" & lsTemp & """,").ToString
                    Else
                        lsAttr = lsAttrb.Append("""attr2"":""" & lsTemp & """,").ToString
                    End If

                End If

                ' This is the same fallback fill as in the first branch. It changes only column 2,
                ' which is read for articles without a Vaterartikelnummer row. Articles with one
                ' use the unchanged column 1.
                For j = 3 To 20
                    If Not j = 17 Then
                        If attrSearch(j - 1, 2) = "" Then
                            attrSearch(j - 1, 2) = ConversionHelper.ToString(lLookUp.GetString("Attr" & j, "jaldetoWebshopArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & ""))
                            If attrSearch(j - 1, 2) = "" Then attrSearch(j - 1, 2) = attrSearch(j - 1, 1)
                        End If
                    End If
                Next

                ' The variant-status lookup is repeated for every j with the same filter, so every
                ' attribute of one article takes the same block.
                For j = 3 To 20
                    If Not j = 20 Then
                        If Not ConversionHelper.ToString(lLookUp.GetString("Vaterartikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant = " & _mandant.Id & " AND ARtikelnummer ='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & "")) = "" Then 'Vater
                            ' Column 1 is filled only for attributes that have a mapping row. An
                            ' unmapped attribute, including 17, therefore gives an empty value
                            ' before any group lookup.
                            lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(j - 1, 1)), False, False)
                            lsComboboxName = ConversionHelper.ToString(lLookUp.GetString("ComboBoxSource", "USysClassFields", "Field='" & SqlText(attrSearch(j - 1, 0)) & "' AND ComboBoxMode=2"))
                            If Not lsComboboxName = "" Then
                                lnComboboxVal = ConversionHelper.ToInt32(lLookUp.GetInt32("ID", "USysUserdefinedGroups", "Property ='" & SqlText(lsComboboxName) & "'"))
                                lsTemp = ReplaceZeichen(ConversionHelper.ToString(lLookUp.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ = " & lnComboboxVal & " AND Gruppe = '" & SqlText(attrSearch(j - 1, 1)) & "'")), False, False)
                            End If

                            If _mandant.PropertyManager.GetValue(71362) = -1 Then
                                ' This presence check is made per attribute number. For example,
                                ' with no Type=2 mapping for Attribut 9 and 71362 at -1, no attr9
                                ' key is written.
                                lsVariantField = ConversionHelper.ToString(lLookUp.GetString("USER_Feld", "jaldetoWebshopUserFelder", "Type=2 AND Attribut= " & j.ToString & ""))
                                If Not lsVariantField = "" Then lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """,").ToString
                            Else
                                lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """,").ToString
                            End If

                        Else 'Kind

                            ' Column 2 here already holds the override, the AttrN column or the
                            ' KHKArtikel value, in that order of preference, from the fill loop
                            ' above.
                            lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(j - 1, 2)), False, False)

                            If _mandant.PropertyManager.GetValue(71362) = -1 Then

                                lsVariantField = ConversionHelper.ToString(lLookUp.GetString("USER_Feld", "jaldetoWebshopUserFelder", "Type=2 AND Attribut= " & j.ToString & ""))
                                If Not lsVariantField = "" Then lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """,").ToString
                            Else
                                lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """,").ToString
                            End If

                        End If
                    Else 'Letztes Attribut ohne Komma dahinter

                        ' attr20 follows the same rules as the other attributes, but without a
                        ' comma. If the presence rule leaves it out, the previous entry's comma
                        ' stays. The extra-field code then adds no second comma, and the final
                        ' strip below removes the comma if it is still last.
                        If Not ConversionHelper.ToString(lLookUp.GetString("Vaterartikelnummer", "jaldetoWebshopArtikelVariantenChildren", "Mandant = " & _mandant.Id & " AND ARtikelnummer ='" & SqlText(rs("Artikelnummer")) & "' AND WebshopID=" & rs("WebshopID") & "")) = "" Then 'Vater
                            lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(j - 1, 1)), False, False)
                            lsComboboxName = ConversionHelper.ToString(lLookUp.GetString("ComboBoxSource", "USysClassFields", "Field='" & SqlText(attrSearch(j - 1, 0)) & "' AND ComboBoxMode=2"))
                            If Not lsComboboxName = "" Then
                                lnComboboxVal = ConversionHelper.ToInt32(lLookUp.GetInt32("ID", "USysUserdefinedGroups", "Property ='" & SqlText(lsComboboxName) & "'"))
                                lsTemp = ReplaceZeichen(ConversionHelper.ToString(lLookUp.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ = " & lnComboboxVal & " AND Gruppe = '" & SqlText(attrSearch(j - 1, 1)) & "'")), False, False)
                            End If

                            If _mandant.PropertyManager.GetValue(71362) = -1 Then
                                lsVariantField = ConversionHelper.ToString(lLookUp.GetString("USER_Feld", "jaldetoWebshopUserFelder", "Type=2 AND Attribut= " & j.ToString & ""))
                                If Not lsVariantField = "" Then lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """").ToString
                            Else
                                lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """").ToString
                            End If
                        Else 'Kind

                            lsTemp = ReplaceZeichen(ConversionHelper.ToString(attrSearch(j - 1, 2)), False, False)

                            If _mandant.PropertyManager.GetValue(71362) = -1 Then

                                lsVariantField = ConversionHelper.ToString(lLookUp.GetString("USER_Feld", "jaldetoWebshopUserFelder", "Type=2 AND Attribut= " & j.ToString & ""))
                                If Not lsVariantField = "" Then lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """").ToString
                            Else
                                lsAttr = lsAttrb.Append("""attr" & j & """:""" & lsTemp & """").ToString
                            End If
                        End If
                    End If
                Next
            End If

            'ÜFelder
            If Not ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71088)) > -4 Then 'Wenn Vektor-Export auf J, N oder L ist, keine Ü-Feld-Export.
                ' Extra fields are read only when property 71088 converts to -4 or lower. Each
                ' Type=4 mapping row becomes one key, and its Attribut text is used as the JSON
                ' key as it stands.
                lsSQL = "SELECT * FROM jaldetoWebshopUserFelder " &
                             "WHERE Type=4"
                rsAttr = New GenericRecordset(CType(_mandant.MainDevice, IGenericDevice))
                rsAttr.Open(lsSQL, False)
                If Not rsAttr.EOF Then
                    Do Until rsAttr.EOF
                        Dim lsAttribut As String = ConversionHelper.ToString(rsAttr("Attribut"))
                        Dim lsRowname = ConversionHelper.ToString(rsAttr("USER_Feld"))
                        ' The raw KHKArtikel value is looked up here. The group lookup below uses
                        ' that raw code, so ReplaceZeichen runs only after any code has been
                        ' turned into its Bezeichnung.
                        lsTemp = ConversionHelper.ToString(lLookUp.GetString(lsRowname, "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlText(rs("Artikelnummer")) & "'"))
                        'Gruppen Prüfen
                        lsComboboxName = ConversionHelper.ToString(lLookUp.GetString("ComboBoxSource", "USysClassFields", "Field='" & SqlText(lsRowname) & "' AND ComboBoxMode=2"))
                        If Not lsComboboxName = "" Then
                            lnComboboxVal = ConversionHelper.ToInt32(lLookUp.GetInt32("ID", "USysUserdefinedGroups", "Property ='" & SqlText(lsComboboxName) & "'"))
                            lsTemp = ConversionHelper.ToString(lLookUp.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & _mandant.Id & " AND Typ = " & lnComboboxVal & " AND Gruppe = '" & SqlText(lsTemp) & "'"))
                        End If
                        lsTemp = ReplaceZeichen(lsTemp, False, False)

                        ' Unlike attrN entries, empty extra fields are left out entirely. The
                        ' leading comma is added only when the text so far is not empty and does
                        ' not already end with one.
                        If Not lsTemp = "" Then lsAttr = lsAttrb.Append(If(lsAttr = "" OrElse lsAttr.EndsWith(","), "", ",") & """" & lsAttribut & """:""" & lsTemp & """").ToString

                        rsAttr.MoveNext()
                    Loop
                End If
                ' The recordset is closed whether or not it returned rows.
                rsAttr.Close()
                rsAttr = Nothing

            End If

            ' At most one trailing comma is removed. For example, text ending in "attr19":"x",
            ' loses its final comma, while empty text is left as it is because Right returns an
            ' empty string.
            If Right(lsAttr, 1) = "," Then lsAttr = Mid(lsAttr, 1, Len(lsAttr) - 1)

            ' Nothing adds outer braces before this point, so they are added here exactly once.
            Return "{" & lsAttr & "}"
        End Get
    End Property

    ''' <summary>
    ''' Single quotes are doubled so that a value such as AB'C becomes AB''C inside a quoted SQL
    ''' literal. Mandant and WebshopID are inserted into the filters unquoted, without this call.
    ''' </summary>
    Private Function SqlText(value As Object) As String
        Return ConversionHelper.ToString(value).Replace("'", "''")
    End Function


End Module
