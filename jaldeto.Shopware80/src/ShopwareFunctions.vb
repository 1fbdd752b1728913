' Creates customer master data in the Office Line Mandant from webshop input, and fills the
' webshop image and PDF assignment tables from files in a directory. A caller first sets the
' shared Mandant, either through InitMandant or InitMandantNET or through a method that takes a
' Mandant argument; every other method reads that shared field for its database connection.
' CreateAdresse, CreateKontokorrent and CreateAnsprechpartner copy most values from a template
' customer and leave their results in shared fields. CreateKontokorrent links an account to an
' address number, such as the one CreateAdresse leaves in AdressID, and deletes that address again
' when its own save fails. The file import methods get an article number and a position from each
' file name, using the separator chosen by Mandant property 71095, and write rows through empty
' recordsets. SQL is built by concatenation, and quoted text values are escaped with SqlText.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Data.Entities
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.Core.Tools
Imports iTextSharp.text.pdf
Public Class ShopwareFunctions

    ''' <summary>
    ''' Shared, so every instance in the process works on the same Mandant. InitMandant and
    ''' InitMandantNET set it only while it is Nothing. CreateAdresse, BilderAuslesen,
    ''' BilderAuslesenEinzeln and PDFAuslesen overwrite it with their argument. Every other method
    ''' reads it and throws a NullReferenceException if none of these ran first.
    ''' </summary>
    Public Shared _Mandant As Sagede.OfficeLine.Engine.Mandant
    ''' <summary>
    ''' Address number of the last address that CreateAdresse saved; a failed call leaves the
    ''' previous value in place.
    ''' </summary>
    Public Shared _AdressID As Integer
    ''' <summary>
    ''' Account number from the last CreateKontokorrent call: the saved account on success, an empty
    ''' string after a failed save.
    ''' </summary>
    Public Shared _Kto As String
    ''' <summary>
    ''' Number of the last contact person saved by CreateAnsprechpartner; it stays unchanged when
    ''' the save fails.
    ''' </summary>
    Public Shared _ASPID As Integer
    ''' <summary>
    ''' Instance property over a Shared field, so setting it on one instance changes the value that
    ''' every instance reads. Kto and ASPID below work the same way.
    ''' </summary>
    Public Property AdressID() As Integer
        Get
            Return _AdressID
        End Get
        Set(ByVal value As Integer)
            _AdressID = value
        End Set
    End Property
    Public Property Kto() As String
        Get
            Return _Kto
        End Get
        Set(ByVal value As String)
            _Kto = value
        End Set
    End Property
    Public Property ASPID() As Integer
        Get
            Return _ASPID
        End Get
        Set(ByVal value As Integer)
            _ASPID = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a fixed text without touching the Mandant or any shared field.
    ''' </summary>
    <ComVisible(True)> _
    Public Function jaldetoTest() As String
        jaldetoTest = "Test ShopwareFunctions"
    End Function

    ''' <summary>
    ''' The COM-side Mandant is cast through Object to the Interop80 Mandant, and GetRealObject
    ''' yields the engine Mandant stored in _Mandant. Once _Mandant is set, later calls are ignored,
    ''' even when they pass a different Mandant.
    ''' </summary>
    Public Sub InitMandant(ByVal Mandant As OLSysIInterop80.Mandant)
        If _Mandant Is Nothing Then
            _Mandant = CType(CObj(Mandant), Sagede.OfficeLine.Interop80.Mandant).GetRealObject
        End If
    End Sub

    ''' <summary>
    ''' Same first-call-wins rule as InitMandant, for callers that already hold the engine Mandant.
    ''' </summary>
    Public Sub InitMandantNET(ByVal Mandant As Sagede.OfficeLine.Engine.Mandant)
        If _Mandant Is Nothing Then
            _Mandant = Mandant
        End If
    End Sub

#Region "Adress-, Kundenfunktionen"
    ''' <summary>
    ''' Creates an address from a template plus webshop data, returns True on success and leaves the
    ''' new address number in _AdressID. The template is the address of the account whose Kto equals
    ''' Vorlagekunde. Classification fields, language, memo and all user-defined fields come from
    ''' the template. Name, delivery address, phone, fax and email come from the arguments, and the
    ''' postal address fields are left empty. Only the save and the follow-up update sit inside the
    ''' Try, so an exception while loading the template or copying fields reaches the caller.
    ''' </summary>
    <ComVisible(True)> _
    Public Function CreateAdresse(ByVal Mandant As Sagede.OfficeLine.Interop80.Mandant, ByVal Matchcode As String, ByVal Anrede As String, ByVal Name1 As String, ByVal Name2 As String, ByVal LieferStrasse As String, ByVal LieferLand As String, ByVal LieferOrt As String, ByVal LieferPLZ As String, ByVal Telefon As String, ByVal Telefax As String, ByVal Email As String, ByVal Vorlagekunde As String, ByVal ShopCustomerNumber As String, ByVal bFirma As Boolean, ByVal sMemo As String) As Boolean
        Dim eItemVorlage As New AdressenItem
        Dim eItem As AdressenItem
        ' Overwrites the shared Mandant with the argument, so methods called afterwards use this
        ' Mandant even if InitMandant stored another.
        _Mandant = Mandant.GetRealObject
        Dim eEntAdp As IEntityAdapter

        Dim dg As GenericDataLookup
        Dim oGenericConnection As IGenericConnection

        oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        dg = New GenericDataLookup(oGenericConnection)

        Dim iAdr As Integer
        ' Reads the address number of the template account. Vorlagekunde is escaped because it
        ' sits in quotes inside the condition.
        iAdr = dg.GetInt32("Adresse", "KHKKontokorrent", "Mandant =" & _Mandant.Id & " AND Kto ='" & SqlText(Vorlagekunde) & "'")
        eEntAdp = _Mandant.MainDevice.Entities.Adapter
        eItemVorlage = _Mandant.MainDevice.Entities.Adressen.GetItem(iAdr, _Mandant.Id)
        eItem = _Mandant.MainDevice.Entities.Adressen.CreateItem
        eItem.A1Besteuerung = eItemVorlage.A1Besteuerung
        eItem.Abladestelle = eItemVorlage.Abladestelle
        eItem.Aktiv = eItemVorlage.Aktiv
        eItem.Anrede = Anrede
        ' A company always gets the generic salutation. A person gets a personal one only when
        ' Anrede is exactly "Herr" or "Frau"; any other Anrede leaves Ansprache as the new item
        ' provides it.
        If bFirma Then
            eItem.Ansprache = "Sehr geehrte Damen und Herren"
        Else
            If Anrede = "Herr" Then
                eItem.Ansprache = "Sehr geehrter Herr " & Name1
            ElseIf Anrede = "Frau" Then
                eItem.Ansprache = "Sehr geehrte Frau " & Name1
            End If
        End If

        ' Falls back to the generic text when the personal salutation exceeds 50 characters. "Sehr
        ' geehrter Herr " has 19 characters, so a Name1 of 32 or more characters triggers the
        ' fallback; with "Frau" the prefix has 18 characters, so the limit starts at 33.
        If Len(eItem.Ansprache) > 50 Then
            eItem.Ansprache = "Sehr geehrte Damen und Herren"
        End If
        eItem.Auswertungskennzeichen = eItemVorlage.Auswertungskennzeichen
        eItem.EMail = Email
        eItem.Erstkontakt = Now
        eItem.Gruppe = eItemVorlage.Gruppe
        eItem.Homepage = eItemVorlage.Homepage
        eItem.Kategorie = eItemVorlage.Kategorie
        ' ErmittleLand turns the shop's country name into a code and falls back to "DE" when
        ' neither its list nor the table knows the name.
        eItem.LieferLand = ErmittleLand(LieferLand)
        eItem.LieferOrt = LieferOrt
        eItem.LieferPLZ = LieferPLZ
        eItem.LieferStrasse = LieferStrasse
        eItem.LieferZusatz = ""
        eItem.Mandant = _Mandant.Id
        eItem.Matchcode = Matchcode
        ' A non-empty memo is appended to the template memo on a new line, so the template text is
        ' kept in front.
        If sMemo = "" Then
            eItem.Memo = eItemVorlage.Memo
        Else
            eItem.Memo = eItemVorlage.Memo & vbCrLf & sMemo
        End If

        eItem.Mobilfunk = ""
        eItem.Name1 = Name1
        eItem.Name2 = Name2
        eItem.PostLand = ""
        eItem.PostOrt = ""
        eItem.PostPLZ = ""
        eItem.PostStrasse = ""
        eItem.PostZusatz = ""
        eItem.Referenz = ""
        eItem.Sprache = eItemVorlage.Sprache
        eItem.Telefax = Telefax
        eItem.Telefon = Telefon
        eItem.Werkschluessel = eItemVorlage.Werkschluessel
        'UserFields
        Dim strSQL As String = "SELECT Field FROM USysClassFields WHERE Class='Adresse'"
        ' Each user field defined for class 'Adresse' is copied from the template by its field
        ' name, so the new address takes over the template's values for all of them.
        Dim ufRS As New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        ufRS.Open(strSQL, False)
        While Not (ufRS.EOF)
            eItem.UserDefinedFields.Item(ConversionHelper.ToString(ufRS("Field"))).Value = eItemVorlage.UserDefinedFields.Item(ConversionHelper.ToString(ufRS("Field"))).Value
            ufRS.MoveNext()
        End While
        ufRS.Close()
        ufRS = Nothing

        ' bGespeichert tells apart two failures: a failed save, after which nothing exists to
        ' remove, and a failed customer number update after the address was already written.
        Dim bGespeichert As Boolean = False
        Try
            eItem.Save()
            bGespeichert = True
            ' The shop customer number is written only when Mandant property 71088 is negative. It
            ' goes in through a direct UPDATE of the column USER__jaldetoShopCustomerNumber, which
            ' relies on eItem.Adresse identifying the row just saved.
            If _Mandant.PropertyManager.GetValue(71088) < 0 Then
                Dim SQL As String
                SQL = "UPDATE KHKAdressen SET USER__jaldetoShopCustomerNumber = '" & SqlText(ShopCustomerNumber) & "' WHERE Adresse =" & eItem.Adresse & " AND Mandant =" & _Mandant.Id
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(SQL)
            End If

        Catch ex As Exception
            ' An address that was saved but could not get its shop customer number is removed again.
            If bGespeichert Then
                Try
                    eItem.Delete()
                Catch exDelete As Exception
                End Try
            End If
            CreateAdresse = False
            Exit Function
        End Try
        ' Only the successful path reaches this point, so after any failure _AdressID keeps its
        ' previous value.
        _AdressID = eItem.Adresse
        CreateAdresse = True
    End Function

    ''' <summary>
    ''' Adds a SEPA bank row for the address and makes it the only default for payments and direct
    ''' debits. First every existing row of the address loses both default flags; then the new row
    ''' is inserted with both flags set to -1.
    ''' </summary>
    Public Sub SetSEPA(ByVal Adresse As Integer, ByVal IBAN As String, ByVal BIC As String, ByVal Bankname As String)
        Dim strSQL As String = ""
        strSQL = "UPDATE KHKBankverbindungenD SET ZahlungStandard = 0, LastschriftStandard = 0 WHERE Adresse = '" & Adresse & "'"
        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
        ' WHERE 1=2 opens an empty recordset that still carries the table's columns, which AddNew
        ' needs to build the new row.
        strSQL = "SELECT * FROM KHKBankverbindungenD WHERE 1=2"
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        pubRS.AddNew()
        ' The ID comes from GetTan for this table and Mandant. It is read back into lngBankId
        ' before Update so that the step at the end can refer to the new bank row.
        pubRS.Item("ID") = _Mandant.MainDevice.GetTan("KHKBankverbindungenD", _Mandant.Id)
        Dim lngBankId As Integer = CInt(pubRS.Item("ID"))
        pubRS.Item("Mandant") = _Mandant.Id
        pubRS.Item("Adresse") = Adresse
        pubRS.Item("Zahlung") = -1
        pubRS.Item("Lastschrift") = -1
        pubRS.Item("Attribut") = 1
        ' The matchcode is built from the inputs; for example, BIC X1 and IBAN Y2 give "BIC X1
        ' IBAN Y2".
        pubRS.Item("Matchcode") = "BIC " & BIC & " IBAN " & IBAN
        pubRS.Item("IBAN") = IBAN
        pubRS.Item("Swift") = BIC
        pubRS.Item("Institut") = Bankname
        pubRS.Item("Lastschriftkennzeichen") = "05"
        pubRS.Item("ZahlungStandard") = -1
        pubRS.Item("LastschriftStandard") = -1
        pubRS.Update()
        pubRS.Dispose()
        ' CreateMandat is called with the address and the new bank row ID only when Mandant
        ' property 71140 equals -1.
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71140)) = -1 Then
            CreateMandat(Adresse, lngBankId)
        End If
    End Sub

    ''' <summary>
    ''' Makes an existing SEPA bank row the default instead of adding one. All default flags of the
    ''' address are cleared first. Then the first row that matches IBAN, BIC and bank name exactly
    ''' gets both flags. If no row matches, the address is left with no default bank row.
    ''' </summary>
    Public Sub SetSEPAStandard(ByVal Adresse As Integer, ByVal IBAN As String, ByVal BIC As String, ByVal Bankname As String)
        Dim strSQL As String = ""
        strSQL = "UPDATE KHKBankverbindungenD SET ZahlungStandard = 0, LastschriftStandard = 0 WHERE Adresse = '" & Adresse & "'"
        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
        ' Adresse is numeric and goes in without escaping; the text values are escaped with
        ' SqlText.
        strSQL = "SELECT * FROM KHKBankverbindungenD WHERE Adresse = '" & Adresse & "' AND IBAN = '" & SqlText(IBAN) & "' AND Swift = '" & SqlText(BIC) & "' AND Institut = '" & SqlText(Bankname) & "'"
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        If Not (pubRS.EOF) Then
            pubRS.Item("ZahlungStandard") = -1
            pubRS.Item("LastschriftStandard") = -1
            pubRS.Update()
        End If
        pubRS.Close()
        pubRS = Nothing
    End Sub
    ''' <summary>
    ''' Works like SetSEPAStandard, but matches the row by account number, bank code and bank name.
    ''' With no match, the address again ends up without a default.
    ''' </summary>
    Public Sub SetLastschriftStandard(ByVal Adresse As Integer, ByVal Konto As String, ByVal BLZ As String, ByVal Bankname As String)
        Dim strSQL As String = ""
        strSQL = "UPDATE KHKBankverbindungenD SET ZahlungStandard = 0, LastschriftStandard = 0 WHERE Adresse = '" & Adresse & "'"
        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
        strSQL = "SELECT * FROM KHKBankverbindungenD WHERE Adresse = '" & Adresse & "' AND Konto = '" & SqlText(Konto) & "' AND BLZ = '" & SqlText(BLZ) & "' AND Institut = '" & SqlText(Bankname) & "'"
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        If Not (pubRS.EOF) Then
            pubRS.Item("ZahlungStandard") = -1
            pubRS.Item("LastschriftStandard") = -1
            pubRS.Update()
        End If
        pubRS.Close()
        pubRS = Nothing
    End Sub

    Private Sub CreateMandat(ByVal iAdresse As Integer, ByVal iBankID As Integer)
    End Sub

    ''' <summary>
    ''' Creates a customer account with number Kto for the given address. Nearly all terms are
    ''' copied from the account Vorlagekunde; only matchcode, address, VAT ID and account number
    ''' come from the arguments. Delivery terms, shipping method and payment terms can be replaced
    ''' by webshop mappings in the blocks below. The method relies on _Mandant already being set. It
    ''' returns True with _Kto holding the saved account number, or False with _Kto empty.
    ''' </summary>
    <ComVisible(True)> _
    Public Function CreateKontokorrent(ByVal Matchcode As String, ByVal Adresse As Integer, ByVal Kto As String, ByVal Vorlagekunde As String, ByVal UstID As String, ByVal sVersandtext As String, ByVal sZahlungsart As String) As Boolean
        Dim eItemVorlage As New KontokorrentItem
        Dim eItem As New KontokorrentItem

        Dim eEntAdp As IEntityAdapter
        eEntAdp = _Mandant.MainDevice.Entities.Adapter
        ' The template is fetched by its account number, unlike CreateAdresse, which first looks
        ' up the template's address number.
        eItemVorlage = _Mandant.MainDevice.Entities.Kontokorrent.GetItem(Vorlagekunde, _Mandant.Id)
        eItem = _Mandant.MainDevice.Entities.Kontokorrent.CreateItem
        eItem.ABCKlasse = eItemVorlage.ABCKlasse
        eItem.Adresse = Adresse
        eItem.Aktiv = eItemVorlage.Aktiv
        eItem.Auswertungskennzeichen = eItemVorlage.Auswertungskennzeichen
        eItem.Bebuchbarkeit = eItemVorlage.Bebuchbarkeit
        eItem.Besteuerung = eItemVorlage.Besteuerung
        eItem.DataNormLiefKuerzel = eItemVorlage.DataNormLiefKuerzel
        eItem.Erloescode = eItemVorlage.Erloescode
        eItem.EUDreiecksgeschaeft = eItemVorlage.EUDreiecksgeschaeft
        eItem.EULand = eItemVorlage.EULand
        eItem.EUUStID = UstID
        eItem.Formularvariante = eItemVorlage.Formularvariante
        eItem.GegenKto = eItemVorlage.GegenKto
        eItem.Geschaeftsart = eItemVorlage.Geschaeftsart
        eItem.Gruppe = eItemVorlage.Gruppe
        eItem.Inkassoart = eItemVorlage.Inkassoart
        eItem.IstGesperrt = eItemVorlage.IstGesperrt
        eItem.Kostenstelle = eItemVorlage.Kostenstelle
        eItem.Kostentraeger = eItemVorlage.Kostentraeger
        eItem.Kreditlimit = eItemVorlage.Kreditlimit
        eItem.KtoArt = eItemVorlage.KtoArt
        eItem.KtoTyp = eItemVorlage.KtoTyp
        eItem.Mandant = _Mandant.Id
        eItem.KundenSteuerNr = eItemVorlage.KundenSteuerNr
        eItem.LetzteMahnung = eItemVorlage.LetzteMahnung
        eItem.LetzterUmsatz = eItemVorlage.LetzterUmsatz
        eItem.Lieferbedingung = eItemVorlage.Lieferbedingung

        Dim sLieferbedingung As String
        ' The payment mapping applies only when Mandant properties 71083 and 71148 are both -1. A
        ' mapping result replaces the template value only when it is not empty. The same test
        ' guards the shipping and payment-terms overrides below.
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71083)) = -1 Then
            If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71148)) = -1 Then
                sLieferbedingung = fZahlungsabgleich("Lieferbedingung", sZahlungsart)
                If sLieferbedingung <> "" Then eItem.Lieferbedingung = sLieferbedingung
            End If
        End If

        eItem.Liefermoral = eItemVorlage.Liefermoral
        eItem.Mahnwesen = eItemVorlage.Mahnwesen
        eItem.Matchcode = Matchcode
        eItem.Nettobedingung = eItemVorlage.Nettobedingung
        eItem.Preiskennzeichen = eItemVorlage.Preiskennzeichen
        eItem.Preisliste = eItemVorlage.Preisliste
        eItem.Provisionsfaehig = eItemVorlage.Provisionsfaehig
        eItem.Rabattgruppe = eItemVorlage.Rabattgruppe
        eItem.Rabattliste = eItemVorlage.Rabattliste
        eItem.Rabattsatz = eItemVorlage.Rabattsatz
        eItem.Rechnungsempfaenger = eItemVorlage.Rechnungsempfaenger
        eItem.Rechnungskreis = eItemVorlage.Rechnungskreis
        eItem.Referenznummer = eItemVorlage.Referenznummer
        eItem.Sammelkto = eItemVorlage.Sammelkto
        eItem.Skontobedingung1 = eItemVorlage.Skontobedingung1
        eItem.Skontobedingung2 = eItemVorlage.Skontobedingung2
        eItem.Skontoprozent1 = eItemVorlage.Skontoprozent1
        eItem.Skontoprozent2 = eItemVorlage.Skontoprozent2
        eItem.Teillieferungen = eItemVorlage.Teillieferungen
        eItem.Tour = eItemVorlage.Tour
        eItem.TransferSchemaID = eItemVorlage.TransferSchemaID
        eItem.Verkehrszweig = eItemVorlage.Verkehrszweig
        eItem.Versand = eItemVorlage.Versand
        Dim sVersand As String

        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71083)) = -1 Then
            If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71148)) = -1 Then
                sVersand = fZahlungsabgleich("Versandart", sZahlungsart)
                If sVersand <> "" Then eItem.Versand = sVersand
            End If
        End If
        ' Shipping mapping by the shop's shipping text, under properties 71342 and 71149. It runs
        ' after the payment-based override, so when both give a value, the shipping mapping wins.
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71342)) = -1 Then
            If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71149)) = -1 Then
                sVersand = fVersandabgleich(sVersandtext)
                If sVersand <> "" Then eItem.Versand = sVersand
            End If
        End If
        eItem.Vertreter = eItemVorlage.Vertreter
        eItem.WKz = eItemVorlage.WKz
        eItem.Zahlungsavis = eItemVorlage.Zahlungsavis
        eItem.Zahlungskond = eItemVorlage.Zahlungskond

        Dim sZahlungskond As String
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71083)) = -1 Then
            If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71148)) = -1 Then
                sZahlungskond = fZahlungsabgleich("ZKD", sZahlungsart)
                If sZahlungskond <> "" Then eItem.Zahlungskond = sZahlungskond
            End If
        End If

        eItem.Zahlungsmoral = eItemVorlage.Zahlungsmoral
        eItem.Zahlungsverkehr = eItemVorlage.Zahlungsverkehr
        eItem.Kto = Kto
        ' When the save fails, the address passed in Adresse is deleted as well, so no address is
        ' left behind without its account. Errors during that delete are ignored, and the method
        ' still returns False.
        Try
            eItem.Save()
        Catch ex As Exception
            CreateKontokorrent = False
            _Kto = ""

            Dim eAdressenItem As New AdressenItem
            Dim dg As GenericDataLookup
            Dim oGenericConnection As IGenericConnection

            oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
            dg = New GenericDataLookup(oGenericConnection)

            eEntAdp = _Mandant.MainDevice.Entities.Adapter
            eAdressenItem = _Mandant.MainDevice.Entities.Adressen.GetItem(Adresse, _Mandant.Id)
            Try
                eAdressenItem.Delete()
            Catch
            End Try
            eAdressenItem = Nothing

            Exit Function
        End Try
        CreateKontokorrent = True
        ' _Kto is read back from the saved item instead of being taken from the argument.
        _Kto = eItem.Kto
    End Function
    ''' <summary>
    ''' Reads the column named by sFeld from the payment mapping row whose ZahlungsartWebshop equals
    ''' sZahlungsart. sFeld is placed unquoted as a column name, and CreateKontokorrent passes only
    ''' the fixed names "Lieferbedingung", "Versandart" and "ZKD". The caller compares the result
    ''' with an empty string and keeps the template value in that case.
    ''' </summary>
    Private Function fZahlungsabgleich(ByVal sFeld As String, ByVal sZahlungsart As String) As String
        Dim dg As GenericDataLookup
        Dim oGenericConnection As IGenericConnection
        oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        dg = New GenericDataLookup(oGenericConnection)
        fZahlungsabgleich = ConversionHelper.ToString(dg.GetString(sFeld, "jaldetoWebshopZahlungsabgleich", "ZahlungsartWebshop='" & SqlText(sZahlungsart) & "'"))
    End Function
    ''' <summary>
    ''' Looks up the Office Line shipping method for the shop's shipping text in
    ''' jaldetoWebshopVersandabgleich; the caller handles an empty result the same way as with
    ''' fZahlungsabgleich.
    ''' </summary>
    Private Function fVersandabgleich(ByVal sVersandart As String) As String
        Dim dg As GenericDataLookup
        Dim oGenericConnection As IGenericConnection
        oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        dg = New GenericDataLookup(oGenericConnection)
        fVersandabgleich = ConversionHelper.ToString(dg.GetString("Versandart", "jaldetoWebshopVersandabgleich", "VersandartWebshop='" & SqlText(sVersandart) & "'"))
    End Function
    ''' <summary>
    ''' Saves a contact person for the address with the given names, phone, fax and email; Titel is
    ''' stored as Anrede. On success the new contact number goes to _ASPID and True is returned. A
    ''' failed save returns False and leaves _ASPID unchanged.
    ''' </summary>
    <ComVisible(True)> _
    Public Function CreateAnsprechpartner(ByVal Adresse As Integer, ByVal Ansprechpartner As String, ByVal Titel As String, ByVal Vorname As String, ByVal Nachname As String, ByVal Telefon As String, ByVal Telefax As String, ByVal Email As String) As Boolean
        Dim eItemVorlage As AnsprechpartnerItem
        Dim eItem As AnsprechpartnerItem
        Dim eEntAdp As IEntityAdapter
        eEntAdp = _Mandant.MainDevice.Entities.Adapter
        eItemVorlage = _Mandant.MainDevice.Entities.Ansprechpartner.GetItem(12, _Mandant.Id)
        eItem = _Mandant.MainDevice.Entities.Ansprechpartner.CreateItem
        eItem.Adresse = Adresse
        eItem.Ansprechpartner = Ansprechpartner
        eItem.EMail = Email
        eItem.Mandant = _Mandant.Id
        eItem.Nachname = Nachname
        eItem.Telefax = Telefax
        eItem.Telefon = Telefon
        eItem.Anrede = Titel
        eItem.Vorname = Vorname
        Try
            eItem.Save()
        Catch ex As Exception
            CreateAnsprechpartner = False
            Exit Function
        End Try
        _ASPID = eItem.Nummer
        CreateAnsprechpartner = True
    End Function
    ''' <summary>
    ''' Maps a German country name from the shop to a country code by exact name. Names with a fixed
    ''' code return it directly: for example, "Griechenland" gives "EL", and both "Luxemburg" and
    ''' "Luxembourg" give "LU". A name such as "Kanada" yields "" in the Select and so goes on to
    ''' the table lookup below.
    ''' </summary>
    Public Function ErmittleLand(ByVal Land As String) As String
        Select Case Land
            Case "Deutschland"
                ErmittleLand = "DE"
            Case "Arabische Emirate"
                ErmittleLand = ""
            Case "Australien"
                ErmittleLand = ""
            Case "Belgien"
                ErmittleLand = "BE"
            Case "Brasilien"
                ErmittleLand = ""
            Case "Bulgarien"
                ErmittleLand = "BG"
            Case "Dänemark"
                ErmittleLand = "DK"
            Case "Estland"
                ErmittleLand = "EE"
            Case "Finnland"
                ErmittleLand = "FI"
            Case "Frankreich"
                ErmittleLand = "FR"
            Case "Griechenland"
                ErmittleLand = "EL"
            Case "Großbritannien"
                ErmittleLand = "GB"
            Case "Irland"
                ErmittleLand = "IE"
            Case "Island"
                ErmittleLand = ""
            Case "Israel"
                ErmittleLand = ""
            Case "Italien"
                ErmittleLand = "IT"
            Case "Japan"
                ErmittleLand = ""
            Case "Kanada"
                ErmittleLand = ""
            Case "Kroatien"
                ErmittleLand = "HR"
            Case "Lettland"
                ErmittleLand = "LV"
            Case "Liechtenstein"
                ErmittleLand = ""
            Case "Litauen"
                ErmittleLand = "LT"
            Case "Luxemburg"
                ErmittleLand = "LU"
            Case "Luxembourg"
                ErmittleLand = "LU"
            Case "Malta"
                ErmittleLand = "MT"
            Case "Namibia"
                ErmittleLand = ""
            Case "Niederlande"
                ErmittleLand = "NL"
            Case "Norwegen"
                ErmittleLand = "NO"
            Case "Österreich"
                ErmittleLand = "AT"
            Case "Polen"
                ErmittleLand = "PL"
            Case "Portugal"
                ErmittleLand = "PT"
            Case "Rumänien"
                ErmittleLand = "RO"
            Case "Schweden"
                ErmittleLand = "SE"
            Case "Schweiz"
                ErmittleLand = "CH"
            Case "Slowakei"
                ErmittleLand = "SK"
            Case "Slowenien"
                ErmittleLand = "SI"
            Case "Spanien"
                ErmittleLand = "ES"
            Case "Tschechien"
                ErmittleLand = "CZ"
            Case "Tschechische Republik"
                ErmittleLand = "CZ"
            Case "Türkei"
                ErmittleLand = "TR"
            Case "Ungarn"
                ErmittleLand = "HU"
            Case "USA"
                ErmittleLand = ""
            Case Else
                ErmittleLand = ""
        End Select
        ' Codes set to "" above, and unknown names, are looked up in jaldetoWebshopLaender. If
        ' that also finds nothing, the country becomes "DE".
        If ErmittleLand = "" Then
            Dim dg As GenericDataLookup
            Dim oGenericConnection As IGenericConnection
            oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
            dg = New GenericDataLookup(oGenericConnection)
            ErmittleLand = ConversionHelper.ToString(dg.GetString("ISO", "jaldetoWebshopLaender", "Land='" & SqlText(Land) & "'"))
            If ErmittleLand = "" Then
                ErmittleLand = "DE"
            End If
        End If
    End Function
    ''' <summary>
    ''' Inserts a bank row with account number and bank code and sets both default flags. Unlike
    ''' SetSEPA, it does not first clear the flags on the address's other rows, so several rows of
    ''' one address can then be marked as default.
    ''' </summary>
    Public Sub SetBankverbindung(ByVal Adresse As Integer, ByVal Kto As String, ByVal BLZ As String, ByVal Bankname As String)
        Dim strSQL As String = ""
        strSQL = "SELECT * FROM KHKBankverbindungenD WHERE 1=2"
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        pubRS.AddNew()
        pubRS.Item("ID") = _Mandant.MainDevice.GetTan("KHKBankverbindungenD", _Mandant.Id)
        pubRS.Item("Mandant") = _Mandant.Id
        pubRS.Item("Adresse") = Adresse
        pubRS.Item("Zahlung") = -1
        pubRS.Item("Lastschrift") = -1
        pubRS.Item("Attribut") = 1
        pubRS.Item("Matchcode") = "Blz " & BLZ & " Kto " & Kto
        pubRS.Item("Konto") = Kto
        pubRS.Item("BLZ") = BLZ
        pubRS.Item("Institut") = Bankname
        pubRS.Item("Lastschriftkennzeichen") = "05"
        pubRS.Item("ZahlungStandard") = -1
        pubRS.Item("LastschriftStandard") = -1
        pubRS.Update()
        pubRS.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' Records which shop customer id belongs to account Kto. A row is added only when none exists
    ''' for this pair of Kto and customerid. An existing row is left as it is, including its
    ''' Zahlungsart, so a different paymentid is not stored. The lookup does not filter by Mandant,
    ''' while a new row is written with the current Mandant.
    ''' </summary>
    Public Sub SetKundenzuordnung(ByVal Kto As String, ByVal customerid As Integer, ByVal paymentid As Integer)
        Dim strSQL As String = ""
        strSQL = "SELECT * FROM jaldetoWebshopKunden WHERE Kto ='" & SqlText(Kto) & "' AND customerid = " & customerid & ""
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        If Not (pubRS.EOF) Then
            pubRS.Dispose()
        Else
            ' This recordset is opened empty with WHERE 1=2 only to get the columns for AddNew.
            strSQL = "SELECT * FROM jaldetoWebshopKunden WHERE 1=2"
            pubRS.Dispose()
            pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
            pubRS.Open(strSQL, False)
            pubRS.AddNew()
            pubRS.Item("ID") = _Mandant.MainDevice.GetTan("jaldetoWebshopKunden", _Mandant.Id)
            pubRS.Item("Mandant") = _Mandant.Id
            pubRS.Item("customerid") = customerid
            pubRS.Item("Kto") = Kto
            pubRS.Item("Zahlungsart") = paymentid
            pubRS.Update()
            pubRS.Dispose()
        End If
    End Sub

#Region "Dateiverarbeitung"
    ''' <summary>
    ''' Rebuilds the base image assignments of one webshop from a directory. After the delete, each
    ''' file ending in .jpg, .jpeg or .png, all in lower or all in upper case, gets a new row; mixed
    ''' spellings such as .Jpg are skipped. Pfad is joined to the file name without a separator, so
    ''' it must end with one for the stored path to point to the file. Any exception stops the scan
    ''' and returns False, and rows written before that remain.
    ''' </summary>
    Public Function BilderAuslesen(ByVal Mandant As Sagede.OfficeLine.Interop80.Mandant, ByVal Pfad As String, ByVal WebshopID As Integer) As Boolean
        Dim dirInfo As New IO.DirectoryInfo(Pfad)
        Dim dirFiles As IO.FileInfo() = dirInfo.GetFiles()
        Dim strSQL As String
        Dim iBilder As Integer = 0
        Dim lngBildID As Long = 0
        _Mandant = Mandant.GetRealObject

        Try
            Dim i As Integer
            ' Every image row with AuspraegungID 0 of this Mandant and webshop is removed before the
            ' directory is read again.
            strSQL = "DELETE FROM jaldetoWebshopImages WHERE AuspraegungID=0 AND Mandant = " & _Mandant.Id & " AND WebshopID = " & WebshopID
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
            ' Files are processed from last to first. Each pass draws a fresh BildID from
            ' GetBildID; it differs from the previous one only because Bildeintrag writes its row
            ' before the next call.
            For i = dirFiles.Length - 1 To 0 Step -1
                If dirFiles(i).Extension = ".jpg" Or dirFiles(i).Extension = ".jpeg" Or dirFiles(i).Extension = ".JPG" Or dirFiles(i).Extension = ".JPEG" Or dirFiles(i).Extension = ".png" Or dirFiles(i).Extension = ".PNG" Then
                    iBilder = iBilder + 1
                    lngBildID = GetBildID()
                    ' The result of BildnameErmitteln serves as the article number, as the key for
                    ' the title lookup in getTitle, and as the article whose highest position
                    ' BildpositionErmitteln reads.
                    Bildeintrag(WebshopID, BildnameErmitteln(dirFiles(i).Name), _Mandant.Id, 0, Pfad & dirFiles(i).Name, getTitle(BildnameErmitteln(dirFiles(i).Name)), BildpositionErmitteln(dirFiles(i).Name, WebshopID, BildnameErmitteln(dirFiles(i).Name)), lngBildID)
                End If
            Next i
        Catch ex As Exception
            BilderAuslesen = False
            Exit Function
        End Try
        BilderAuslesen = True
    End Function
    ''' <summary>
    ''' Reads the images of one article from a directory and adds rows only for files not yet
    ''' assigned. With loeschen set, deleteMode 1 first removes all base image rows of the article;
    ''' any other mode removes only those with an empty Titel. Errors in the inner block return
    ''' False silently. Errors outside it, such as a missing directory, show a message box and
    ''' return False.
    ''' </summary>
    Public Function BilderAuslesenEinzeln(ByVal Mandant As Sagede.OfficeLine.Interop80.Mandant, ByVal Pfad As String, ByVal WebshopID As Integer, ByVal Artikel As String, Optional ByVal loeschen As Boolean = True, Optional ByVal deleteMode As Short = 0) As Boolean
        Try
            Dim dirInfo As New IO.DirectoryInfo(Pfad)
            Dim strSQL As String
            Dim iBilder As Integer = 0
            Dim lngBildID As Long = 0
            _Mandant = Mandant.GetRealObject
            Dim fi As IO.FileInfo()
            ' Collects two groups of files. The first holds names made of Artikel plus an
            ' extension. The second, used only when the separator is not a dot, holds names made
            ' of Artikel, the separator and anything after it. With article "4711" and "_" this
            ' finds "4711.jpg" as well as "4711_2.jpg"; with "." the first pattern alone already
            ' matches "4711.2.jpg".
            Dim fi1 As IO.FileInfo() = dirInfo.GetFiles(Artikel & ".*")

            If TrennzeichenErmitteln() <> "." Then
                Dim fi2 As IO.FileInfo() = dirInfo.GetFiles(Artikel & TrennzeichenErmitteln() & "*")
                ' fi starts as Nothing, and ReDim Preserve creates it with room for both groups.
                ' fi1 fills the front, and fi2 follows at the offset fi1.Length, with j counting
                ' through fi2.
                ReDim Preserve fi(fi1.Length + fi2.Length - 1)
                Dim j As Integer = 0
                For l As Integer = 0 To fi1.Length - 1
                    fi(l) = fi1(l)
                Next
                For k As Integer = fi1.Length To fi1.Length + fi2.Length - 1
                    fi(k) = fi2(j)
                    j = j + 1
                Next
            Else
                ReDim Preserve fi(fi1.Length - 1)
                fi = fi1

            End If

            Try
                Dim i As Integer
                If loeschen = True Then
                    If deleteMode = 1 Then
                        strSQL = "DELETE FROM jaldetoWebshopImages WHERE Artikelnummer='" & SqlText(Artikel) & "' AND AuspraegungID=0 AND Mandant = " & _Mandant.Id
                    Else
                        strSQL = "DELETE FROM jaldetoWebshopImages WHERE Titel='' AND Artikelnummer='" & SqlText(Artikel) & "' AND AuspraegungID=0 AND Mandant = " & _Mandant.Id
                    End If
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
                End If
                For i = 0 To fi.Length - 1
                    If fi(i).Extension = ".jpg" Or fi(i).Extension = ".jpeg" Or fi(i).Extension = ".JPG" Or fi(i).Extension = ".JPEG" Or fi(i).Extension = ".png" Or fi(i).Extension = ".PNG" Then
                        ' BildVorhanden checks the article number and the full path, and files
                        ' already recorded are skipped. This keeps the titled rows, which survive
                        ' the delete when deleteMode is not 1, from being added a second time.
                        If BildVorhanden(Artikel, Pfad & fi(i).Name) = False Then
                            iBilder = iBilder + 1
                            lngBildID = GetBildID()
                            ' The row's article number comes from the file name, while the
                            ' position is computed for the Artikel argument. The two agree as long
                            ' as the file name starts with Artikel followed by the separator or a
                            ' dot.
                            Bildeintrag(WebshopID, BildnameErmitteln(fi(i).Name), _Mandant.Id, 0, Pfad & fi(i).Name, getTitle(BildnameErmitteln(fi(i).Name)), BildpositionErmitteln(fi(i).Name, WebshopID, Artikel), lngBildID)
                        End If
                    End If
                Next i
            Catch ex As Exception
                BilderAuslesenEinzeln = False
                Exit Function
            End Try
            BilderAuslesenEinzeln = True
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Fehler")
            BilderAuslesenEinzeln = False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when an image row with this article number and full path exists for the
    ''' Mandant. A failing lookup also returns True, so the caller skips that file instead of adding
    ''' it.
    ''' </summary>
    Public Function BildVorhanden(ByVal sArtikelnummer As String, ByVal sBild As String)
        Dim dg As GenericDataLookup
        Dim oGenericConnection As IGenericConnection
        oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        dg = New GenericDataLookup(oGenericConnection)
        Try
            If ConversionHelper.ToString(dg.GetString("Artikelnummer", "jaldetoWebshopImages", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "' AND Bild='" & SqlText(sBild) & "'")) = "" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Performs the same test against jaldetoWebshopDownloads and its PDF column, and also answers
    ''' True when the lookup throws.
    ''' </summary>
    Public Function PDFVorhanden(ByVal sArtikelnummer As String, ByVal sPDF As String)
        Dim dg As GenericDataLookup
        Dim oGenericConnection As IGenericConnection
        oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        dg = New GenericDataLookup(oGenericConnection)
        Try
            If ConversionHelper.ToString(dg.GetString("Artikelnummer", "jaldetoWebshopDownloads", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "' AND PDF='" & SqlText(sPDF) & "'")) = "" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Returns the article's USER_WebshopName, or its Bezeichnung1 when that is empty.
    ''' </summary>
    Public Function getTitle(ByVal sArtikelnummer As String) As String
        Dim dg As GenericDataLookup
        Dim oGenericConnection As IGenericConnection

        oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        dg = New GenericDataLookup(oGenericConnection)

        getTitle = ConversionHelper.ToString(dg.GetString("USER_WebshopName", "KHKArtikel", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "'"))
        If getTitle = "" Then
            getTitle = ConversionHelper.ToString(dg.GetString("Bezeichnung1", "KHKArtikel", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "'"))
        End If
    End Function
    ''' <summary>
    ''' Reassigns the PDF downloads of one webshop from a directory, after asking the user whether
    ''' to remove all assignments or only untitled ones. Each .pdf or .PDF file whose name part
    ''' before the separator is an existing article number gets a row, unless a row with the same
    ''' full path is already stored. Afterwards every article of the webshop is flagged as updated.
    ''' This happens only on success or after an error caught by the outermost handler; the inner
    ''' handlers leave through Exit Function and skip the flagging.
    ''' </summary>
    Public Function PDFAuslesen(ByVal Mandant As Sagede.OfficeLine.Interop80.Mandant, ByVal Pfad As String, ByVal WebshopID As Integer) As Boolean
        Try
            Dim dirInfo As New IO.DirectoryInfo(Pfad)
            Dim dirFiles As IO.FileInfo() = dirInfo.GetFiles()
            Dim iDownloads As Integer = 0
            Dim lngPDFID As Long = 0
            Dim strSQL As String
            Dim sArtikelnummer As String
            Dim oGenericConnection As IGenericConnection
            Dim sArtikel As String = ""
            Dim Title As String
            Dim pdfR As PdfReader
            Dim i As Integer = 0
            _Mandant = Mandant.GetRealObject
            oGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
            Dim dg As GenericDataLookup
            dg = New GenericDataLookup(oGenericConnection)

            Try

                ' Yes removes every download row of this Mandant and webshop. No, the default
                ' button, removes only rows with an empty Titel; the kept rows then stop their
                ' files from being added again by the path check below.
                Select Case MsgBox("Möchten Sie alle Zuordnungen neu setzen?" & vbCrLf & vbCrLf & "Andernfalls bleiben alle Zuordnungen mit Titel bestehen.", MsgBoxStyle.Exclamation Or vbQuestion Or vbYesNo Or MsgBoxStyle.DefaultButton2, "Aktualisierung PDF-Zuordnungen")
                    Case MsgBoxResult.Yes
                        strSQL = "DELETE FROM jaldetoWebshopDownloads WHERE Mandant = " & _Mandant.Id & " AND WebshopID = " & WebshopID
                    Case MsgBoxResult.No
                        strSQL = "DELETE FROM jaldetoWebshopDownloads WHERE Titel='' AND Mandant = " & _Mandant.Id & " AND WebshopID = " & WebshopID
                End Select
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)

                Try
                    For i = 0 To dirFiles.Length - 1
                        If dirFiles(i).Extension = ".pdf" Or dirFiles(i).Extension = ".PDF" Then
                            iDownloads = iDownloads + 1
                            ' A PDF ID is drawn for each PDF file, including files skipped
                            ' afterwards. Nothing is written for those, so the next call returns
                            ' the same number again.
                            lngPDFID = GetPDFID()
                            ' The article number comes from the file name via PDFnameErmitteln and
                            ' must exist in KHKArtikel for this Mandant; files without a matching
                            ' article are ignored.
                            sArtikel = dg.GetString("Artikelnummer", "KHKArtikel", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(PDFnameErmitteln(dirFiles(i).Name)) & "'")
                            If sArtikel <> "" Then
                                Dim sPath As String = dg.GetString("PDF", "jaldetoWebshopDownloads", "Mandant=" & _Mandant.Id & " AND PDF='" & SqlText(Pfad & dirFiles(i).Name) & "'")
                                If sPath = "" Then 'Nur übernehmen, wenn noch nicht vorhanden.
                                    If _Mandant.PropertyManager.GetValue(71142) = 0 Then 'Dies ist der ursprüngliche Fall, wenn der Dateiname gleich dem Titel in Shopware ist.
                                        Call PDFeintrag(WebshopID, PDFnameErmitteln(dirFiles(i).Name), _Mandant.Id, 0, Pfad & dirFiles(i).Name, "", PDFpositionErmitteln(dirFiles(i).Name, WebshopID, PDFnameErmitteln(dirFiles(i).Name)), lngPDFID)
                                    Else
                                        ' Here the title is read from the PDF's document
                                        ' information through iTextSharp; for a file without a
                                        ' Title entry, the Hashtable lookup yields Nothing.
                                        pdfR = New PdfReader(dirFiles(i).FullName)
                                        Dim ht As New System.Collections.Hashtable(CType(pdfR.Info, System.Collections.IDictionary))
                                        Title = ht.Item("Title")
                                        Call PDFeintrag(WebshopID, PDFnameErmitteln(dirFiles(i).Name), _Mandant.Id, 0, Pfad & dirFiles(i).Name, Title, PDFpositionErmitteln(dirFiles(i).Name, WebshopID, PDFnameErmitteln(dirFiles(i).Name)), lngPDFID)
                                    End If
                                End If
                            End If
                        End If
                    Next i
                Catch ex As Exception
                    ' The message names the article and the file being processed when the error
                    ' happened. The function then returns without setting its result, which for a
                    ' Boolean function means False, and without flagging the articles.
                    MsgBox("Artikel: " & sArtikel & vbCrLf & "PDF: " & dirFiles(i).FullName & vbCrLf & ex.Message, MsgBoxStyle.Exclamation + vbOKOnly, "Fehler")
                    Exit Function
                End Try

            Catch ex As Exception
                PDFAuslesen = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + vbOKOnly, "Fehler")
                Exit Function
            End Try
            PDFAuslesen = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + vbOKOnly, "Fehler")
            PDFAuslesen = False
        End Try

        SetArticleUpdatedAlle(WebshopID)
    End Function
    ''' <summary>
    ''' Returns the highest PDFID in the whole download table, across all Mandants and webshops,
    ''' plus one. The numbers stay distinct only as long as each new row is written before the next
    ''' call, as PDFAuslesen does.
    ''' </summary>
    Private Function GetPDFID() As Long
        Dim strSQL As String
        strSQL = "SELECT Max(PDFID) AS Max FROM jaldetoWebshopDownloads"
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        If Not (pubRS.EOF) Then
            GetPDFID = ConversionHelper.ToInt32(pubRS.Item("Max")) + 1
        Else
            GetPDFID = 1
        End If
        pubRS.Close()
    End Function
    ''' <summary>
    ''' Same rule for BildID in jaldetoWebshopImages, which BilderAuslesen and BilderAuslesenEinzeln
    ''' rely on by inserting each row before drawing the next ID.
    ''' </summary>
    Private Function GetBildID() As Long
        Dim strSQL As String
        strSQL = "SELECT Max(BildID) AS Max FROM jaldetoWebshopImages"
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        If Not (pubRS.EOF) Then
            GetBildID = ConversionHelper.ToInt32(pubRS.Item("Max")) + 1
        Else
            GetBildID = 1
        End If
        pubRS.Close()
    End Function
    ''' <summary>
    ''' Gets the article number from a file name: the text before the first separator or, when the
    ''' name has no separator, the text before the last dot. With "_" as separator, "4711_2.jpg" and
    ''' "4711.jpg" both give "4711"; with "." the first dot decides, so "4711.2.jpg" also gives
    ''' "4711". An article number that contains the separator itself is cut at its first occurrence.
    ''' </summary>
    Public Function BildnameErmitteln(ByVal Bild As String) As String
        Dim iPos As Integer
        iPos = InStr(Bild, TrennzeichenErmitteln, CompareMethod.Text)
        If iPos <> 0 Then
            BildnameErmitteln = Mid(Bild, 1, iPos - 1)
        Else
            'kein Trennzeichen im Dateinamen vorhanden, = einziges Bild
            iPos = InStrRev(Bild, ".", -1, CompareMethod.Binary)
            BildnameErmitteln = Mid(Bild, 1, iPos - 1)
        End If
    End Function
    ''' <summary>
    ''' Same rule for PDF file names; for example, "4711_info.pdf" with separator "_" gives "4711".
    ''' </summary>
    Public Function PDFnameErmitteln(ByVal PDF As String) As String
        Dim iPos As Integer
        iPos = InStr(PDF, TrennzeichenErmitteln, CompareMethod.Text)
        If iPos <> 0 Then
            PDFnameErmitteln = Mid(PDF, 1, iPos - 1)
        Else
            'kein Trennzeichen im Dateinamen vorhanden, = einziges PDF
            iPos = InStrRev(PDF, ".", -1, CompareMethod.Binary)
            PDFnameErmitteln = Mid(PDF, 1, iPos - 1)
        End If
    End Function
    ''' <summary>
    ''' Decides the position of a new image of the article. A file with a numeric part after the
    ''' separator goes after the current highest position. Any other file becomes position 1, and
    ''' the existing images move back.
    ''' </summary>
    Public Function BildpositionErmitteln(ByVal Bild As String, Optional ByVal WebshopID As Integer = 0, Optional ByVal Artikelnummer As String = "") As Long
        Dim iPos, iPos2, iLaenge As Integer
        Try
            ' The text between the separator (or the first dot) and the next dot only decides
            ' whether the file is appended; its value is never used as the position. With "_",
            ' "4711_2.jpg" gives iPos=5, iPos2=7, iLaenge=1 and "2" parses, so the position becomes
            ' MaxBildPosition+1. "4711.jpg" gives iPos2=0 and iLaenge=-6, so Mid throws and the catch runs.
            iPos = InStr(Bild, TrennzeichenErmitteln, CompareMethod.Text)
            If iPos = 0 Then
                iPos = InStr(Bild, ".", CompareMethod.Text)
            End If
            iPos2 = InStr(iPos + 1, Bild, ".", CompareMethod.Text)
            iLaenge = iPos2 - iPos - 1
            If CLng(Mid(Bild, iPos + 1, iLaenge)) + 1 Then
                BildpositionErmitteln = MaxBildPosition(Artikelnummer, WebshopID) + 1
            End If
        Catch ex As Exception
            ' Before position 1 is returned, each existing image of the article in this webshop
            ' moves up by one. Rows are walked from the highest position down: with positions 1, 2
            ' and 3, the row at 3 moves to 4 before the row at 2 moves to 3. Walking upward, the
            ' update for Position=2 would also catch the row just moved there from 1.
            BildpositionErmitteln = 1
            Dim strSQL As String
            strSQL = "SELECT * FROM jaldetoWebshopImages WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & " AND Mandant=" & _Mandant.Id & " ORDER BY Position DESC"
            Dim pubRS As IGenericRecordset
            pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
            pubRS.Open(strSQL, False)
            Do Until pubRS.EOF
                strSQL = "UPDATE jaldetoWebshopImages SET Position=" & pubRS.Item("Position") + 1 & " WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & " AND Mandant=" & _Mandant.Id & " AND Position=" & pubRS.Item("Position") & ""
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
                pubRS.MoveNext()
            Loop
            pubRS.Close()
        End Try
    End Function
    ''' <summary>
    ''' Highest stored position of the article's images in one webshop of the current Mandant;
    ''' BildpositionErmitteln adds one to place a new image last.
    ''' </summary>
    Public Function MaxBildPosition(ByVal Artikelnummer As String, ByVal WebshopID As Integer) As Integer
        Dim strSQL As String
        strSQL = "SELECT Max(Position) AS Max FROM jaldetoWebshopImages WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & ""
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        If Not (pubRS.EOF) Then
            MaxBildPosition = ConversionHelper.ToInt32(pubRS.Item("Max"))
        Else
            MaxBildPosition = 0
        End If
        pubRS.Close()
    End Function
    ''' <summary>
    ''' Applies the same position rule as BildpositionErmitteln to jaldetoWebshopDownloads. A
    ''' numeric part after the separator appends the PDF after MaxPDFPosition. Anything else makes
    ''' it position 1 and moves each existing download of the article up by one, highest position
    ''' first.
    ''' </summary>
    Public Function PDFpositionErmitteln(ByVal PDF As String, Optional ByVal WebshopID As Integer = 0, Optional ByVal Artikelnummer As String = "") As Long
        Dim iPos, iPos2, iLaenge As Integer
        Try
            iPos = InStr(PDF, TrennzeichenErmitteln, CompareMethod.Text)
            If iPos = 0 Then
                iPos = InStr(PDF, ".", CompareMethod.Text)
            End If
            iPos2 = InStr(iPos + 1, PDF, ".", CompareMethod.Text)
            iLaenge = iPos2 - iPos - 1
            If CLng(Mid(PDF, iPos + 1, iLaenge)) + 1 Then
                PDFpositionErmitteln = MaxPDFPosition(Artikelnummer, WebshopID) + 1
            End If
        Catch ex As Exception
            PDFpositionErmitteln = 1
            Dim strSQL As String
            strSQL = "SELECT * FROM jaldetoWebshopDownloads WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & " AND Mandant=" & _Mandant.Id & " ORDER BY Position DESC"
            Dim pubRS As IGenericRecordset
            pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
            pubRS.Open(strSQL, False)
            Do Until pubRS.EOF
                strSQL = "UPDATE jaldetoWebshopDownloads SET Position=" & pubRS.Item("Position") + 1 & " WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & " AND Mandant=" & _Mandant.Id & " AND Position=" & pubRS.Item("Position") & ""
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
                pubRS.MoveNext()
            Loop
            pubRS.Close()
        End Try
    End Function
    ''' <summary>
    ''' Highest stored download position of the article in one webshop of the current Mandant, the
    ''' base for appending in PDFpositionErmitteln.
    ''' </summary>
    Public Function MaxPDFPosition(ByVal Artikelnummer As String, ByVal WebshopID As Integer) As Integer
        Dim strSQL As String
        strSQL = "SELECT Max(Position) AS Max FROM jaldetoWebshopDownloads WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & ""
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        If Not (pubRS.EOF) Then
            MaxPDFPosition = ConversionHelper.ToInt32(pubRS.Item("Max"))
        Else
            MaxPDFPosition = 0
        End If
        pubRS.Close()
    End Function
    ''' <summary>
    ''' Inserts one image row through an empty recordset. Any exception while the row is filled or
    ''' updated is swallowed, so the callers get no sign of whether the row was written.
    ''' </summary>
    Public Sub Bildeintrag(ByVal WebshopID As Long, ByVal Artikel As String, ByVal MandantID As Integer, ByVal AuspraegungID As Long, ByVal BildPfad As String, ByVal Titel As String, ByVal Position As Long, ByVal BildID As Long)
        Dim strSQL As String
        strSQL = "SELECT * FROM jaldetoWebshopImages WHERE 1=2"
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        Try
            pubRS.AddNew()
            pubRS.Item("WebshopID") = WebshopID
            If checkArtikel(Artikel) = False Then
                pubRS.Close()
                Exit Sub
            End If
            pubRS.Item("Artikelnummer") = Artikel
            pubRS.Item("Mandant") = MandantID
            pubRS.Item("AuspraegungID") = AuspraegungID
            pubRS.Item("BildID") = BildID
            pubRS.Item("Bild") = BildPfad
            pubRS.Item("Titel") = Titel
            pubRS.Item("Position") = Position
            pubRS.Update()
        Catch ex As Exception
            pubRS.Dispose()
            Exit Sub
        End Try
        pubRS.Dispose()
    End Sub
    ''' <summary>
    ''' Inserts one download row the same way as Bildeintrag, without the article check; exceptions
    ''' are swallowed and leave no row.
    ''' </summary>
    Public Sub PDFeintrag(ByVal WebshopID As Long, ByVal Artikel As String, ByVal MandantID As Integer, ByVal AuspraegungID As Long, ByVal PDFPfad As String, ByVal Titel As String, ByVal Position As Long, ByVal PDFID As Long)
        Dim strSQL As String
        strSQL = "SELECT * FROM jaldetoWebshopDownloads WHERE 1=2"
        Dim pubRS As IGenericRecordset
        pubRS = New GenericRecordset(CType(_Mandant.MainDevice, IGenericDevice))
        pubRS.Open(strSQL, False)
        Try
            pubRS.AddNew()
            pubRS.Item("WebshopID") = WebshopID
            pubRS.Item("Artikelnummer") = Artikel
            pubRS.Item("Mandant") = MandantID
            pubRS.Item("AuspraegungID") = AuspraegungID
            pubRS.Item("PDFID") = PDFID
            pubRS.Item("PDF") = PDFPfad
            pubRS.Item("Titel") = Titel
            pubRS.Item("Position") = Position
            pubRS.Update()
        Catch ex As Exception
            pubRS.Dispose()
            Exit Sub
        End Try
        pubRS.Dispose()
    End Sub
#End Region

#Region "Private Funktionen"
    ''' <summary>
    ''' Maps Mandant property 71095 to the separator between article number and suffix in file
    ''' names: -1 gives "_", 1 gives "#", 2 gives "-", and 0 or any other value gives ".". The
    ''' property is read again on every call.
    ''' </summary>
    Private Function TrennzeichenErmitteln() As String
        Select Case CInt(_Mandant.PropertyManager.GetValue(71095))
            Case -1
                TrennzeichenErmitteln = "_"
            Case 0
                TrennzeichenErmitteln = "."
            Case 1
                TrennzeichenErmitteln = "#"
            Case 2
                TrennzeichenErmitteln = "-"
            Case Else
                TrennzeichenErmitteln = "."
        End Select
    End Function
    Private Function checkArtikel(ByVal Artikel As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Sets Updated to -1 on each article row of the Mandant and webshop once the PDF import has
    ''' changed their downloads.
    ''' </summary>
    Private Sub SetArticleUpdatedAlle(ByVal WebshopID As Integer)
        Dim strSQL As String
        strSQL = "UPDATE jaldetoWebshopArtikel SET Updated=-1 WHERE Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & ""

        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(strSQL)
    End Sub
    ''' <summary>
    ''' Doubles each single quote so that a value can sit inside a quoted SQL literal; for example,
    ''' 12'3 becomes 12''3. The quoted text values in this class's SQL pass through it.
    ''' </summary>
    Private Function SqlText(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function

#End Region

End Class
