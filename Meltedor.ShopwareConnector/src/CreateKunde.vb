' Sends customers and customer groups from the ERP database to a web shop and writes the id the
' shop returns back into local tables. The JSON is built by hand and passed in the query string of
' a GET request made with WebClient. ICreateKunde calls add_Kunde, which builds the top-level
' customer object and embeds the nested objects from add_billing (with add_billing_attributes
' inside it) and add_shipping. These builders call get_Ansprechpartner for contact names on
' company addresses and add_country for country ids. ICreateKundegruppe calls add_Kundengruppe in
' the same way; the two share the module field BruttoNetto, which add_Kundengruppe must set before
' ICreateKundegruppe reads it. Every builder collects "name:tag" keys in a Dictionary and
' serialises them in one loop, and numbered Mandant properties read through PropertyManager decide
' which fields appear and how names and streets are split.
Imports System.Net
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Web
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Net.Mail
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.Core.Tools


Module CreateKunde


    ''' <summary>
    ''' Sends one customer to the shop with mode 80 and writes the returned shop ID and Zahlungsart
    ''' into jaldetoWebshopKunden. Adresse is the address number of account Kto.
    ''' </summary>
    Public Sub ICreateKunde(Kto As String, Adresse As Integer, Zahlungsart As Integer)
        ' Starts empty so that, when DownloadString itself throws before assigning it, the error
        ' box below shows an empty text instead of failing on Nothing.
        Dim sReply As String = ""


        Dim vURL As String
        Dim vCredential As String

        Dim MyWebClient As New WebClient

        ' GetCredentials supplies the URL prefix that every request in this module starts with; an
        ' empty result means nothing is sent and no table row is touched.
        vCredential = Tools.GetCredentials
        If vCredential = "" Then Exit Sub
        ' 80 = Customer
        vURL = vCredential & "&mode=80&data=" & add_Kunde(Kto, Adresse, False, Zahlungsart)

        ' The download, the parsing of the reply and the UPDATE share one Try. If the shop
        ' accepted the customer but the reply cannot be parsed, or the UPDATE fails, the raw reply
        ' is shown and no id is stored locally.
        Try
            sReply = MyWebClient.DownloadString(vURL)
            Dim jResult As Integer
            Dim sNeu As String

            Dim jss As JavaScriptSerializer = New JavaScriptSerializer
            ' The reply must be a JSON object with a "data" object holding "id". For example,
            ' {"data":{"id":57}} deserialises to a dictionary whose "data" entry is itself a
            ' dictionary, so jResult becomes 57.
            Dim dict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(sReply)

            ' Late-bound access: dict.Item("data") returns an Object that is indexed again by
            ' "id", and the result is converted implicitly to Integer. A missing key or a
            ' non-numeric id throws into the Catch below.
            jResult = (dict.Item("data")("id"))

            ' Only the row for this account and the current Mandant is updated; quotes in Kto are
            ' doubled so that an account number containing an apostrophe still yields valid SQL.
            sNeu = "UPDATE jaldetoWebshopKunden SET customerid=" & jResult & ",Zahlungsart=" & Tools.ReplaceHochkomma(Zahlungsart) & " WHERE Kto='" & Replace(Kto, "'", "''") & "' AND Mandant=" & ShopwareConnector._mandant.Id & ""
            ShopwareConnector._mandant.MainDevice.GenericConnection.ExecuteNonQuery(sNeu)


        Catch ex As Exception
            MsgBox(sReply, MsgBoxStyle.Critical, "Fehler")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the top-level customer JSON from the account Kto and the address number Adresse.
    ''' Adresse is a String here but is passed on to Adressen.GetItem and concatenated into the
    ''' KHKAdressen lookup and into get_Ansprechpartner calls, so it must hold a plain address
    ''' number.
    ''' </summary>
    Public Function add_Kunde(Kto As String, Adresse As String, Update As Boolean, Zahlungsart As Integer) As String
        ' Each key is "jsonName:tag". The tag chooses the output form: 1 is a quoted string with a
        ' trailing comma, 2 an unquoted value with a comma, 3 a quoted string without a comma, 4
        ' an unquoted value without a comma. Keys are emitted in the dictionary's enumeration
        ' order, so a comma-less tag must come last.
        Dim dict As New Dictionary(Of String, String)

        Dim oData As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim oDataLookup As New GenericDataLookup(oData)
        Dim aSplit() As String
        Dim sJSON As String = ""
        Dim sb As New StringBuilder()

        Dim position As Integer

        Dim sAPAnrede, sAPVorname, sAPNachname As String
        Dim bAnrede As Boolean

        sAPAnrede = ""
        sAPVorname = ""
        sAPNachname = ""
        bAnrede = False


        Dim _Kto As KontokorrentItem
        Dim _Adresse As AdressenItem

        ' The address is loaded by the number passed in, not through the account, so callers must
        ' pass an address that belongs to Kto. Both entities are scoped to the current Mandant.
        _Kto = ShopwareConnector._mandant.MainDevice.Entities.Kontokorrent.GetItem(Kto, ShopwareConnector._mandant.Id)
        _Adresse = ShopwareConnector._mandant.MainDevice.Entities.Adressen.GetItem(Adresse, ShopwareConnector._mandant.Id)


        ' Every customer is sent with active set to "1", whatever other properties say.
        dict.Add("active:1", "1")

        ' Property 71088 at -4 or lower enables the customer number here and, further down, the
        ' whole salutation and name block; with a higher value the customer object carries only
        ' the flat fields and the billing and shipping objects.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) <= -4 Then
            dict.Add("number:1", ConversionHelper.ToString(_Kto.Kto))
        End If

        ' Zahlungsart is an Integer stored into a String dictionary by implicit conversion, so it
        ' is emitted as a quoted string under tag 1, for example "paymentId":"5".
        dict.Add("paymentId:1", Zahlungsart)

        ' The group key is read from jaldetoWebshopKunden for this account and Mandant. An empty value
        ' sends no groupKey.
        If ConversionHelper.ToString(oDataLookup.GetString("KDGruppe", "jaldetoWebshopKunden", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kto='" & Replace(_Kto.Kto, "'", "''") & "'")) <> "" Then
            dict.Add("groupKey:1", Tools.ReplaceZeichen(ConversionHelper.ToString(oDataLookup.GetString("KDGruppe", "jaldetoWebshopKunden", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kto='" & Replace(_Kto.Kto, "'", "''") & "'")), False, False))
        End If

        ' No check is made here. If EMail is Nothing, the serialisation loop's ToString throws,
        ' the user sees "email darf nicht leer sein!" and the field is left out of the JSON.
        dict.Add("email:1", _Adresse.EMail)


        ' Property 71112 holds the name of a KHKAdressen column; "0" or an empty value switches
        ' the newsletter field off, and an empty column value for this address also skips it.
        If ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71112)) <> "0" And ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71112)) <> "" Then
            If ConversionHelper.ToString(oDataLookup.GetString(ShopwareConnector._mandant.PropertyManager.GetValue(71112), "KHKAdressen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Adresse=" & Adresse)) <> "" Then
                ' The column value is divided by -1 before being sent, so a stored "-1" becomes
                ' "1".
                dict.Add("newsletter:1", ConversionHelper.ToString(oDataLookup.GetString(ShopwareConnector._mandant.PropertyManager.GetValue(71112), "KHKAdressen", "Mandant=" & ShopwareConnector._mandant.Id & " AND Adresse=" & Adresse) / -1))
            End If
        End If

        ' The name block runs only when property 71088 is -4 or lower. Inside it, properties 71336
        ' and 71337 both set to -1 choose names derived from the salutation; any other pair maps
        ' Name1 and Name2 directly onto shop fields.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) <= -4 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -1 And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -1 Then
                ' Company addresses send Name1 as the company and take the person's name and
                ' salutation from a contact. All other addresses split Name1 into first and last
                ' name.
                If ConversionHelper.ToString(_Adresse.Anrede) = "Firma" Then

                    ' Property 71120 equal to 0 enables the salutation field; with any other value
                    ' no contact is looked up, so bAnrede stays False and the names come from
                    ' Name2.
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                        If _Adresse.Anrede <> "Firma" Then
                            dict.Add("salutation:1", IIf(ReplaceZeichen(ConversionHelper.ToString(_Adresse.Anrede), False, False) = "Herr", "mr", IIf(ReplaceZeichen(ConversionHelper.ToString(_Adresse.Anrede), False, False) = "Frau", "ms", "")))
                        Else
                            ' get_Ansprechpartner fills the three sAP variables and sets bAnrede
                            ' only when a contact exists. Property 71362 equal to 0 sends the
                            ' codes "mr"/"ms"; any other value sends "Herr"/"Frau".
                            get_Ansprechpartner(Adresse, sAPAnrede, sAPVorname, sAPNachname, bAnrede)
                            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                                Select Case ConversionHelper.ToString(sAPAnrede)
                                    ' "Herrn" is folded into the same value as "Herr". Any other
                                    ' contact salutation, including an empty one, adds no
                                    ' salutation key at all.
                                    Case "Herr", "Herrn"
                                        dict.Add("salutation:1", "mr")
                                    Case "Frau"
                                        dict.Add("salutation:1", "ms")
                                End Select
                            Else
                                Select Case ConversionHelper.ToString(sAPAnrede)
                                    Case "Herr", "Herrn"
                                        dict.Add("salutation:1", "Herr")
                                    Case "Frau"
                                        dict.Add("salutation:1", "Frau")
                                End Select
                            End If
                        End If
                    End If
                    dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))
                    ' Without a contact, Name2 is split at its first space: "A B C" gives
                    ' firstName "A" and lastName "B C". Without a space, all of Name2 becomes
                    ' firstName and lastName is sent as an empty string.
                    If Not bAnrede Then
                        position = InStr(ConversionHelper.ToString(_Adresse.Name2), " ")
                        If position <> 0 Then
                            dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.Name2, 1, position - 1)), False, True))
                            dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.Name2, position + 1)), False, True))
                        Else
                            dict.Add("firstName:1", ReplaceZeichen(_Adresse.Name2, False, True))
                            dict.Add("lastName:1", "")
                        End If
                    Else
                        dict.Add("firstName:1", ReplaceZeichen(sAPVorname, False, True))
                        dict.Add("lastName:1", ReplaceZeichen(sAPNachname, False, True))
                    End If

                Else

                    ' Non-company addresses take the salutation from their own Anrede, mapped in
                    ' the same way as the contact's.
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                            Select Case ConversionHelper.ToString(_Adresse.Anrede)
                                Case "Herr", "Herrn"
                                    dict.Add("salutation:1", "mr")
                                Case "Frau"
                                    dict.Add("salutation:1", "ms")
                            End Select
                        Else
                            Select Case ConversionHelper.ToString(_Adresse.Anrede)
                                Case "Herr", "Herrn"
                                    dict.Add("salutation:1", "Herr")
                                Case "Frau"
                                    dict.Add("salutation:1", "Frau")
                            End Select
                        End If
                    End If
                    ' Name1 is split at its first space. Without a space, Name1 becomes firstName
                    ' and Name2 becomes lastName.
                    position = InStr(ConversionHelper.ToString(_Adresse.Name1), " ")
                    If position <> 0 Then
                        dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.Name1, 1, position - 1)), False, True))
                        dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.Name1, position + 1)), False, True))
                    Else
                        dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))
                        dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
                    End If
                End If
            Else
                ' In the mapped-field branch the salutation comes first from the address's own
                ' Anrede. For a company address, whose Anrede is "Firma", this Select adds
                ' nothing.
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                        Select Case ConversionHelper.ToString(_Adresse.Anrede)
                            Case "Herr", "Herrn"
                                dict.Add("salutation:1", "mr")
                            Case "Frau"
                                dict.Add("salutation:1", "ms")
                        End Select
                    Else
                        Select Case ConversionHelper.ToString(_Adresse.Anrede)
                            Case "Herr", "Herrn"
                                dict.Add("salutation:1", "Herr")
                            Case "Frau"
                                dict.Add("salutation:1", "Frau")
                        End Select
                    End If
                End If

                ' Because the Select above added no salutation for "Firma", the contact's
                ' salutation added here is the only one. firstName and lastName come from the
                ' contact and are empty strings when the address has none.
                If ConversionHelper.ToString(_Adresse.Anrede) = "Firma" Then
                    get_Ansprechpartner(Adresse, sAPAnrede, sAPVorname, sAPNachname, bAnrede)
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                        Select Case ConversionHelper.ToString(sAPAnrede)
                            Case "Herr", "Herrn"
                                dict.Add("salutation:1", "mr")
                            Case "Frau"
                                dict.Add("salutation:1", "ms")
                        End Select
                    Else
                        Select Case ConversionHelper.ToString(sAPAnrede)
                            Case "Herr", "Herrn"
                                dict.Add("salutation:1", "Herr")
                            Case "Frau"
                                dict.Add("salutation:1", "Frau")
                        End Select
                    End If
                    dict.Add("firstName:1", ReplaceZeichen(sAPVorname, False, True))
                    dict.Add("lastName:1", ReplaceZeichen(sAPNachname, False, True))
                End If

                ' These hold Name1 when 71336 and 71337 point at the same shop field, so that the
                ' Name2 pass below can append Name2 to it instead of adding the key twice.
                Dim sAbwFirmaKunde, sAbwNameKunde, sAbwVornameKunde As String

                sAbwFirmaKunde = ""
                sAbwNameKunde = ""
                sAbwVornameKunde = ""


                ' Property 71336 decides where Name1 goes: -3 company, -4 lastName, -5 firstName,
                ' 0 nowhere. A name key already present is removed first, because Dictionary.Add
                ' throws on an existing key, while Remove of an absent key only returns False.
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -3 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -3 Then
                        sAbwFirmaKunde = ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True)
                    Else
                        dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, False))

                    End If
                ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -4 Then
                    dict.Remove("lastName:1")
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -4 Then
                        sAbwNameKunde = ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True)
                    Else
                        dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, False))

                    End If
                ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -5 Then
                    dict.Remove("firstName:1")
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -5 Then
                        sAbwVornameKunde = ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True)
                    Else
                        dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))

                    End If
                ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = 0 Then

                End If


                ' Property 71337 does the same for Name2. When both properties share a value, the
                ' two names are joined with a space: both at -4 with Name1 "X" and Name2 "Y" give
                ' lastName "X Y".
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -3 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -3 Then
                        dict.Add("company:1", (sAbwFirmaKunde) & " " & ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
                    Else
                        dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))

                    End If
                ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -4 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -4 Then
                        dict.Add("lastName:1", (sAbwNameKunde) & " " & ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
                    Else
                        dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, False))

                    End If
                ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -5 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -5 Then
                        dict.Add("firstName:1", (sAbwVornameKunde) & " " & ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
                    Else
                        dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))

                    End If
                ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = 0 Then

                End If


            End If
        End If

        ' Billing

        Dim sb_Kunden As New QueryParameterList
        Dim s_Kunden As AdressenverweiseSet
        Dim _AbwAdresse As AdressenItem

        ' Looks for an address reference of category "41" whose Verweis is the account number plus
        ' ".0001", so account "D100" is matched as "D100.0001".
        sb_Kunden.AddClauseParameter("Mandant", ShopwareConnector._mandant.Id)
        sb_Kunden.AddClauseParameter("Verweis", _Kto.Kto & ".0001")
        sb_Kunden.AddClauseParameter("Kategorie", "41")

        Try

            ' The first matching reference supplies the alternate address used for shipping.
            s_Kunden = ShopwareConnector._mandant.MainDevice.Entities.Adressenverweise.GetList(sb_Kunden)
            _AbwAdresse = ShopwareConnector._mandant.MainDevice.Entities.Adressen.GetItem(s_Kunden(0).Adresse, ShopwareConnector._mandant.Id)

            ' Billing always uses the main address. add_billing returns its object with a trailing
            ' comma, so "billing" can be followed by "shipping", which is added last and carries
            ' no comma.
            dict.Add("billing:4", add_billing(_Kto, _Adresse))
            dict.Add("shipping:4", add_shipping(_Kto, _Adresse, _AbwAdresse))

        Catch ex As Exception
            ' If the reference lookup, the indexing of its first item or the loading of the
            ' alternate address throws, the main address is used for shipping as well.
            dict.Add("billing:4", add_billing(_Kto, _Adresse))
            dict.Add("shipping:4", add_shipping(_Kto, _Adresse, _Adresse))

        End Try


        ' Serialises the collected keys: the part before the colon is the JSON name and the part
        ' after it is the tag. Every key in this method carries exactly one colon.
        For Each key In dict.Keys

            aSplit = Split(key, ":")

            Select Case CInt(aSplit(1))
                Case 1
                    'String
                    Try
                        ' A Nothing value makes ToString throw; the catch shows which field may
                        ' not be empty and leaves that field out, while the rest of the object is
                        ' still built.
                        sJSON = sb.Append("""" & aSplit(0) & """:""" & dict(key).ToString & """,").ToString()

                    Catch ex As Exception
                        MsgBox(aSplit(0) & " darf nicht leer sein!", MsgBoxStyle.Critical, aSplit(0))
                    End Try

                Case 2
                    'Integer
                    Try
                        ' Tags 2 to 4 swallow the same exception silently, so a Nothing value
                        ' there just drops the field.
                        sJSON = sb.Append("""" & aSplit(0) & """:" & dict(key).ToString & ",").ToString()

                    Catch ex As Exception

                    End Try

                Case 3
                    'String (Ohne ',')
                    Try
                        sJSON = sb.Append("""" & aSplit(0) & """:""" & dict(key).ToString & """").ToString()

                    Catch ex As Exception

                    End Try

                Case 4
                    'Integer (Ohne ',')
                    Try
                        ' Tag 4 inserts the value unchanged, which is how the nested billing and
                        ' shipping objects are embedded as raw JSON.
                        sJSON = sb.Append("""" & aSplit(0) & """:" & dict(key).ToString).ToString()

                    Catch ex As Exception

                    End Try
            End Select


        Next

        ' The result looks like {"active":"1",...,"billing":{...},"shipping":{...}}. The valid
        ' closing relies on shipping being the last key enumerated.
        Return "{" & sJSON & "}"
    End Function


    ''' <summary>
    ''' A contact flagged USER_jaldetoWebshopAP = -1 is preferred; otherwise the contact with the lowest
    ''' Nummer is used. With no contact at all, the method returns without touching the ByRef
    ''' arguments, so callers keep their empty strings and bAnrede stays False.
    ''' </summary>
    Public Sub get_Ansprechpartner(iAdresse As Integer, ByRef sAnrede As String, ByRef sVorname As String, ByRef sNachname As String, ByRef bAnrede As Boolean)
        Dim _Ansprechpartner As AnsprechpartnerItem
        Dim oData As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim oDataLookup As New GenericDataLookup(oData)


        ' One recordset is reused for both queries: it is closed before the second Open and closed
        ' again after a contact is found.
        Dim rs As IGenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        Dim strSQL As String


        ' The first query takes only contacts flagged -1 in USER_jaldetoWebshopAP. It has no ORDER
        ' BY, so with several flagged contacts the database chooses which row comes first.
        strSQL = "SELECT Nummer FROM KHKAnsprechpartner WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Adresse=" & iAdresse & " AND USER_jaldetoWebshopAP=-1"

        rs.Open(strSQL, True)

        If Not rs.EOF Then
            ' Only the Nummer is read from the row; the full contact entity is then loaded through
            ' the entity layer to get the salutation and names.
            _Ansprechpartner = ShopwareConnector._mandant.MainDevice.Entities.Ansprechpartner.GetItem(ConversionHelper.ToInt32(rs.Item("Nummer")), ShopwareConnector._mandant.Id)
            bAnrede = True
        Else
            rs.Close()

            ' The fallback orders by Nummer, so the first row is the contact with the lowest
            ' number for this address.
            strSQL = "SELECT Nummer FROM KHKAnsprechpartner WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Adresse=" & iAdresse & " ORDER BY Nummer"

            rs.Open(strSQL, True)

            If Not rs.EOF Then
                _Ansprechpartner = ShopwareConnector._mandant.MainDevice.Entities.Ansprechpartner.GetItem(ConversionHelper.ToInt32(rs.Item("Nummer")), ShopwareConnector._mandant.Id)
                bAnrede = True
            Else
                ' Leaving here skips all ByRef assignments below, which is why callers initialise
                ' the sAP variables to empty strings and bAnrede to False before the call.
                Exit Sub
            End If
        End If


        rs.Close()
        rs = Nothing

        ' The outputs are written only after a contact was loaded in one of the two branches
        ' above.
        sAnrede = ConversionHelper.ToString(_Ansprechpartner.Anrede)
        sVorname = ConversionHelper.ToString(_Ansprechpartner.Vorname)
        sNachname = ConversionHelper.ToString(_Ansprechpartner.Nachname)

    End Sub


    ''' <summary>
    ''' Builds the billing object from the account and the main address. The returned string ends
    ''' with "}," because the caller places it before the shipping object.
    ''' </summary>
    Private Function add_billing(_Kto As KontokorrentItem, _Adresse As AdressenItem) As Object
        Dim dict As New Dictionary(Of String, String)

        Dim aSplit() As String
        Dim iCounter As Integer
        Dim sJSON As String = ""
        Dim sb As New StringBuilder()

        Dim position As Integer

        Dim sAPAnrede, sAPVorname, sAPNachname As String
        Dim bAnrede As Boolean

        sAPAnrede = ""
        sAPVorname = ""
        sAPNachname = ""
        bAnrede = False


        ' The billing object always carries the account number, independent of property 71088.
        dict.Add("number:1", ConversionHelper.ToString(_Kto.Kto))

        ' Same split as in add_Kunde: both 71336 and 71337 at -1 derive the names from the
        ' salutation; otherwise Name1 and Name2 are mapped onto fields further down.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -1 And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -1 Then
            If ConversionHelper.ToString(_Adresse.Anrede) = "Firma" Then

                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                    ' With property 71088 above -4, the address's Anrede text is sent unchanged as
                    ' the salutation, so a company address sends "Firma". No contact is looked up,
                    ' bAnrede stays False and the names come from Name2.
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                        dict.Add("salutation:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Anrede), False, False))
                    Else
                        If _Adresse.Anrede <> "Firma" Then
                            dict.Add("salutation:1", IIf(ReplaceZeichen(ConversionHelper.ToString(_Adresse.Anrede), False, False) = "Herr", "mr", IIf(ReplaceZeichen(ConversionHelper.ToString(_Adresse.Anrede), False, False) = "Frau", "ms", "")))
                        Else
                            ' The contact is looked up by the address entity's own number, so only
                            ' the main address's contacts are considered.
                            get_Ansprechpartner(_Adresse.Adresse, sAPAnrede, sAPVorname, sAPNachname, bAnrede)

                            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                                Select Case ConversionHelper.ToString(sAPAnrede)
                                    Case "Herr", "Herrn"
                                        dict.Add("salutation:1", "mr")
                                    Case "Frau"
                                        dict.Add("salutation:1", "ms")
                                End Select
                            Else
                                Select Case ConversionHelper.ToString(sAPAnrede)
                                    Case "Herr", "Herrn"
                                        dict.Add("salutation:1", "Herr")
                                    Case "Frau"
                                        dict.Add("salutation:1", "Frau")
                                End Select
                            End If
                        End If
                    End If
                End If
                dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))
                ' bAnrede is True only when a contact was found, so an address without contacts,
                ' or a path that skipped the lookup, falls back to splitting Name2 at its first
                ' space.
                If Not bAnrede Then
                    position = InStr(ConversionHelper.ToString(_Adresse.Name2), " ")
                    If position <> 0 Then
                        dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.Name2, 1, position - 1)), False, True))
                        dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.Name2, position + 1)), False, True))
                    Else
                        dict.Add("firstName:1", ReplaceZeichen(_Adresse.Name2, False, True))
                        dict.Add("lastName:1", "")
                    End If


                Else
                    dict.Add("firstName:1", ReplaceZeichen(sAPVorname, False, True))
                    dict.Add("lastName:1", ReplaceZeichen(sAPNachname, False, True))
                End If

            Else

                ' For a non-company address: above -4 in 71088 the Anrede text is passed through
                ' as it is; otherwise it is mapped to "mr"/"ms" or "Herr"/"Frau" according to
                ' property 71362.
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                        dict.Add("salutation:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Anrede), False, False))
                    Else
                        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                            Select Case ConversionHelper.ToString(_Adresse.Anrede)
                                Case "Herr", "Herrn"
                                    dict.Add("salutation:1", "mr")
                                Case "Frau"
                                    dict.Add("salutation:1", "ms")
                            End Select
                        Else
                            Select Case ConversionHelper.ToString(_Adresse.Anrede)
                                Case "Herr", "Herrn"
                                    dict.Add("salutation:1", "Herr")
                                Case "Frau"
                                    dict.Add("salutation:1", "Frau")
                            End Select
                        End If
                    End If
                End If


                ' Name1 "A B C" gives firstName "A" and lastName "B C"; without a space Name1 is
                ' firstName and Name2 is lastName.
                position = InStr(ConversionHelper.ToString(_Adresse.Name1), " ")
                If position <> 0 Then
                    dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.Name1, 1, position - 1)), False, True))
                    dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.Name1, position + 1)), False, True))
                Else
                    dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))
                    dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
                End If
            End If
        Else

            ' In the mapped-field branch, salutation handling for "Firma" adds nothing here, so
            ' the contact's salutation below cannot clash with it.
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                    dict.Add("salutation:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Anrede), False, False))
                Else
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                        Select Case ConversionHelper.ToString(_Adresse.Anrede)
                            Case "Herr", "Herrn"
                                dict.Add("salutation:1", "mr")
                            Case "Frau"
                                dict.Add("salutation:1", "ms")
                        End Select
                    Else
                        Select Case ConversionHelper.ToString(_Adresse.Anrede)
                            Case "Herr", "Herrn"
                                dict.Add("salutation:1", "Herr")
                            Case "Frau"
                                dict.Add("salutation:1", "Frau")
                        End Select
                    End If
                End If

            End If

            ' For company addresses the contact supplies salutation, firstName and lastName; these
            ' are empty strings when get_Ansprechpartner finds no contact.
            If ConversionHelper.ToString(_Adresse.Anrede) = "Firma" Then
                get_Ansprechpartner(_Adresse.Adresse, sAPAnrede, sAPVorname, sAPNachname, bAnrede)
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                    Select Case ConversionHelper.ToString(sAPAnrede)
                        Case "Herr", "Herrn"
                            dict.Add("salutation:1", "mr")
                        Case "Frau"
                            dict.Add("salutation:1", "ms")
                    End Select
                Else
                    Select Case ConversionHelper.ToString(sAPAnrede)
                        Case "Herr", "Herrn"
                            dict.Add("salutation:1", "Herr")
                        Case "Frau"
                            dict.Add("salutation:1", "Frau")
                    End Select
                End If

                dict.Add("firstName:1", ReplaceZeichen(sAPVorname, False, True))
                dict.Add("lastName:1", ReplaceZeichen(sAPNachname, False, True))
            End If
        End If

        ' Holders for Name1 when 71336 and 71337 name the same target, so the Name2 pass can
        ' append to it.
        Dim sAbwFirmaKunde, sAbwNameKunde, sAbwVornameKunde, sAbwHausnrKunde As String

        sAbwFirmaKunde = ""
        sAbwNameKunde = ""
        sAbwVornameKunde = ""
        sAbwHausnrKunde = ""


        ' -2 sends Name1 as streetNumber, but only while 71088 is above -4; at -4 or lower the
        ' value -2 places Name1 nowhere.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -2 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -2 Then
                    sAbwHausnrKunde = ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True)
                Else
                    dict.Add("streetNumber:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))

                End If
            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -3 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -3 Then
                sAbwFirmaKunde = ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True)
            Else
                dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))

            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -4 Then
            ' lastName or firstName may already exist from the salutation path, so it is removed
            ' before Name1 is added under that key.
            dict.Remove("lastName:1")
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -4 Then
                sAbwNameKunde = ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True)
            Else
                dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))

            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -5 Then
            dict.Remove("firstName:1")
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -5 Then
                sAbwVornameKunde = ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True)
            Else
                dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name1), False, True))

            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = 0 Then

        End If

        ' The Name2 pass mirrors the Name1 pass. With both properties at -2 and 71088 above -4,
        ' Name1 "X" and Name2 "Y" become streetNumber "X Y".
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -2 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -2 Then
                    dict.Add("streetNumber:1", (sAbwHausnrKunde) & " " & ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
                Else
                    dict.Add("streetNumber:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
                End If
            End If

        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -3 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -3 Then
                dict.Add("company:1", (sAbwFirmaKunde) & " " & ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
            Else
                dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))

            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -4 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -4 Then
                dict.Add("lastName:1", (sAbwNameKunde) & " " & ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
            Else
                dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))

            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -5 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -5 Then
                dict.Add("firstName:1", (sAbwVornameKunde) & " " & ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))
            Else
                dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Name2), False, True))

            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = 0 Then

        End If

        ' With 71088 above -4 and 71338 at -1, LieferStrasse is split at its last space: "Am Markt
        ' 3a" gives street "Am Markt" and streetNumber "3a". Without a space the whole text is the
        ' street and streetNumber is empty. 71338 at -2 sends the street unsplit.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = -1 Then
                position = InStrRev(ConversionHelper.ToString(_Adresse.LieferStrasse), " ")
                If position <> 0 Then
                    dict.Add("street:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.LieferStrasse, 1, position - 1)), False, True))
                    dict.Add("streetNumber:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_Adresse.LieferStrasse, position + 1)), False, True))
                Else
                    dict.Add("street:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.LieferStrasse), False, True))
                    dict.Add("streetNumber:1", "")
                End If


            ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = -2 Then
                dict.Add("street:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.LieferStrasse), False, True))
            End If
        Else

            ' With 71088 at -4 or lower, 71338 at -1 or -2 sends the whole street and no separate
            ' streetNumber.
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = -1 Or ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = -2 Then
                dict.Add("street:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.LieferStrasse), False, True))
            ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = 0 Then

            End If
        End If


        ' Postcode and city are sent only when their properties 71339 and 71340 equal -1.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71339)) = -1 Then
            dict.Add("zipCode:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.LieferPLZ), False, False))
        End If


        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71340)) = -1 Then
            dict.Add("city:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.LieferOrt), False, False))
        End If


        ' The country is followed by the attribute object, so it always carries a comma (tag 1).
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71334)) = 0 And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71335)) = 0 Then
                ' add_country returns an Integer; the JSON name is countryId when 71088 is above
                ' -4 and country otherwise.
                dict.Add("countryId:1", ReplaceZeichen(add_country(_Adresse.LieferLand), False, False))
            Else
                dict.Add("countryId:1", ReplaceZeichen(add_country(_Adresse.LieferLand), False, False))
            End If
        Else
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71334)) = 0 And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71335)) = 0 Then
                dict.Add("country:1", ReplaceZeichen(add_country(_Adresse.LieferLand), False, False))
            Else
                dict.Add("country:1", ReplaceZeichen(add_country(_Adresse.LieferLand), False, False))
            End If
        End If

        ' Phone is followed by fax or the attribute object, so it carries a comma too.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71334)) = -1 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71335)) = 0 Then
                dict.Add("phone:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Telefon), False, False))
            Else
                dict.Add("phone:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Telefon), False, False))
            End If
        End If

        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71335)) = -1 Then
                ' Fax is sent only while 71088 is above -4 and property 71335 is -1.
                dict.Add("fax:1", ReplaceZeichen(ConversionHelper.ToString(_Adresse.Telefax), False, False))
            End If
        End If

        ' Added last with tag 4, so the attribute object closes the billing members without a
        ' trailing comma.
        dict.Add("attribute:4", add_billing_attributes(_Adresse))

        For Each key In dict.Keys

            aSplit = Split(key, ":")


            iCounter = CInt(aSplit(1))

            ' A Nothing value becomes an empty string here, so unlike add_Kunde this loop never
            ' throws on a missing value and emits "name":"" instead.
            Dim value = If(dict(key), "")

            Select Case CInt(aSplit(1))
                Case 1
                    'String
                    sJSON = sb.Append("""" & aSplit(0) & """:""" & value.ToString & """,").ToString()
                Case 2
                    'Integer
                    sJSON = sb.Append("""" & aSplit(0) & """:" & value.ToString & ",").ToString()
                Case 3
                    'String (Ohne ',')
                    sJSON = sb.Append("""" & aSplit(0) & """:""" & value.ToString & """").ToString()
                Case 4
                    'Integer (Ohne ',')
                    sJSON = sb.Append("""" & aSplit(0) & """:" & value.ToString).ToString()
            End Select

        Next

        ' The trailing comma after the closing brace is what lets add_Kunde emit "billing" before
        ' "shipping" without a comma of its own.
        Return "{" & sJSON & "},"
    End Function

    ''' <summary>
    ''' Builds the billing attribute object from up to two user-defined address fields whose names
    ''' come from properties 71357 and 71358.
    ''' </summary>
    Private Function add_billing_attributes(_Adresse As AdressenItem) As Object
        Dim dict As New Dictionary(Of String, String)

        Dim aSplit() As String
        Dim iCounter As Integer
        Dim sJSON As String = ""
        Dim sb As New StringBuilder()
        Dim bText1 As Boolean = False
        Dim bText2 As Boolean = False
        Dim sWert As String

        ' A value other than "0" is the name of a user-defined field on the address; its value is
        ' sent as text1 with a trailing comma, on the assumption that text2 may follow.
        If ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71357)) <> "0" Then
            Dim sBez As String
            sBez = ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71357))
            sWert = ConversionHelper.ToString(_Adresse.UserDefinedFields.Item(sBez).Value)
            dict.Add("text1:1", sWert)
            bText1 = True
        End If


        ' text2 uses tag 3, the comma-less form, so it ends the object when present.
        If ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71358)) <> "0" Then
            Dim sBez As String
            sBez = ConversionHelper.ToString(ShopwareConnector._mandant.PropertyManager.GetValue(71358))
            sWert = ConversionHelper.ToString(_Adresse.UserDefinedFields.Item(sBez).Value)
            dict.Add("text2:3", sWert)
        Else
            ' bText2 is True when text2 is not configured, marking that text1's comma has nothing
            ' after it.
            bText2 = True
        End If


        For Each key In dict.Keys
            aSplit = Split(key, ":")

            iCounter = CInt(aSplit(1))

            Dim value = If(dict(key), "")

            Select Case CInt(aSplit(1))
                Case 1
                    'String
                    sJSON = sb.Append("""" & aSplit(0) & """:""" & value.ToString & """,").ToString()
                Case 2
                    'Integer
                    sJSON = sb.Append("""" & aSplit(0) & """:" & value.ToString & ",").ToString()
                Case 3
                    'String (Ohne ',')
                    sJSON = sb.Append("""" & aSplit(0) & """:""" & value.ToString & """").ToString()
                Case 4
                    'Integer (Ohne ',')
                    sJSON = sb.Append("""" & aSplit(0) & """:" & value.ToString).ToString()
            End Select
        Next

        ' With text1 set and text2 off, the trailing comma is cut: text1 value "A" gives
        ' "text1":"A", → "text1":"A" → {"text1":"A"}. With neither set, sJSON stays empty and {}
        ' is returned.
        If bText1 And bText2 Then
            sJSON = Microsoft.VisualBasic.Left(sJSON, Len(sJSON) - 1)
        End If

        Return "{" & sJSON & "}"

    End Function

    ''' <summary>
    ''' Builds the shipping object from the alternate address, which is the main address when
    ''' add_Kunde found no reference. Unlike billing it has no customer number, fax or attribute
    ''' object, and its last member carries no comma.
    ''' </summary>
    Private Function add_shipping(_Kto As KontokorrentItem, _Adresse As AdressenItem, _AbwAdresse As AdressenItem) As Object
        Dim dict As New Dictionary(Of String, String)
        Dim aSplit() As String
        Dim iCounter As Integer
        Dim sJSON As String = ""
        Dim sb As New StringBuilder()

        Dim position As Integer

        Dim sAPAnrede, sAPVorname, sAPNachname As String
        Dim bAnrede As Boolean

        sAPAnrede = ""
        sAPVorname = ""
        sAPNachname = ""
        bAnrede = False

        ' The salutation and name logic follows add_billing, applied to the alternate address and
        ' its own contacts.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -1 And ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -1 Then
            If ConversionHelper.ToString(_AbwAdresse.Anrede) = "Firma" Then

                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                        dict.Add("salutation:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Anrede), False, False))
                    Else
                        If _AbwAdresse.Anrede <> "Firma" Then
                            dict.Add("salutation:1", IIf(ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Anrede), False, False) = "Herr", "mr", IIf(ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Anrede), False, False) = "Frau", "ms", "")))
                        Else
                            ' Contacts are looked up for the alternate address, so the shipping
                            ' person may differ from the billing person.
                            get_Ansprechpartner(_AbwAdresse.Adresse, sAPAnrede, sAPVorname, sAPNachname, bAnrede)

                            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                                Select Case ConversionHelper.ToString(sAPAnrede)
                                    Case "Herr", "Herrn"
                                        dict.Add("salutation:1", "mr")
                                    Case "Frau"
                                        dict.Add("salutation:1", "ms")
                                End Select
                            Else
                                Select Case ConversionHelper.ToString(sAPAnrede)
                                    Case "Herr", "Herrn"
                                        dict.Add("salutation:1", "Herr")
                                    Case "Frau"
                                        dict.Add("salutation:1", "Frau")
                                End Select
                            End If
                        End If
                    End If

                End If
                dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True))
                ' Without a found contact, Name2 of the alternate address is split at its first
                ' space, as in billing.
                If Not bAnrede Then
                    position = InStr(ConversionHelper.ToString(_AbwAdresse.Name2), " ")
                    If position <> 0 Then
                        dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_AbwAdresse.Name2, 1, position - 1)), False, True))
                        dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_AbwAdresse.Name2, position + 1)), False, True))
                    Else
                        dict.Add("firstName:1", ReplaceZeichen(_AbwAdresse.Name2, False, True))
                        dict.Add("lastName:1", "")
                    End If

                Else
                    dict.Add("firstName:1", ReplaceZeichen(sAPVorname, False, True))
                    dict.Add("lastName:1", ReplaceZeichen(sAPNachname, False, True))
                End If
            Else
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                        dict.Add("salutation:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Anrede), False, False))
                    Else
                        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                            Select Case ConversionHelper.ToString(_AbwAdresse.Anrede)
                                Case "Herr", "Herrn"
                                    dict.Add("salutation:1", "mr")
                                Case "Frau"
                                    dict.Add("salutation:1", "ms")
                            End Select
                        Else
                            Select Case ConversionHelper.ToString(_AbwAdresse.Anrede)
                                Case "Herr", "Herrn"
                                    dict.Add("salutation:1", "Herr")
                                Case "Frau"
                                    dict.Add("salutation:1", "Frau")
                            End Select
                        End If
                    End If

                End If
                ' Name1 "A B C" gives firstName "A" and lastName "B C"; without a space Name1
                ' becomes firstName and Name2 becomes lastName.
                position = InStr(ConversionHelper.ToString(_AbwAdresse.Name1), " ")
                If position <> 0 Then
                    dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_AbwAdresse.Name1, 1, position - 1)), False, True))
                    dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_AbwAdresse.Name1, position + 1)), False, True))
                Else
                    dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True))
                    dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
                End If
            End If
        Else

            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71120)) = 0 Then
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                    dict.Add("salutation:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Anrede), False, False))
                Else
                    If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                        Select Case ConversionHelper.ToString(_AbwAdresse.Anrede)
                            Case "Herr", "Herrn"
                                dict.Add("salutation:1", "mr")
                            Case "Frau"
                                dict.Add("salutation:1", "ms")
                        End Select
                    Else
                        Select Case ConversionHelper.ToString(_AbwAdresse.Anrede)
                            Case "Herr", "Herrn"
                                dict.Add("salutation:1", "Herr")
                            Case "Frau"
                                dict.Add("salutation:1", "Frau")
                        End Select
                    End If
                End If

            End If
            ' For a company alternate address the contact supplies salutation and names, empty
            ' when none exists.
            If ConversionHelper.ToString(_AbwAdresse.Anrede) = "Firma" Then
                get_Ansprechpartner(_AbwAdresse.Adresse, sAPAnrede, sAPVorname, sAPNachname, bAnrede)
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71362)) = 0 Then
                    Select Case ConversionHelper.ToString(sAPAnrede)
                        Case "Herr", "Herrn"
                            dict.Add("salutation:1", "mr")
                        Case "Frau"
                            dict.Add("salutation:1", "ms")
                    End Select
                Else
                    Select Case ConversionHelper.ToString(sAPAnrede)
                        Case "Herr", "Herrn"
                            dict.Add("salutation:1", "Herr")
                        Case "Frau"
                            dict.Add("salutation:1", "Frau")
                    End Select
                End If
                dict.Add("firstName:1", ReplaceZeichen(sAPVorname, False, True))
                dict.Add("lastName:1", ReplaceZeichen(sAPNachname, False, True))
            End If
        End If


        Dim sAbwFirmaLieferung, sAbwNameLieferung, sAbwVornameLieferung, sAbwHausnrLieferung As String

        sAbwFirmaLieferung = ""
        sAbwNameLieferung = ""
        sAbwVornameLieferung = ""
        sAbwHausnrLieferung = ""


        ' Name1 of the alternate address is placed by property 71336 just as in add_billing, with
        ' -2 honoured only while 71088 is above -4.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -2 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -2 Then
                    sAbwHausnrLieferung = ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True)
                Else
                    dict.Add("streetNumber:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True))
                End If
            End If

        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -3 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -3 Then
                sAbwFirmaLieferung = ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True)
            Else
                dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True))
            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -4 Then
            ' An existing lastName or firstName from the salutation path is removed before Name1
            ' is added under the same key.
            dict.Remove("lastName:1")
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -4 Then
                sAbwNameLieferung = ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True)
            Else
                dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True))
            End If

        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -5 Then
            dict.Remove("firstName:1")
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -5 Then
                sAbwVornameLieferung = ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True)
            Else
                dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name1), False, True))
            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = 0 Then

        End If

        ' Name2 follows property 71337, and a shared target joins Name1 and Name2 with a space.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -2 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
                If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -2 Then
                    dict.Add("streetNumber:1", (sAbwHausnrLieferung) & " " & ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
                Else
                    dict.Add("streetNumber:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
                End If
            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -3 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -3 Then
                dict.Add("company:1", (sAbwFirmaLieferung) & " " & ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
            Else
                dict.Add("company:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -4 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -4 Then
                dict.Add("lastName:1", (sAbwNameLieferung) & " " & ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
            Else
                dict.Add("lastName:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
            End If
        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = -5 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71336)) = -5 Then
                dict.Add("firstName:1", (sAbwVornameLieferung) & " " & ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
            Else
                dict.Add("firstName:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Name2), False, True))
            End If

        ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71337)) = 0 Then

        End If

        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = -1 Then
                ' LieferStrasse is split at its last space, so the house number is whatever
                ' follows that space; without a space, streetNumber is sent empty.
                position = InStrRev(ConversionHelper.ToString(_AbwAdresse.LieferStrasse), " ")
                If position <> 0 Then
                    dict.Add("street:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_AbwAdresse.LieferStrasse, 1, position - 1)), False, True))
                    dict.Add("streetNumber:1", ReplaceZeichen(ConversionHelper.ToString(Mid(_AbwAdresse.LieferStrasse, position + 1)), False, True))
                Else
                    dict.Add("street:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.LieferStrasse), False, True))
                    dict.Add("streetNumber:1", "")
                End If


            ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = -2 Then
                dict.Add("street:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.LieferStrasse), False, True))
            ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = 0 Then

            End If
        Else
            ' With 71088 at -4 or lower, the street is always sent unsplit.
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = -1 Or ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = -2 Then
                dict.Add("street:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.LieferStrasse), False, True))
            ElseIf ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71338)) = 0 Then

            End If
        End If


        ' Postcode and city are gated by the same properties as in billing.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71339)) = -1 Then
            dict.Add("zipCode:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.LieferPLZ), False, False))
        End If


        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71340)) = -1 Then
            dict.Add("city:1", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.LieferOrt), False, False))
        End If


        ' The country closes the object when no phone follows. With 71334 at 0 it is emitted as,
        ' for example, "countryId":"2" without a comma. With 71334 at -1 it keeps its comma and
        ' phone, tag 3, closes the object.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71334)) = 0 Then
                dict.Add("countryId:3", ReplaceZeichen(add_country(_AbwAdresse.LieferLand), False, False))
            Else
                dict.Add("countryId:1", ReplaceZeichen(add_country(_AbwAdresse.LieferLand), False, False))
            End If
        Else
            If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71334)) = 0 Then
                dict.Add("country:3", ReplaceZeichen(add_country(_AbwAdresse.LieferLand), False, False))
            Else
                dict.Add("country:1", ReplaceZeichen(add_country(_AbwAdresse.LieferLand), False, False))
            End If
        End If

        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71334)) = -1 Then
            dict.Add("phone:3", ReplaceZeichen(ConversionHelper.ToString(_AbwAdresse.Telefon), False, False))
        End If

        ' Nothing values are turned into empty strings here, so no key is dropped during
        ' serialisation.
        For Each key In dict.Keys

            aSplit = Split(key, ":")


            iCounter = CInt(aSplit(1))

            Dim value = If(dict(key), "")

            Select Case CInt(aSplit(1))
                Case 1
                    'String
                    sJSON = sb.Append("""" & aSplit(0) & """:""" & value.ToString & """,").ToString()
                Case 2
                    'Integer
                    sJSON = sb.Append("""" & aSplit(0) & """:" & value.ToString & ",").ToString()
                Case 3
                    'String (Ohne ',')
                    sJSON = sb.Append("""" & aSplit(0) & """:""" & value.ToString & """").ToString()
                Case 4
                    'Integer (Ohne ',')
                    sJSON = sb.Append("""" & aSplit(0) & """:" & value.ToString).ToString()
            End Select

        Next

        ' No trailing comma is added, because shipping is the last member of the customer object.
        Return "{" & sJSON & "}"
    End Function


    ''' <summary>
    ''' Turns an ISO country code into the shop's numeric country id; unknown codes fall back to 2
    ''' in both paths.
    ''' </summary>
    Private Function add_country(Land As String) As Integer
        ' With 71088 above -4 the id comes from the fixed table below; otherwise the shop's
        ' country list is fetched on every call.
        If ConversionHelper.ToInt32(ShopwareConnector._mandant.PropertyManager.GetValue(71088)) > -4 Then

            Select Case Land
                Case "DE"
                    Return 2
                Case "AE"
                    Return 3
                Case "AU"
                    Return 4
                Case "BE"
                    Return 5
                Case "DK"
                    Return 7
                Case "FI"
                    Return 8
                Case "FR"
                    Return 9
                Case "GR"
                    Return 10
                Case "GB"
                    Return 11
                Case "IE"
                    Return 12
                Case "IS"
                    Return 13
                Case "IT"
                    Return 14
                Case "JP"
                    Return 15
                Case "CA"
                    Return 16

                Case "LU"
                    Return 18
                Case "NL"
                    Return 21
                Case "NO"
                    Return 22
                Case "AT"
                    Return 23
                Case "PT"
                    Return 24
                Case "SE"
                    Return 25
                Case "CH"
                    Return 26
                Case "ES"
                    Return 27
                Case "US"
                    Return 28
                Case "LI"
                    Return 29
                Case "PL"
                    Return 30
                Case "HU"
                    Return 31
                Case "TR"
                    Return 32
                Case "CZ"
                    Return 33
                Case "SK"
                    Return 34
                ' Any code not listed, including an empty one, gets the default id.
                Case Else
                    Return 2
            End Select

        Else

            Dim iCountryID As Integer = 0

            Dim MyWebClient As New WebClient
            Dim sReply As String
            Dim vURL As String
            Dim vCredential As String

            vCredential = Tools.GetCredentials
            ' An empty credential returns 0, not the default 2, so the country field is then sent
            ' as "0".
            If vCredential = "" Then Return 0
            vURL = vCredential & "&mode=20&section=countries"
            ' The download is outside the Try blocks, so a network or HTTP failure propagates to
            ' the caller.
            sReply = MyWebClient.DownloadString(vURL)

            Dim doc As New XmlDocument()
            Dim xmlNodeList As XmlNodeList
            Dim xmlNode As XmlElement = doc.CreateElement("RootNode")

            Try
                ' DeserializeXmlNode wraps the JSON under a RootNode element and turns each item
                ' of a "data" array into its own data element with child elements such as iso and
                ' id.
                doc = JsonConvert.DeserializeXmlNode(sReply, "RootNode")

                Try
                    xmlNodeList = doc.GetElementsByTagName("data")

                    For i As Integer = 0 To xmlNodeList.Count - 1
                        ' The first exact, case-sensitive match of the iso value wins; for example
                        ' Land "AT" against an entry with iso "AT" and id 40 returns 40.
                        If ConversionHelper.ToString(xmlNodeList(i)("iso").InnerText) = Land Then
                            iCountryID = ConversionHelper.ToInt32(xmlNodeList(i)("id").InnerText)
                            Exit For
                        End If
                    Next
                Catch ex As Exception

                End Try
            Catch ex As Exception

            End Try

            doc = Nothing
            xmlNodeList = Nothing

            ' A country not found in the list, or a reply that could not be parsed, falls back to
            ' id 2.
            If iCountryID = 0 Then iCountryID = 2
            Return iCountryID

        End If

    End Function

    ''' <summary>
    ''' Returns the highest ID in jaldetoWebshopKunden for the current Mandant.
    ''' </summary>
    Private Function get_MaxKundenID() As Integer
        Dim sNeu As String
        sNeu = "SELECT MAX(ID) As MaxKundenID FROM jaldetoWebshopKunden WHERE Mandant=" & ShopwareConnector._mandant.Id & ""
        Dim rs As IGenericRecordset = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(sNeu, False)
        ' MAX over no matching rows still returns one row holding NULL, so the first row can be
        ' read without an EOF check.
        Dim iKundenID As Integer = ConversionHelper.ToInt32(rs("MaxKundenID"))
        rs.Close()
        rs = Nothing
        Return iKundenID
    End Function


    ''' <summary>
    ''' Written by add_Kundengruppe only when a group name is passed, and read by ICreateKundegruppe
    ''' after add_Kundengruppe has returned. It lives as long as the module, so its last value
    ''' remains between calls.
    ''' </summary>
    Dim BruttoNetto As Integer

    ''' <summary>
    ''' With an empty NameKG an existing local group row for Kuerzel is sent and its CustomerGroupID
    ''' updated; with a name, a new group is sent and a new local row inserted.
    ''' </summary>
    Public Sub ICreateKundegruppe(Kuerzel As String, NameKG As String)
        Dim sReply As String = ""


        Dim vURL As String
        Dim vCredential As String

        Dim MyWebClient As New WebClient

        ' An empty credential aborts before any request is made or any row is written.
        vCredential = Tools.GetCredentials
        If vCredential = "" Then Exit Sub
        ' 82 = CustomerGroup
        vURL = vCredential & "&mode=82&data=" & add_Kundengruppe(Kuerzel, NameKG)

        Try
            sReply = MyWebClient.DownloadString(vURL)
            Dim jResult As Integer
            Dim sNeu As String

            Dim jss As JavaScriptSerializer = New JavaScriptSerializer
            Dim dict As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(sReply)

            ' The reply is expected in the same {"data":{"id":...}} form as for customers.
            jResult = (dict.Item("data")("id"))

            If NameKG = "" Then
                ' Only the row for this Kuerzel and Mandant receives the shop's group id.
                sNeu = "UPDATE jaldetoWebshopKundengruppen SET CustomerGroupID=" & jResult & " WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Kuerzel='" & Replace(Kuerzel, "'", "''") & "'"
                ShopwareConnector._mandant.MainDevice.GenericConnection.ExecuteNonQuery(sNeu)
            Else
                ' BruttoNetto was set while the URL was built, so 0 inserts the row as 'Netto' and
                ' any other value as 'Brutto'. The price list id is always 1 and the discount 0.
                If BruttoNetto = 0 Then
                    sNeu = "INSERT INTO jaldetoWebshopKundengruppen(Mandant,KundengruppeShop,PreislistenID,Kuerzel,BruttoNetto,VergleichspreislistenID,PreiskennzeichenVergleich,CustomerGroupID,Rabatt) VALUES(" & ShopwareConnector._mandant.Id & ",'" & ReplaceHochkomma(NameKG) & "',1,'" & Replace(Kuerzel, "'", "''") & "','Netto',0,'Netto'," & jResult & ",0)"
                Else
                    sNeu = "INSERT INTO jaldetoWebshopKundengruppen(Mandant,KundengruppeShop,PreislistenID,Kuerzel,BruttoNetto,VergleichspreislistenID,PreiskennzeichenVergleich,CustomerGroupID,Rabatt) VALUES(" & ShopwareConnector._mandant.Id & ",'" & ReplaceHochkomma(NameKG) & "',1,'" & Replace(Kuerzel, "'", "''") & "','Brutto',0,'Brutto'," & jResult & ",0)"
                End If
                ShopwareConnector._mandant.MainDevice.GenericConnection.ExecuteNonQuery(sNeu)
            End If


        Catch ex As Exception
            MsgBox(sReply, MsgBoxStyle.Critical, "Fehler")
        End Try

    End Sub


    ''' <summary>
    ''' Builds the group JSON. With an empty NameKG every value except the key comes from the
    ''' existing jaldetoWebshopKundengruppen row for Kuerzel; with a name, tax flags come from the
    ''' account and the discount is zero.
    ''' </summary>
    Public Function add_Kundengruppe(Kuerzel As String, NameKG As String) As String
        Dim dict As New Dictionary(Of String, String)

        Dim oData As IGenericConnection = ShopwareConnector._mandant.MainDevice.GenericConnection
        Dim oDataLookup As New GenericDataLookup(oData)
        Dim aSplit() As String
        Dim sJSON As String = ""
        Dim sb As New StringBuilder()

        Dim sNeu As String
        Dim rs As IGenericRecordset

        ' The recordset is opened in every case but is read only when NameKG is empty.
        sNeu = "SELECT * FROM jaldetoWebshopKundengruppen WHERE Mandant=" & ShopwareConnector._mandant.Id & " AND Kuerzel='" & Replace(Kuerzel, "'", "''") & "'"
        rs = New GenericRecordset(ShopwareConnector._mandant.MainDevice)
        rs.Open(sNeu, False)

        dict.Add("key:1", ConversionHelper.ToString(Kuerzel))

        ' With an empty NameKG, the name, tax flags and discount are all read from the existing
        ' jaldetoWebshopKundengruppen row for Kuerzel.
        If NameKG = "" Then
            dict.Add("name:1", ConversionHelper.ToString(rs("KundengruppeShop")))
        Else
            dict.Add("name:1", NameKG)
        End If

        If NameKG = "" Then
            ' A stored "Brutto" sends both tax flags as "1"; any other text sends "0".
            If ConversionHelper.ToString(rs("BruttoNetto")) = "Brutto" Then
                dict.Add("tax:1", "1")
                dict.Add("taxInput:1", "1")
            Else
                dict.Add("tax:1", "0")
                dict.Add("taxInput:1", "0")
            End If
        Else
            ' NameKG is used as the account number in KHKKontokorrent, and its Preiskennzeichen is
            ' kept in the module field for the INSERT that follows in ICreateKundegruppe.
            BruttoNetto = ConversionHelper.ToInt32(oDataLookup.GetInt32("Preiskennzeichen", "KHKKontokorrent", "Mandant=" & ShopwareConnector._mandant.Id & " AND Kto='" & Replace(NameKG, "'", "''") & "'"))
            ' Only exactly 1 sets the tax flags to "1".
            If BruttoNetto = 1 Then
                dict.Add("tax:1", "1")
                dict.Add("taxInput:1", "1")
            Else
                dict.Add("tax:1", "0")
                dict.Add("taxInput:1", "0")
            End If
        End If


        If NameKG = "" Then
            ' A positive discount sets mode "1"; zero or a negative value sets "0".
            If ConversionHelper.ToDouble(rs("Rabatt")) > 0 Then
                dict.Add("mode:1", "1")
            Else
                dict.Add("mode:1", "0")
            End If
            ' The discount is converted back to text and any comma is replaced with a dot, so 2.5
            ' written as "2,5" under a comma-decimal culture is sent as 2.5. It uses tag 4 because
            ' it is the last member.
            dict.Add("discount:4", Replace(CStr(ConversionHelper.ToDouble(rs("Rabatt"))), ",", "."))
        Else
            dict.Add("mode:1", "0")
            ' The Integer 0 is stored as the string "0" and emitted unquoted as the final member.
            dict.Add("discount:4", 0)
        End If

        ' This loop has no exception handling, so a Nothing value would throw out of
        ' add_Kundengruppe and, through it, out of ICreateKundegruppe before any request is made.
        For Each key In dict.Keys

            aSplit = Split(key, ":")

            Select Case CInt(aSplit(1))
                Case 1
                    'String
                    sJSON = sb.Append("""" & aSplit(0) & """:""" & dict(key).ToString & """,").ToString()

                Case 2
                    'Integer
                    sJSON = sb.Append("""" & aSplit(0) & """:" & dict(key).ToString & ",").ToString()

                Case 3
                    'String (Ohne ',')
                    sJSON = sb.Append("""" & aSplit(0) & """:""" & dict(key).ToString & """").ToString()

                Case 4
                    'Integer (Ohne ',')
                    sJSON = sb.Append("""" & aSplit(0) & """:" & dict(key).ToString).ToString()

            End Select

        Next

        ' For example
        ' {"key":"HK","name":"Handel","tax":"1","taxInput":"1","mode":"0","discount":0}.
        Return "{" & sJSON & "}"
    End Function

End Module
