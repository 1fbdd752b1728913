' Builds the variant data for the webshop export and keeps a work table, tswiWebshopVarianten,
' that lists one article's option combinations with an active flag. AttributesVar and VarGroups
' read the variant master data and the user-field mapping. They return a JSON-style attribute
' object and the one or two option group labels. Set_Variantenmoeglichkeiten empties the work
' table and refills it for one article. The other Set_* subs then switch Aktiv between -1 and 0 on
' those rows, for single combinations or for a whole variant, by matching Variante, Option1 and
' Option2.
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.Shared.Core.Config

Imports Sagede.Shared.Core.Extensions

Partial Module ArticleValues


    ''' <summary>
    ''' Returns a JSON-style object with one "attr&lt;Attribut&gt;":"value" pair per row of
    ''' jaldetoWebshopUserFelder with Type=3. Each mapping row names the column (USER_Feld) to read
    ''' from the variant row given by rs's Artikelnummer and AuspraegungID. Example: mapping rows
    ''' (Attribut 1, field A) and (Attribut 2, field B) holding "rot" and an empty value give
    ''' {"attr1":"rot","attr2":""}. With no mapping rows the result is "{}".
    ''' </summary>
    Public ReadOnly Property AttributesVar(rs As IGenericRecordset) As String
        Get

            Dim sSQL As String
            Dim rsVariante As IGenericRecordset
            Dim rsAttrBez As IGenericRecordset

            Dim sAttrName As String
            Dim sUserFeld As String


            ' --für dynamische AttributeName, unsere Feldnamen

            Dim attributes As String = ""
            Dim jsonArr As New System.Text.StringBuilder
            ' Counter counts the mapping rows read so far. Comparing it with RecordCount decides
            ' which pair is the last one, which gets no trailing comma.
            Dim Counter As Integer = 0

            sSQL = "SELECT * FROM KHKArtikelVarianten WHERE Mandant =" & _mandant.Id & " AND Artikelnummer='" & Replace(ConversionHelper.ToString(rs("Artikelnummer")), "'", "''") & "' AND AuspraegungID=" & rs("AuspraegungID") & ""
            rsVariante = New GenericRecordset(_mandant.MainDevice)
            rsVariante.Open(sSQL)

            sSQL = "SELECT * FROM jaldetoWebshopUserFelder WHERE Type=3"
            rsAttrBez = New GenericRecordset(_mandant.MainDevice)
            rsAttrBez.Open(sSQL)

            Dim sAttrWert As String
            Dim strCurrentAttr As String

            While Not rsAttrBez.EOF
                Counter += 1
                Try
                    sAttrWert = ""
                    sUserFeld = ConversionHelper.ToString(rsAttrBez("USER_Feld"))

                    ' An empty column value leaves sAttrWert as "", so the attribute is still
                    ' emitted, with an empty string as its value.
                    If ConversionHelper.ToString(rsVariante(sUserFeld)) <> "" Then
                        sAttrWert = ConversionHelper.ToString(rsVariante(sUserFeld))

                    End If

                Catch ex As Exception
                    ' A read that throws, for instance because a mapped column does not exist in
                    ' KHKArtikelVarianten, is shown in a message box. The jump to Weiter then
                    ' skips appending that attribute.
                    MsgBox(ex.Message & vbCrLf & vbCrLf & "Die Zusatzfelder für den Artikel " & rs("Artikelnummer") & " werden nicht aktualisiert!", MsgBoxStyle.Exclamation, "Fehler USER-Felder")
                    GoTo Weiter
                End Try

                If Counter = rsAttrBez.RecordCount Then

                    strCurrentAttr = Tools.ReplaceZeichen(sAttrWert, False, False)
                    ' attributes receives the builder's whole text after every append, so after
                    ' the loop it holds all pairs. The value goes through Tools.ReplaceZeichen
                    ' before it is quoted.
                    attributes = jsonArr.Append("""attr" & rsAttrBez("Attribut") & """" & ":" & """" & strCurrentAttr & """").ToString

                Else

                    strCurrentAttr = Tools.ReplaceZeichen(sAttrWert, False, False)

                    attributes = jsonArr.Append("""attr" & rsAttrBez("Attribut") & """" & ":" & """" & strCurrentAttr & """" & ",").ToString

                End If

Weiter:
                rsAttrBez.MoveNext()
            End While

            rsAttrBez.Close()
            rsVariante.Close()
            Return "{" & attributes & "}"

        End Get
    End Property


    ''' <summary>
    ''' Returns the option group labels of the variant named in rs("Variante"). When KHKVarianten
    ''' records more than one Auspraegungen, both BezAuspraegung1 and BezAuspraegung2 are returned;
    ''' otherwise only BezAuspraegung1 is. A count of 0 or 1 therefore still yields a one-entry
    ''' list.
    ''' </summary>
    Public ReadOnly Property VarGroups(rs As IGenericRecordset) As List(Of String)
        Get

            Dim cn As IGenericConnection
            Dim lookup As GenericDataLookup

            Dim Liste As New List(Of String)
            Dim iAuspraegungen As Integer
            Dim strVark1 As String
            Dim strVark2 As String

            cn = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection

            lookup = New GenericDataLookup(cn)

            iAuspraegungen = ConversionHelper.ToInt32(lookup.GetInt32("Auspraegungen", "KHKVarianten", "Mandant=" & _mandant.Id & " AND Variante='" & Tools.ReplaceHochkomma(rs("Variante")) & "'"))
            If iAuspraegungen > 1 Then
                strVark1 = ConversionHelper.ToString(lookup.GetString("BezAuspraegung1", "KHKVarianten", "Mandant=" & _mandant.Id & " AND Variante='" & Tools.ReplaceHochkomma(rs("Variante")) & "'"))
                Liste.Add(strVark1)

                strVark2 = ConversionHelper.ToString(lookup.GetString("BezAuspraegung2", "KHKVarianten", "Mandant=" & _mandant.Id & " AND Variante='" & Tools.ReplaceHochkomma(rs("Variante")) & "'"))
                Liste.Add(strVark2)
            Else
                strVark1 = ConversionHelper.ToString(lookup.GetString("BezAuspraegung1", "KHKVarianten", "Mandant=" & _mandant.Id & " AND Variante='" & Tools.ReplaceHochkomma(rs("Variante")) & "'"))
                Liste.Add(strVark1)

            End If

            Return Liste

        End Get
    End Property


#Region "Variante und Auspraegung"

    ''' <summary>
    ''' Marks as active (-1) in the work table every combination that appears for the article in
    ''' jaldetoWebshopArtikelVarianten, whatever its own Aktiv value.
    ''' </summary>
    Public Sub Set_InaktiveAktiv4Artikel(sVariante As String, sArtikel As String)

        Dim sSQL As String
        Dim rs As IGenericRecordset


        ' The outer query lists the distinct second-dimension values used by the article. Because
        ' Aktiv is part of the grouping, a value that is active in one row and inactive in another
        ' appears twice.
        sSQL = "SELECT KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung2 as Option2, jaldetoWebshopArtikelVarianten.Aktiv" &
        " FROM jaldetoWebshopArtikelVarianten INNER JOIN" &
        " KHKVariantenAuspraegungen ON jaldetoWebshopArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID" &
        " WHERE (jaldetoWebshopArtikelVarianten.Artikelnummer = '" & Replace(sArtikel, "'", "''") & "') GROUP BY KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung2, jaldetoWebshopArtikelVarianten.Aktiv"
        rs = New GenericRecordset(_mandant.MainDevice)
        rs.Open(sSQL)
        While Not rs.EOF
            ' The inner query does not depend on the outer row, so it runs again unchanged for
            ' each outer row. Each first value is thus paired with each second value. Example:
            ' rows S/rot and M/blau lead to updates for S/rot, S/blau, M/rot and M/blau.
            sSQL = "SELECT KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung1 as Option1, jaldetoWebshopArtikelVarianten.Aktiv" &
            " FROM jaldetoWebshopArtikelVarianten INNER JOIN" &
        " KHKVariantenAuspraegungen ON jaldetoWebshopArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID" &
            " WHERE (jaldetoWebshopArtikelVarianten.Artikelnummer = '" & Replace(sArtikel, "'", "''") & "') GROUP BY KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung1, jaldetoWebshopArtikelVarianten.Aktiv"
            Dim rs2 As IGenericRecordset

            rs2 = New GenericRecordset(_mandant.MainDevice)
            rs2.Open(sSQL)
            While Not rs2.EOF

                ' A NULL Option2 needs the IS NULL form, because a comparison with NULL using "="
                ' never matches in SQL.
                If Not IsDBNull(rs("Option2")) Then
                    ' The Variante matched in the work table is the sVariante argument, not the
                    ' variant read from the query rows.
                    sSQL = "UPDATE tswiWebshopVarianten SET Aktiv=-1 WHERE Variante ='" & Tools.ReplaceHochkomma(sVariante) & "' AND Option1='" & Tools.ReplaceHochkomma(rs2("Option1")) & "' AND Option2 = '" & Tools.ReplaceHochkomma(rs("Option2")) & "'"
                Else
                    sSQL = "UPDATE tswiWebshopVarianten SET Aktiv=-1 WHERE Variante ='" & Tools.ReplaceHochkomma(sVariante) & "' AND Option1='" & Tools.ReplaceHochkomma(rs2("Option1")) & "' AND Option2 is NULL"
                End If
                Dim cn As GenericDevice
                cn = DirectCast(ShopwareConnector._mandant.MainDevice, GenericDevice)
                cn.GenericConnection.ExecuteNonQuery(sSQL)
                rs2.MoveNext()
            End While

            rs2.Close()
            rs.MoveNext()
        End While
        rs.Close()

    End Sub

    ''' <summary>
    ''' For each combination marked Aktiv=-1 in jaldetoWebshopArtikelVarianten for this article and
    ''' webshop, sets Aktiv=0 on the work-table row with the same Variante, Option1 and Option2.
    ''' Work-table rows without such a match keep their value.
    ''' </summary>
    Public Sub Set_AktiveInaktiv4Artikel(Artikelnummer As String, WebshopID As Integer)
        Dim sSQL As String
        Dim rs As IGenericRecordset

        sSQL = "SELECT jaldetoWebshopArtikelVarianten.*, KHKVariantenAuspraegungen.Variante, KHKVariantenAuspraegungen.Auspraegung1, KHKVariantenAuspraegungen.Auspraegung2" &
            " FROM jaldetoWebshopArtikelVarianten INNER JOIN" &
            " KHKVariantenAuspraegungen ON jaldetoWebshopArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID" &
            " WHERE (jaldetoWebshopArtikelVarianten.Aktiv = - 1) AND (jaldetoWebshopArtikelVarianten.Artikelnummer = '" & Replace(Artikelnummer, "'", "''") & "') AND " &
            "(jaldetoWebshopArtikelVarianten.WebshopID = " & WebshopID & ")"
        rs = New GenericRecordset(_mandant.MainDevice)
        rs.Open(sSQL)
        While Not rs.EOF

            ' This is the same NULL split as in Set_InaktiveAktiv4Artikel: a single-dimension
            ' variant has no Auspraegung2, and its work rows hold Option2 NULL.
            If Not IsDBNull(rs("Auspraegung2")) Then
                sSQL = "UPDATE tswiWebshopVarianten SET Aktiv=0 WHERE Variante='" & Tools.ReplaceHochkomma(ConversionHelper.ToString(rs("Variante"))) & "' AND Option1='" & Tools.ReplaceHochkomma(ConversionHelper.ToString(rs("Auspraegung1"))) & "' AND Option2='" & Tools.ReplaceHochkomma(ConversionHelper.ToString(rs("Auspraegung2"))) & "'"
            Else
                sSQL = "UPDATE tswiWebshopVarianten SET Aktiv=0 WHERE Variante='" & Tools.ReplaceHochkomma(ConversionHelper.ToString(rs("Variante"))) & "' AND Option1='" & Tools.ReplaceHochkomma(ConversionHelper.ToString(rs("Auspraegung1"))) & "' AND Option2 is NULL"
            End If
            Dim cn As GenericDevice
            cn = DirectCast(ShopwareConnector._mandant.MainDevice, GenericDevice)
            cn.GenericConnection.ExecuteNonQuery(sSQL)
            rs.MoveNext()
        End While

    End Sub

    ''' <summary>
    ''' Clears the active flag on every work-table row of the given variant, whatever its options.
    ''' </summary>
    Public Sub Set_ALLInaktiv(Variante As String)
        Dim cn As GenericDevice
        Dim sSQL As String

        sSQL = "UPDATE tswiWebshopVarianten SET Aktiv=0 WHERE Variante='" & Tools.ReplaceHochkomma(Variante) & "'"
        cn = DirectCast(_mandant.MainDevice, GenericDevice)
        cn.GenericConnection.ExecuteNonQuery(sSQL)
    End Sub


    'für alle eingetragenen Variantenmöglichkeiten und deren Ausprägungen
    'erstellen wir eine lange Liste

    Public Sub Set_Variantenmoeglichkeiten(sArtikel As String, lWebshopID As Long)

        Dim rspVarArt As IGenericRecordset
        Dim rspVar As IGenericRecordset
        Dim rspOpt As IGenericRecordset
        Dim rspoptEx As IGenericRecordset

        Dim sSQL As String

        Dim cn As IGenericConnection
        Dim lookup As GenericDataLookup

        Dim i As Integer

        cn = DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection

        lookup = New GenericDataLookup(cn)

        ' The whole work table is emptied, not only this article's rows, so afterwards it holds
        ' only the combinations written below.
        sSQL = "DELETE FROM tswiWebshopVarianten"
        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

        'Recordset um in die Tabelle zu schreiben
        sSQL = "SELECT * FROM tswiWebshopVarianten WHERE 1=2"
        ' The WHERE 1=2 query returns no rows but exposes the table's columns, which gives a
        ' recordset that AddNew can append to.
        rspVarArt = New GenericRecordset(_mandant.MainDevice)
        rspVarArt.Open(sSQL)

        ' rspVar holds the article's own Variante, taken from KHKArtikel, and only when
        ' KHKVarianten gives that variant more than zero Auspraegungen. An article without
        ' variants therefore leaves the work table empty.
        sSQL = "SELECT Variante, Auspraegungen FROM KHKVarianten WHERE Mandant =" & _mandant.Id & " AND Auspraegungen>0 AND Variante='" & Tools.ReplaceHochkomma(lookup.GetString("Variante", "KHKArtikel", "Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(sArtikel, "'", "''") & "'")) & "'"
        rspVar = New GenericRecordset(_mandant.MainDevice)
        rspVar.Open(sSQL)
        ' i numbers the inserted rows consecutively from 1 across all loops and is written to the
        ' ID column.
        i = 1

        While Not rspVar.EOF
            'Recordset auf die Ausprägungen eines Artikels im KHK2 
            sSQL = "SELECT KHKVarianten.Variante, KHKVarianten.BezAuspraegung1, KHKVariantenAuspraegungen.Auspraegung1" &
                " FROM KHKVarianten INNER JOIN" &
                " KHKVariantenAuspraegungen ON KHKVarianten.Variante = KHKVariantenAuspraegungen.Variante AND KHKVarianten.Mandant = KHKVariantenAuspraegungen.Mandant" &
                " GROUP BY KHKVarianten.Variante, KHKVarianten.BezAuspraegung1, KHKVarianten.Mandant, KHKVariantenAuspraegungen.Auspraegung1" &
                " HAVING (KHKVarianten.Variante = '" & Tools.ReplaceHochkomma(rspVar("Variante")) & "') AND KHKVarianten.Mandant =" & _mandant.Id & " AND KHKVariantenAuspraegungen.Auspraegung1 IS NOT NULL"
            ' rspOpt has one row per distinct non-NULL first-dimension value of the variant,
            ' together with that dimension's label.
            rspOpt = New GenericRecordset(_mandant.MainDevice)
            rspOpt.Open(sSQL)
            While Not rspOpt.EOF
                ' rspoptEx lists the distinct second-dimension values among the article's variants
                ' that have a price in the 'EK' customer group's price list or in that list's base
                ' list. It does not depend on the current rspOpt row, so every first value is
                ' paired with every second value found. Example: first values S and M with second
                ' values rot and blau give four rows with IDs 1 to 4. For a single-dimension
                ' variant the grouping gives one row with NULL Auspraegung2, or none if no variant
                ' is priced.
                sSQL = "SELECT KHKVarianten.Variante, KHKVarianten.BezAuspraegung2, KHKVariantenAuspraegungen.Auspraegung2" &
                        " FROM KHKArtikel INNER JOIN" &
                        " KHKArtikelVarianten ON KHKArtikel.Artikelnummer = KHKArtikelVarianten.Artikelnummer AND KHKArtikel.Mandant = KHKArtikelVarianten.Mandant INNER JOIN" &
                        " KHKVarianten ON KHKArtikel.Variante = KHKVarianten.Variante AND KHKArtikel.Mandant = KHKVarianten.Mandant INNER JOIN" &
                        " KHKVariantenAuspraegungen ON KHKArtikelVarianten.AuspraegungID = KHKVariantenAuspraegungen.AuspraegungID AND KHKVarianten.Variante = KHKVariantenAuspraegungen.Variante AND" &
                        " KHKArtikelVarianten.Mandant = KHKVariantenAuspraegungen.Mandant AND KHKVarianten.Mandant = KHKVariantenAuspraegungen.Mandant LEFT OUTER JOIN" &
                        " KHKPreislistenArtikel ON KHKArtikelVarianten.Artikelnummer = KHKPreislistenArtikel.Artikelnummer AND KHKArtikelVarianten.Mandant = KHKPreislistenArtikel.Mandant AND" &
                        " KHKArtikelVarianten.AuspraegungID = KHKPreislistenArtikel.AuspraegungID" &
                        " WHERE KHKPreislistenArtikel.ListeID IN (" & lookup.GetInt32("PreislistenID", "jaldetoWebshopKundengruppen", "Mandant=" & _mandant.Id & " and Kuerzel='EK'") & "," & lookup.GetInt32("Basisliste", "KHKPreislisten", "Mandant=" & _mandant.Id & " and ID=" & lookup.GetInt32("PreislistenID", "jaldetoWebshopKundengruppen", "Mandant=" & _mandant.Id & " and Kuerzel='EK'") & "") & ") AND (KHKArtikel.Artikelnummer = '" & Replace(sArtikel, "'", "''") & "') AND (KHKArtikel.Mandant = " & _mandant.Id & ")" &
                        " GROUP BY KHKVarianten.Variante, KHKVarianten.BezAuspraegung2, KHKVariantenAuspraegungen.Auspraegung2"


                rspoptEx = New GenericRecordset(_mandant.MainDevice)
                rspoptEx.Open(sSQL)

                While Not rspoptEx.EOF
                    rspVarArt.AddNew()
                    rspVarArt("ID") = i
                    rspVarArt("Variante") = rspVar("Variante")
                    rspVarArt("Auspraegung1") = rspOpt("BezAuspraegung1")
                    rspVarArt("Auspraegung2") = rspoptEx("BezAuspraegung2")
                    rspVarArt("Option1") = rspOpt("Auspraegung1")
                    rspVarArt("Option2") = rspoptEx("Auspraegung2")

                    ' Aktiv is copied from the webshop's variant row whose AuspraegungID matches
                    ' this first and second value. When there is no second value, the Auspraegung2
                    ' IS NULL form is used, because "=" cannot match NULL.
                    If IsDBNull(rspoptEx("Auspraegung2")) Then

                        rspVarArt("Aktiv") = lookup.GetBoolean("Aktiv", "jaldetoWebshopArtikelVarianten", "Mandant=" & _mandant.Id & " AND WebShopID=" & lWebshopID & " AND Artikelnummer='" & Replace(sArtikel, "'", "''") & "' AND AuspraegungID=" & lookup.GetInt32("AuspraegungID", "KHKVariantenAuspraegungen", "Mandant=" & _mandant.Id & " AND Auspraegung1='" & Tools.ReplaceHochkomma(rspOpt("Auspraegung1")) & "' AND Auspraegung2 is NULL AND Variante='" & Tools.ReplaceHochkomma(rspVar("Variante")) & "'"))
                    Else
                        rspVarArt("Aktiv") = lookup.GetBoolean("Aktiv", "jaldetoWebshopArtikelVarianten", "Mandant=" & _mandant.Id & " AND WebShopID=" & lWebshopID & " AND Artikelnummer='" & Replace(sArtikel, "'", "''") & "' AND AuspraegungID=" & lookup.GetInt32("AuspraegungID", "KHKVariantenAuspraegungen", "Mandant=" & _mandant.Id & " AND Auspraegung1='" & Tools.ReplaceHochkomma(rspOpt("Auspraegung1")) & "' AND Auspraegung2='" & Tools.ReplaceHochkomma(rspoptEx("Auspraegung2")) & "' AND Variante='" & Tools.ReplaceHochkomma(rspVar("Variante")) & "'"))

                    End If
                    rspVarArt.Update()
                    i += 1
                    rspoptEx.MoveNext()
                End While

                rspOpt.MoveNext()
            End While
            rspVar.MoveNext()

        End While
        rspVar.AddNew()
        rspVar.Close()
        ' rspOpt and rspoptEx stay Nothing when their loops never ran, which is why they are
        ' checked before being closed.
        If Not rspOpt Is Nothing Then
            If rspOpt.State = GenericRecordsetState.Opened Then
                rspOpt.Close()
            End If
        End If
        If Not rspoptEx Is Nothing Then
            If rspoptEx.State = GenericRecordsetState.Opened Then
                rspoptEx.Close()
            End If
        End If
        rspVarArt.Close()

        ' Rows whose Aktiv stayed NULL after the inserts are set to 0, so that every row of the
        ' work table carries a definite flag.
        sSQL = "UPDATE tswiWebshopVarianten SET Aktiv=0 WHERE Aktiv is NULL"
        DirectCast(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

    End Sub

#End Region 'Variante und Auspraegung

End Module
