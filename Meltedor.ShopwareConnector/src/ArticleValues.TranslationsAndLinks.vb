' Builds JSON array text for a shop article. It produces one translation object per shop language,
' using the article's description rows and per-language metadata. It also produces link objects
' for the manufacturer and for the article's own link rows. Both builders collect fields in a
' dictionary whose keys carry a format code after a colon, then serialize them with the same
' scheme into a StringBuilder. Objects are joined with "},{" and wrapped as "[{...}]", and "[]" is
' returned when nothing was written. MESprache maps a unit of measure into another language
' through its unit id in language 1, and SqlEscape prepares every value spliced into the SQL
' filters.
Imports System.Text
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Interop
Imports jaldeto.Shopware81
Partial Friend Module ArticleValues
    ''' <summary>
    ''' Returns one JSON object per shop language. A main-language object built from rs itself comes
    ''' first, followed by objects for the KHKArtikelBezeichnung rows whose language is not skipped.
    ''' Control jumps by GoTo between the main-language branches and the shared body at
    ''' mainuse_entry, and MainUse tells that body which way to go back.
    ''' </summary>
    Public ReadOnly Property translations(rs As IGenericRecordset) 'json coded translation elements
        Get
            ' Keys are "field:code". The code after the colon picks the output format at
            ' output_values, and the order in which keys are added is the order in which fields
            ' are written.
            Dim translationvalues As New Dictionary(Of String, String)
            Dim formattedvalues() As String
            Dim output As String = ""
            Dim builder As New StringBuilder
            Dim translationQuery As String
            Dim translationRS, MetadatenRS As IGenericRecordset
            Dim language As String = ""

            ' LK is used for all the single-value lookups below, so most fields cost one query
            ' each.
            Dim conn As IGenericConnection = CType(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim LK As New GenericDataLookup(conn)
            ' Counts the objects written so far. Every object after the first is preceded by
            ' "},{".
            Dim counter As Integer = 0
            Dim SpracheID As Integer = 0
            Dim MainUse As Boolean

            translationQuery = "SELECT * FROM KHKArtikelBezeichnung WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlEscape(rs("Artikelnummer")) & "'"

            translationRS = New GenericRecordset(_mandant.MainDevice)
            translationRS.Open(translationQuery)
            MainUse = False
            ' With no description rows, only the main-language object can be produced. If its
            ' conditions fail, the result is "[]".
            If translationRS.EOF Then

                ' Hauptsprache
                language = LK.GetString("Bezeichnung", "KHKGruppen", "Mandant=0 AND Typ=2 AND Gruppe='D'")
                ' Group type 2 with Gruppe 'D' supplies the main language name. The object is
                ' built only when that name is "Deutsch" and its shop SprachID is not 1. And
                ' evaluates both sides, so the lookup always runs.
                If language = "Deutsch" And Not LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'") = 1 Then
                    translationvalues.Clear()
                    translationvalues.Add("shopId:1", LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'"))
                    ' ToInt32 compared with False means compared with 0. A zero setting 71022 uses
                    ' Bezeichnung1 alone, and any other value appends Bezeichnung2 after a space.
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71022)) = False Then
                        translationvalues.Add("name:1", ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung1")), False, False))
                    Else
                        translationvalues.Add("name:1", ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung1")), False, False) & " " & ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung2")), False, False))
                    End If
                    ' MainUse makes the shared body come back here for the long description, which
                    ' is taken from rs rather than from a description row.
                    MainUse = True
                    GoTo mainuse_entry
' Reached only from the MainUse check, after metadata and packUnit have been added.
' descriptionLong is added last because it is the field written without a trailing comma.
mainuse_longdes:
                    translationvalues.Add("descriptionLong:3", ReplaceZeichen(DescriptionTranslation(rs), False, False))
                    GoTo output_values
                Else
                    translationRS.Close()
                    Return "[]"
                End If
            Else

                ' Hauptsprache 2018.1
                language = LK.GetString("Bezeichnung", "KHKGruppen", "Mandant=0 AND Typ=2 AND Gruppe='D'")
                ' Same main-language object as above. Because description rows exist here, a
                ' failing condition falls through to the row loop instead of returning "[]".
                If language = "Deutsch" And Not LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'") = 1 Then
                    translationvalues.Clear()
                    translationvalues.Add("shopId:1", LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'"))
                    If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71022)) = False Then
                        translationvalues.Add("name:1", ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung1")), False, False))
                    Else
                        translationvalues.Add("name:1", ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung1")), False, False) & " " & ReplaceZeichen(ConversionHelper.ToString(rs("Bezeichnung2")), False, False))
                    End If
                    MainUse = True
                    GoTo mainuse_entry
' Target used when translationRS still has rows after the main-language object.
mainuse_longdes2:
                    translationvalues.Add("descriptionLong:3", ReplaceZeichen(DescriptionTranslation(rs), False, False))
                    GoTo output_values
                End If

' Re-entered by GoTo after the main-language object is written, so MainUse is reset before
' description rows are handled.
nextlanguage:
                MainUse = False
                While Not translationRS.EOF
                    ' Each row's Sprache code is resolved to a language name through group type 2.
                    language = LK.GetString("Bezeichnung", "KHKGruppen", "Mandant=0 AND Typ=2 AND Gruppe='" & SqlEscape(translationRS("Sprache")) & "'")

                    ' Rows with an empty language name, or whose language has SprachID 0 or 1, are
                    ' skipped and never produce an object in this loop.
                    If language = "" Or ((LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'") = 0) Or (LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'") = 1)) Then GoTo Nextitem
                    ' Separator before every object except the very first, including the first row
                    ' object after a main-language object.
                    If counter > 0 Then output = builder.Append("},{").ToString

                    translationvalues.Clear()
                    translationvalues.Add("shopId:1", LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'"))

                    ' The description row's name is added only when the metadata has no
                    ' BezeichnungImShop for this article, client, language and shop. Otherwise the
                    ' metadata block below sets the name.
                    If (ConversionHelper.ToString(LK.GetString("BezeichnungImShop", "jaldetoWebshopSprachenArtikelMetadaten", "Artikel='" & SqlEscape(rs("Artikelnummer")) & "' AND Mandant =" & _mandant.Id & " " & " AND SprachID = " & LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'") & " AND WebshopID =" & rs("WebshopID") & "")) = "") Then
                        If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71022)) = False Then
                            translationvalues.Add("name:1", ReplaceZeichen(ConversionHelper.ToString(translationRS("Bezeichnung1")), False, False))
                        Else
                            translationvalues.Add("name:1", ReplaceZeichen(ConversionHelper.ToString(translationRS("Bezeichnung1")), False, False) & " " & ReplaceZeichen(ConversionHelper.ToString(translationRS("Bezeichnung2")), False, False))
                        End If
                    End If

' Shared body for the main-language object and for each description row. language must already
' hold the name whose SprachID is used here.
mainuse_entry:
                    SpracheID = LK.GetInt32("SprachID", "jaldetoWebshopSprachen", "Sprache='" & SqlEscape(language) & "'")

                    ' Metadata is matched by article, client, SprachID and the article's
                    ' WebshopID.
                    translationQuery = "SELECT * FROM jaldetoWebshopSprachenArtikelMetadaten WHERE Artikel='" & SqlEscape(rs("Artikelnummer")) & "' AND Mandant =" & _mandant.Id & " " & "AND SprachID = " & SpracheID & " AND WebshopID =" & rs("WebshopID") & ""

                    MetadatenRS = New GenericRecordset(_mandant.MainDevice)
                    MetadatenRS.Open(translationQuery)

                    ' Without a metadata row, the object gets only shopId, name (when set),
                    ' packUnit and descriptionLong.
                    If Not MetadatenRS.EOF = True Then
                        If Not ConversionHelper.ToString(MetadatenRS("BezeichnungImShop")) = "" Then
                            ' The indexer replaces an existing name or adds it when the
                            ' description-row branch skipped it, keeping it before the metadata
                            ' fields.
                            translationvalues("name:1") = ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("BezeichnungImShop")), False, False)
                        End If
                        ' Each metadata column passes through ReplaceZeichen and is added as a
                        ' quoted field with a trailing comma.
                        translationvalues.Add("keywords:1", ConversionHelper.ToString(ReplaceZeichen(CStr(MetadatenRS("Keywords")), False, False)))
                        translationvalues.Add("description:1", ConversionHelper.ToString(ReplaceZeichen(CStr(MetadatenRS("Kurzbeschreibung")), False, False)))
                        translationvalues.Add("metaTitle:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("Title")), False, False)))
                        translationvalues.Add("attr1:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("Freitextfeld1")), False, False)))
                        translationvalues.Add("attr2:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("Freitextfeld2")), False, False)))
                        translationvalues.Add("attr3:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr3")), False, False)))
                        translationvalues.Add("attr4:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr4")), False, False)))
                        translationvalues.Add("attr5:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr5")), False, False)))
                        translationvalues.Add("attr6:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr6")), False, False)))
                        translationvalues.Add("attr7:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr7")), False, False)))
                        translationvalues.Add("attr8:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr8")), False, False)))
                        translationvalues.Add("attr9:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr9")), False, False)))
                        translationvalues.Add("attr10:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr10")), False, False)))
                        translationvalues.Add("attr11:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr11")), False, False)))
                        translationvalues.Add("attr12:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr12")), False, False)))
                        translationvalues.Add("attr13:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr13")), False, False)))
                        translationvalues.Add("attr14:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr14")), False, False)))
                        translationvalues.Add("attr15:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr15")), False, False)))
                        translationvalues.Add("attr16:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr16")), False, False)))
                        translationvalues.Add("attr18:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr18")), False, False)))
                        translationvalues.Add("attr19:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr19")), False, False)))
                        translationvalues.Add("attr20:1", ConversionHelper.ToString(ReplaceZeichen(ConversionHelper.ToString(MetadatenRS("attr20")), False, False)))
                    End If
                    MetadatenRS.Close()

                    ' Translates the article's unit into this object's language. For example, a
                    ' unit "Stk" whose language-1 EinheitID is 7 becomes the Mengeneinheit of the
                    ' SpracheID row with EinheitID 7.
                    translationvalues.Add("packUnit:1", MESprache(SpracheID, CStr(rs("Mengeneinheit"))))

                    ' For the main-language object, control jumps back to whichever main branch
                    ' started it. EOF tells them apart, since only the first branch runs when
                    ' there are no rows.
                    If MainUse = True Then
                        If translationRS.EOF Then GoTo mainuse_longdes Else GoTo mainuse_longdes2
                    End If
                    ' For description rows, the long description comes from the current
                    ' translationRS row.
                    translationvalues.Add("descriptionLong:3", ReplaceZeichen(DescriptionTranslation(translationRS), False, False))

output_values:
                    ' Codes: 1 writes a quoted value plus comma, 2 a bare value plus comma, 3 a
                    ' quoted value with no comma, 4 a bare value with no comma. For example,
                    ' shopId:1 with "2" writes "shopId":"2", and descriptionLong:3 with "Text"
                    ' writes "descriptionLong":"Text".
                    For Each translationValue In translationvalues.Keys
                        formattedvalues = Split(translationValue, ":")
                        Select Case CInt(formattedvalues(1))
                            Case 1
                                ' A Nothing value is written as an empty quoted string.
                                If translationvalues.Item(translationValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:""" & """" & ",").ToString Else output = builder.Append("""" & formattedvalues(0) & """:""" & translationvalues.Item(translationValue).ToString & """" & ",").ToString
                            Case 2
                                If translationvalues.Item(translationValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:" & "" & ",").ToString Else output = builder.Append("""" & formattedvalues(0) & """:" & translationvalues.Item(translationValue).ToString & ",").ToString
                            Case 3
                                If translationvalues.Item(translationValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:""" & """").ToString Else output = builder.Append("""" & formattedvalues(0) & """:""" & translationvalues.Item(translationValue).ToString & """").ToString
                            Case 4
                                If translationvalues.Item(translationValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:" & "").ToString Else output = builder.Append("""" & formattedvalues(0) & """:" & translationvalues.Item(translationValue).ToString).ToString
                        End Select
                    Next
                    ' Counted only once an object's fields have been written, so skipped rows
                    ' never trigger a separator.
                    counter += 1

                    ' After the main-language object, the method finishes when there are no
                    ' description rows. Otherwise it enters the loop without MoveNext, so the
                    ' first row is still processed.
                    If MainUse = True Then
                        If translationRS.EOF Then translationRS.Close() : GoTo Leave_Loop Else GoTo nextlanguage
                    End If
' Reached both by skipped rows and by the end of each written row object.
Nextitem:
                    translationRS.MoveNext()
                End While
                translationRS.Close()
            End If
Leave_Loop:
            ' Two objects give "[{...},{...}]", since the separators already sit between them.
            Return If(output <> "", "[{" & output & "}]", "[]")
        End Get
    End Property

    ''' <summary>
    ''' Finds the unit's EinheitID among SprachID 1 entries, then returns the Mengeneinheit stored
    ''' for the requested SprachID with that same EinheitID.
    ''' </summary>
    Public ReadOnly Property MESprache(SprachID As Integer, Mengeneinheit As String)
        Get
            Dim HauptsprachenID As Integer

            Dim conn As IGenericConnection = CType(_mandant.MainDevice, GenericDevice).GenericConnection
            Dim LK As New GenericDataLookup(conn)

            HauptsprachenID = LK.GetInt32("EinheitID", "jaldetoWebshopEinheiten", "SprachID=1" & " AND " & "Mengeneinheit='" & SqlEscape(Mengeneinheit) & "'")

            Return LK.GetString("Mengeneinheit", "jaldetoWebshopEinheiten", "SprachID=" & SprachID & " AND " & "EinheitID=" & HauptsprachenID)
        End Get
    End Property

    ''' <summary>
    ''' Returns a JSON array of {name, link} objects. A manufacturer link may come first, then one
    ''' object follows for each jaldetoWebshopArtikelLinks row of this article and shop.
    ''' </summary>
    Public ReadOnly Property links(rs As IGenericRecordset, WebshopID As Integer) 'json coded translation elements
        Get
            Dim linkvalues As New Dictionary(Of String, String)
            Dim formattedvalues() As String
            Dim output As String = ""
            Dim builder As New StringBuilder
            Dim linksQuery As String
            Dim linksRS, HerstellerRS As IGenericRecordset
            Dim counter As Integer = 0


            ' The article rows are opened before the manufacturer check because the separator
            ' logic there tests linksRS.EOF.
            linksQuery = "SELECT * FROM jaldetoWebshopArtikelLinks WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & SqlEscape(rs("Artikelnummer")) & "' AND WebshopID=" & WebshopID & ""
            linksRS = New GenericRecordset(_mandant.MainDevice)
            linksRS.Open(linksQuery)

            linkvalues.Clear()

            ' The manufacturer link is considered only when the article's SupplierId differs from
            ' setting 71023.
            If SupplierId(rs) <> _mandant.PropertyManager.GetValue(71023) Then

                linksQuery = "SELECT HerstellerID, Link FROM jaldetoWebshopHersteller WHERE Mandant=" & _mandant.Id & " AND HerstellerID=" & SupplierId(rs) & ""
                HerstellerRS = New GenericRecordset(_mandant.MainDevice)
                HerstellerRS.Open(linksQuery)

                ' Only a found manufacturer with a non-empty Link yields the "Hersteller-Link"
                ' object. name:1 is written with a comma, and link:3 closes the object.
                If Not HerstellerRS.EOF = True And Not ConversionHelper.ToString(HerstellerRS("Link")) = "" Then
                    linkvalues.Add("name:1", "Hersteller-Link")
                    linkvalues.Add("link:3", ConversionHelper.ToString(ReplaceZeichen(CStr(HerstellerRS("Link")), False, False)))

                    For Each linkValue In linkvalues.Keys
                        formattedvalues = Split(linkValue, ":")
                        Select Case CInt(formattedvalues(1))
                            Case 1
                                If linkvalues.Item(linkValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:""" & """" & ",").ToString Else output = builder.Append("""" & formattedvalues(0) & """:""" & linkvalues.Item(linkValue).ToString & """" & ",").ToString
                            Case 2
                                If linkvalues.Item(linkValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:" & "" & ",").ToString Else output = builder.Append("""" & formattedvalues(0) & """:" & linkvalues.Item(linkValue).ToString & ",").ToString
                            Case 3
                                If linkvalues.Item(linkValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:""" & """").ToString Else output = builder.Append("""" & formattedvalues(0) & """:""" & linkvalues.Item(linkValue).ToString & """").ToString
                            Case 4
                                If linkvalues.Item(linkValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:" & "").ToString Else output = builder.Append("""" & formattedvalues(0) & """:" & linkvalues.Item(linkValue).ToString).ToString
                        End Select
                    Next

                End If

                ' The separator is written only when article link rows follow and a manufacturer
                ' link was present.
                If Not linksRS.EOF = True And Not ConversionHelper.ToString(HerstellerRS("Link")) = "" Then
                    output = builder.Append("},{").ToString
                End If

                HerstellerRS.Close()

            End If

            linkvalues.Clear()

            While Not linksRS.EOF 'WHILE

                ' Cleared per row so each object holds exactly name and link, in that order.
                linkvalues.Clear()
                ' The name is taken as stored, while the link passes through ReplaceZeichen.
                linkvalues.Add("name:1", ConversionHelper.ToString(linksRS("Name")))
                linkvalues.Add("link:3", ConversionHelper.ToString(ReplaceZeichen(CStr(linksRS("Link")), False, False)))

                For Each linkValue In linkvalues.Keys
                    formattedvalues = Split(linkValue, ":")
                    Select Case CInt(formattedvalues(1))
                        Case 1
                            If linkvalues.Item(linkValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:""" & """" & ",").ToString Else output = builder.Append("""" & formattedvalues(0) & """:""" & linkvalues.Item(linkValue).ToString & """" & ",").ToString
                        Case 2
                            If linkvalues.Item(linkValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:" & "" & ",").ToString Else output = builder.Append("""" & formattedvalues(0) & """:" & linkvalues.Item(linkValue).ToString & ",").ToString
                        Case 3
                            If linkvalues.Item(linkValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:""" & """").ToString Else output = builder.Append("""" & formattedvalues(0) & """:""" & linkvalues.Item(linkValue).ToString & """").ToString
                        Case 4
                            If linkvalues.Item(linkValue) Is Nothing Then output = builder.Append("""" & formattedvalues(0) & """:" & "").ToString Else output = builder.Append("""" & formattedvalues(0) & """:" & linkvalues.Item(linkValue).ToString).ToString
                    End Select
                Next
                ' A separator follows every row except the last, based on RecordCount. With 3
                ' rows, counter 0 and 1 append "},{" and counter 2 does not.
                If Not counter = linksRS.RecordCount - 1 Then output = builder.Append("},{").ToString
                counter += 1

                linksRS.MoveNext()
            End While

            linksRS.Close()
            ' With no manufacturer link and no rows, output stays empty and "[]" is returned.
            Return If(output <> "", "[{" & output & "}]", "[]")
        End Get
    End Property

    ''' <summary>
    ''' Converts with ConversionHelper.ToString and doubles single quotes so the value can sit
    ''' inside a '...' SQL literal. For example, 12'5 becomes 12''5.
    ''' </summary>
    Private Function SqlEscape(value As Object) As String
        Return Replace(ConversionHelper.ToString(value), "'", "''")
    End Function

End Module
