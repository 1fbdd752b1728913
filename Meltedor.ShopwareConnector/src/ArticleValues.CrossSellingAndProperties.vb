' Builds JSON text for an article's web-shop data (accessories, similar articles, property values
' and property sets) and keeps property sets in step with the shop through HTTP GET requests. Each
' builder fills a dictionary whose keys have the form "field:format". It then appends each entry
' to a StringBuilder, and the number after the colon picks the layout: 1 is quoted with a trailing
' comma, 2 is unquoted with a comma, 3 is quoted without a comma and 4 is unquoted without a
' comma. Property sets follow a fixed cycle: Create sends rows with imShop=0 and stores the shop's
' returned id, which flags them imShop=-1, and Update then resends those rows by that id. All
' requests start from Tools.GetCredentials and are skipped when it is empty.
Imports System.Text
Imports System.Web.Script.Serialization
Imports Sagede.OfficeLine.Data
Imports jaldeto.Shopware81
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.Core.Tools

Partial Module ArticleValues

#Region "Webshop-Artikelkalkulation"

#Region "Zusatzdaten"
    ''' <summary>
    ''' Returns a JSON array of objects of the form {"id":"&lt;ShopwareID&gt;"}, one for each row of
    ''' the chosen query. For example, rows with ShopwareID 5 and 9 give [{"id":"5"},{"id":"9"}],
    ''' and no rows give [].
    ''' </summary>
    Public ReadOnly Property Zubehoer(rs As IGenericRecordset, WebshopID As Integer)
        Get
            Dim WSrs As IGenericRecordset
            Dim SQLString As String
            Dim strkey As String
            Dim ValueCollection As Dictionary(Of String, String) = New Dictionary(Of String, String)()
            Dim keys() As String
            Dim sGesamt As String = ""

            Dim sbBereich As New StringBuilder()
            Dim LoopPosition As Integer = 0

            ' The shop's accessory IDs are read from the ERP accessory table only when setting
            ' 71102 is -2 and bCrossSelling is 1. In every other case they come from
            ' jaldetoWebshopArtikelZubehoer for this WebshopID.
            If ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71102)) = -2 Then
                If ShopwareConnector.bCrossSelling = 1 Then
                    ' ISNULL takes the accessory's own ShopwareID. If that is missing, it takes
                    ' the ShopwareID of that accessory's own accessories (the Z2/A2 joins). Rows
                    ' where both levels lack an ID are dropped, and GROUP BY removes duplicate
                    ' IDs.
                    SQLString = "SELECT ISNULL(A.ShopwareID,A2.ShopwareID) AS ShopwareID" &
                        " FROM KHKArtikelZubehoer Z" &
                        " LEFT JOIN jaldetoWebshopArtikel A ON A.Mandant=Z.Mandant AND A.Artikelnummer=Z.Zubehoernummer" &
                        " LEFT JOIN KHKArtikelZubehoer Z2 ON Z.Mandant=Z2.Mandant AND Z.Zubehoernummer=Z2.Ursprungsnummer" &
                        " LEFT JOIN jaldetoWebshopArtikel A2 ON A2.Mandant=Z2.Mandant AND A2.Artikelnummer=Z2.Zubehoernummer" &
                        " WHERE Z.Ursprungsnummer='" & Replace(Convert.ToString(rs.Item("Artikelnummer")), "'", "''") & "' AND Z.Mandant=" & _mandant.Id & " AND NOT (A.ShopwareID IS NULL AND A2.ShopwareID IS NULL) " &
                        "GROUP BY ISNULL(A.ShopwareID, A2.ShopwareID)"
                Else
                    ' The rows must carry a ShopwareID column, because the loop below reads it by
                    ' name.
                    SQLString = "SELECT * FROM jaldetoWebshopArtikelZubehoer WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(Convert.ToString(rs.Item("Artikelnummer")), "'", "''") & "' AND WebshopID=" & WebshopID & ""
                End If
            Else
                SQLString = "SELECT * FROM jaldetoWebshopArtikelZubehoer WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(Convert.ToString(rs.Item("Artikelnummer")), "'", "''") & "' AND WebshopID=" & WebshopID & ""
            End If
            WSrs = New GenericRecordset(_mandant.MainDevice)
            WSrs.Open(SQLString, False)

            While Not WSrs.EOF()

                ' Clearing the dictionary for each row means only the current row's single entry
                ' is rendered.
                ValueCollection.Clear()

                ' Format 3 writes the value quoted without a trailing comma, because id is the
                ' only field in each object.
                ValueCollection.Add("id:3", ConversionHelper.ToString(WSrs("ShopwareID")))

                For Each key In ValueCollection.Keys
                    keys = Split(key, ":")

                    ' Any format number other than 1 to 4 appends nothing. When a value is
                    ' Nothing, the quoted formats write an empty "" and the unquoted formats write
                    ' nothing after the colon.
                    Select Case CInt(keys(1))
                        Case 1
                            If ValueCollection.Item(key) Is Nothing Then
                                sGesamt = sbBereich.Append("""" & keys(0) & """:""" & """,").ToString()
                            Else
                                sGesamt = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """,").ToString()
                            End If
                        Case 2
                            If ValueCollection.Item(key) Is Nothing Then
                                sGesamt = sbBereich.Append("""" & keys(0) & """:" & ",").ToString()
                            Else
                                sGesamt = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString() & ",").ToString()
                            End If
                        Case 3
                            If ValueCollection.Item(key) Is Nothing Then
                                sGesamt = sbBereich.Append("""" & keys(0) & """:""" & """").ToString()
                            Else
                                sGesamt = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """").ToString()
                            End If
                        Case 4
                            If ValueCollection.Item(key) Is Nothing Then
                                sGesamt = sbBereich.Append("""" & keys(0) & """:" & "").ToString()
                            Else
                                sGesamt = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString()).ToString()
                            End If
                    End Select
                Next key

                ' "},{" is appended after every row except the last, found by comparing the
                ' zero-based LoopPosition with RecordCount - 1. The enclosing "[{" and "}]" are
                ' added only at the end.
                If LoopPosition <> WSrs.RecordCount - 1 Then
                    sGesamt = sbBereich.Append("},{").ToString()
                End If

                LoopPosition += 1

                WSrs.MoveNext()
            End While
            WSrs.Close()

            ' sGesamt holds the builder's content after the latest append, so it stays empty only
            ' when no row was read.
            If Not sGesamt = "" Then
                Return "[{" & sGesamt & "}]"
            Else
                Return "[]"
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same output format as Zubehoer, read from jaldetoWebshopArtikelaehnlicheArtikel for this
    ''' WebshopID.
    ''' </summary>
    Public ReadOnly Property aehnlicheArtikel(rs As IGenericRecordset, WebshopID As Integer)
        Get
            Dim WSrs As IGenericRecordset
            Dim SQLString As String
            Dim strkey As String
            Dim ValueCollection As Dictionary(Of String, String) = New Dictionary(Of String, String)()
            Dim keys() As String
            Dim sGesamt As String = ""

            Dim sbBereich As New StringBuilder()
            Dim LoopPosition As Integer = 0

            ' Rows are matched on Mandant, WebshopID and the article number, with single quotes
            ' doubled.
            SQLString = "SELECT * FROM jaldetoWebshopArtikelaehnlicheArtikel WHERE Mandant=" & _mandant.Id & " AND Artikelnummer='" & Replace(Convert.ToString(rs.Item("Artikelnummer")), "'", "''") & "' AND WebshopID=" & WebshopID & ""
            WSrs = New GenericRecordset(_mandant.MainDevice)
            WSrs.Open(SQLString, False)

            While Not WSrs.EOF()

                ValueCollection.Clear()

                ValueCollection.Add("id:3", ConversionHelper.ToString(WSrs("ShopwareID")))

                For Each key In ValueCollection.Keys
                    keys = Split(key, ":")

                    Select Case CInt(keys(1))
                        Case 1
                            If ValueCollection.Item(key) Is Nothing Then
                                sGesamt = sbBereich.Append("""" & keys(0) & """:""" & """,").ToString()
                            Else
                                sGesamt = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """,").ToString()
                            End If
                        Case 2
                            If ValueCollection.Item(key) Is Nothing Then
                                sGesamt = sbBereich.Append("""" & keys(0) & """:" & ",").ToString()
                            Else
                                sGesamt = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString() & ",").ToString()
                            End If
                        Case 3
                            If ValueCollection.Item(key) Is Nothing Then
                                sGesamt = sbBereich.Append("""" & keys(0) & """:""" & """").ToString()
                            Else
                                sGesamt = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """").ToString()
                            End If
                        Case 4
                            If ValueCollection.Item(key) Is Nothing Then
                                sGesamt = sbBereich.Append("""" & keys(0) & """:" & "").ToString()
                            Else
                                sGesamt = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString()).ToString()
                            End If

                    End Select

                Next key

                ' The separator logic is the same as in Zubehoer: no "},{" after the last row, so
                ' the result is [{...},{...}], or [] when there are no rows.
                If LoopPosition <> WSrs.RecordCount - 1 Then
                    sGesamt = sbBereich.Append("},{").ToString()
                End If

                LoopPosition += 1

                WSrs.MoveNext()
            End While
            WSrs.Close()

            If Not sGesamt = "" Then
                Return "[{" & sGesamt & "}]"
            Else
                Return "[]"
            End If

        End Get
    End Property


#End Region

#Region "Propertys"

    ''' <summary>
    ''' Sends each set not yet in the shop (imShop=0) with mode=32. On success it stores the id from
    ''' the response. Any exception, whether from the request, the parsing or a missing key, is
    ''' swallowed, so the row stays at imShop=0 and is sent again on the next run.
    ''' </summary>
    Public Sub Create_Artikeleigenschaften_Sets()

        Dim wClient As New System.Net.WebClient()
        Dim Result As String
        Dim uristring As String

        ' The credentials string is used as the start of the request URI, and the mode and data
        ' parameters are appended to it.
        Dim credentials As String = Tools.GetCredentials

        If credentials = "" Then
            Exit Sub
        End If


        Dim SQLString As String = "SELECT * FROM jaldetoWebshopArtikelEigenschaftenSets WHERE imShop=0"
        Dim rs As IGenericRecordset

        rs = New GenericRecordset(_mandant.MainDevice)
        rs.Open(SQLString, False)

        While Not rs.EOF()

            ' erstellen der Uri zum ausführen
            uristring = credentials + "&mode=32&data=" & add_properties(rs)

            Try
                Result = wClient.DownloadString(uristring)
                Dim propertyGroupID As Integer
                Dim jss As New JavaScriptSerializer()
                Dim dict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(Result)
                ' The response must deserialize to an object with a "data" object holding "id".
                ' The nested lookup is late-bound, and any failure here skips the local update
                ' below.
                propertyGroupID = dict("data")("id")

                ' The local row is found by its name, not by a key, so the returned id is written
                ' to every set row that has this name.
                SetpropertyGroupID_imShop(propertyGroupID, rs("name"))
            Catch ex As Exception
            End Try
            rs.MoveNext()
        End While
        rs.Close()
    End Sub

    Public Sub Update_Artikeleigenschaften_Sets()

        Dim wClient As New System.Net.WebClient()
        Dim Result As String
        Dim uristring As String

        Dim credentials As String = Tools.GetCredentials
        If credentials = "" Then
            Exit Sub
        End If

        ' Only sets already linked to a shop id (imShop=-1) are resent.
        Dim SQLString As String = "SELECT * FROM jaldetoWebshopArtikelEigenschaftenSets WHERE imShop=-1"
        Dim rs As IGenericRecordset

        rs = New GenericRecordset(_mandant.MainDevice)
        rs.Open(SQLString, False)

        While Not rs.EOF()

            ' erstellen der Uri zum ausführen
            uristring = credentials + "&mode=34&id=" & rs("ID") & "&data=" & add_properties(rs)
            ' The response is ignored and errors are swallowed, so Update never changes local
            ' state.
            Try
                Result = wClient.DownloadString(uristring)
            Catch ex As Exception
            End Try
            rs.MoveNext()
        End While
        rs.Close()
    End Sub
    ''' <summary>
    ''' Builds one JSON object from the set row. For example, name "Farbe", position 1, comparable 0
    ''' and sortmode "x" give {"name":"Farbe","position":"1","comparable":"0","sortmode":"x"}.
    ''' Position and comparable use format 1, so they are sent quoted.
    ''' </summary>
    Public Function add_properties(rs As IGenericRecordset)

        Dim add_propertiesText As String = ""
        Dim strkey As String
        Dim ValueCollection As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim keys() As String

        Dim sbBereich As New StringBuilder()

        ValueCollection.Add("name:1", ReplaceZeichen(ConversionHelper.ToString(rs("name")), False, True))
        ValueCollection.Add("position:1", rs("position"))
        ValueCollection.Add("comparable:1", rs("comparable"))
        ' sortmode must stay the last entry with format 3 so that no trailing comma is left. This
        ' relies on the dictionary enumerating entries in insertion order.
        ValueCollection.Add("sortmode:3", ReplaceZeichen(ConversionHelper.ToString(rs("sortmode")), False, True))

        For Each key In ValueCollection.Keys

            keys = Split(key, ":")

            Select Case CInt(keys(1))
                Case 1
                    add_propertiesText = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """,").ToString()
                Case 2
                    add_propertiesText = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString() & ",").ToString()
                Case 3
                    add_propertiesText = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """").ToString()
                Case 4
                    add_propertiesText = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString()).ToString()
            End Select
        Next key

        Return "{" + add_propertiesText + "}"

    End Function

    ''' <summary>
    ''' Runs two updates, and their order matters. The first writes the shop id onto the row or rows
    ''' found by name. The second then finds the rows by that new ID and sets imShop=-1, which moves
    ''' them from Create's selection to Update's.
    ''' </summary>
    Public Sub SetpropertyGroupID_imShop(propertyGroupID As Integer, name As String)

        Dim Query As String = "UPDATE jaldetoWebshopArtikelEigenschaftenSets SET ID = " & propertyGroupID & " WHERE name='" & Tools.ReplaceHochkomma(name) & "'"
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Query)

        Query = "UPDATE jaldetoWebshopArtikelEigenschaftenSets SET imShop = -1 WHERE ID=" & propertyGroupID & ""
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Query)


    End Sub


    ''' <summary>
    ''' Sends mode=33 with the set ID as the data value. Locally it removes only this client's
    ''' option values for that SetID and leaves the set row itself unchanged.
    ''' </summary>
    Public Sub Delete_Artikeleigenschaften_Sets(ID As Integer)

        Dim wClient As New System.Net.WebClient()
        Dim Result As String
        Dim uristring As String
        Dim Query As String
        Dim credentials As String = Tools.GetCredentials
        If credentials = "" Then
            Exit Sub
        End If

        ' erstellen der Uri zum ausführen
        uristring = credentials + "&mode=33&data=" & ID
        Try
            Result = wClient.DownloadString(uristring)
        Catch ex As Exception
            Exit Sub
        End Try

        ' The local delete runs only when the request succeeded.
        Query = "DELETE FROM jaldetoWebshopArtikelEigenschaftenOptionsValues WHERE SetID=" & ID & " AND Mandant=" & _mandant.Id & ""
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Query)

    End Sub

#End Region

#Region "Properties Values"
    Public ReadOnly Property propertyValues(SetID As Integer, WebshopID As Integer, Artikelnummer As String)
        Get
            Dim add_propertiesText As String = ""
            Dim strkey As String
            Dim ValueCollection As New Dictionary(Of String, String)()
            Dim keys() As String
            Dim sbBereich As New StringBuilder()
            Dim SqlString As String
            Dim rs As IGenericRecordset
            Dim LoopPosition As Integer = 0

            ' Values are filtered by set, web shop and article number. Unlike the Zubehoer query,
            ' the Mandant is not part of this filter.
            SqlString = "SELECT * FROM jaldetoWebshopArtikelEigenschaftenOptionsValues WHERE SetID=" & SetID & " AND WebshopID=" & WebshopID & " AND Artikelnummer='" & Replace(Artikelnummer, "'", "''") & "'"
            rs = New GenericRecordset(_mandant.MainDevice)
            rs.Open(SqlString, False)
            ' Each row becomes an object of the form {"option":{...},"value":"..."}. Unlike
            ' Zubehoer and aehnlicheArtikel, an empty result returns "[{}]" rather than "[]".
            While Not rs.EOF()

                ValueCollection.Clear()
                ValueCollection.Add("option:1", get_option(rs))
                ValueCollection.Add("value:3", Tools.ReplaceZeichen(rs("value"), False, False))


                For Each key In ValueCollection.Keys

                    keys = Split(key, ":")

                    Select Case CInt(keys(1))
                        Case 1
                            ' The option entry already holds a JSON object from get_option, so it
                            ' is written unquoted even though its format is 1. For example:
                            ' {"option":{"name":"Farbe","filterable":"1"},"value":"rot"}.
                            If keys(0) = "option" Then
                                add_propertiesText = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString() & ",").ToString()
                            Else
                                add_propertiesText = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """,").ToString()
                            End If
                        Case 2
                            add_propertiesText = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString() & ",").ToString()
                        Case 3
                            add_propertiesText = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """").ToString()
                        Case 4
                            add_propertiesText = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString()).ToString()
                    End Select

                Next key

                ' As in Zubehoer, the separator is skipped after the last row, which depends on
                ' RecordCount matching the number of rows read.
                If LoopPosition <> rs.RecordCount - 1 Then
                    add_propertiesText = sbBereich.Append("},{").ToString()
                End If

                LoopPosition += 1
                rs.MoveNext()
            End While

            rs.Close()
            Return "[{" + add_propertiesText + "}]"
        End Get
    End Property
    ''' <summary>
    ''' Builds the nested option object from the row's options and filterable columns. The result is
    ''' embedded unquoted by propertyValues.
    ''' </summary>
    Public Function get_option(rs As IGenericRecordset)

        Dim add_propertiesText As String = ""
        Dim strkey As String
        Dim ValueCollection As New Dictionary(Of String, String)()
        Dim keys() As String
        Dim sbBereich As New StringBuilder()

        'hier werden die Parameter festgelegt
        ValueCollection.Add("name:1", Tools.ReplaceZeichen(rs("options"), False, False))
        ' filterable is converted to an integer and then stored in the string dictionary, so
        ' format 3 sends it quoted. For example, -1 becomes "filterable":"-1".
        ValueCollection.Add("filterable:3", ConversionHelper.ToInt32(rs("filterable")))

        For Each key In ValueCollection.Keys

            keys = Split(key, ":")

            Select Case CInt(keys(1))
                Case 1
                    add_propertiesText = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """,").ToString()
                Case 2
                    add_propertiesText = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString() & ",").ToString()
                Case 3
                    add_propertiesText = sbBereich.Append("""" & keys(0) & """:""" & ValueCollection.Item(key).ToString() & """").ToString()
                Case 4
                    add_propertiesText = sbBereich.Append("""" & keys(0) & """:" & ValueCollection.Item(key).ToString()).ToString()
            End Select
        Next key

        Return "{" + add_propertiesText + "}"

    End Function
#End Region

#Region "EKPreis"

    ''' <summary>
    ''' Setting 71368 chooses which purchase price column of rs is returned: 0 gives 0, -1 gives
    ''' KalkulatorischerEK, -2 gives MittlererEK and -3 gives LetzterEK. Any other value leaves
    ''' EKPreis at its default of 0.
    ''' </summary>
    Public Function get_EKPreis(rs As IGenericRecordset)
        Dim EKPreis As Decimal
        Select Case ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue(71368))
            Case 0
                EKPreis = 0.00
            Case -1
                EKPreis = ConversionHelper.ToDecimal(rs("KalkulatorischerEK"))
            Case -2
                EKPreis = ConversionHelper.ToDecimal(rs("MittlererEK"))
            Case -3
                EKPreis = ConversionHelper.ToDecimal(rs("LetzterEK"))
        End Select
        Return EKPreis
    End Function

#End Region

#End Region

End Module
