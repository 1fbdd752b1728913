' Creates customer master data in the Office Line database from webshop data, and registers image
' and PDF files from a folder against articles. For customers it copies an address and a
' Kontokorrent account from template customers and overrides their fields with shop values; it can
' also add a contact person, bank connections and a link between the account and the shop customer
' id. For files, it derives the article number and a display position from each file name, then
' inserts rows into the webshop image and download tables. All methods share the Shared fields:
' _Mandant must be set before any database call, and the results _AdressID, _Kto and _ASPID are
' left there for the caller to read. The expected order is CreateAdresse, then CreateKontokorrent
' with the new address id, then the bank, contact and mapping calls.
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Data.Entities
Imports Sagede.OfficeLine.Data.Entities.Main
Imports Sagede.OfficeLine.Interop71
Imports Sagede.OfficeLine.Interop
Imports Sagede.Core.Tools
Imports System.IO
Imports iTextSharp.text.pdf
Imports System.Math
Imports System


Public Class ShopwareFunctions
    ''' <summary>
    ''' Shared, so every instance and every call in the process works on the same Mandant. Most
    ''' methods use it without a Nothing check, so it must be set first, by InitMandant,
    ''' InitMandantNET or one of the methods that take a Mandant argument.
    ''' </summary>
    Public Shared _Mandant As Sagede.OfficeLine.Engine.Mandant
    ''' <summary>
    ''' Written only after CreateAdresse saves successfully. A failed call leaves the previous value
    ''' in place, so a caller must check the Boolean result before reading it.
    ''' </summary>
    Public Shared _AdressID As Integer
    ''' <summary>
    ''' Set to K.Kto after CreateKontokorrent saves, and reset to "" when that save fails.
    ''' </summary>
    Public Shared _Kto As String
    ''' <summary>
    ''' Receives the number of the contact person that CreateAnsprechpartner last saved; a failed
    ''' save leaves it unchanged.
    ''' </summary>
    Public Shared _ASPID As Integer
    ''' <summary>
    ''' The property reads and writes the Shared field, so a value set through one instance is
    ''' visible through all instances.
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
    ''' Testmethode für Anbindung
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function jaldetoTest() As String
        ' Returns a fixed string so a COM client can check that the component loads and can be
        ' called.
        Return "Test ShopwareFunctions"
    End Function
    ''' <summary>
    ''' Mandanteninstanz initialisieren
    ''' </summary>
    ''' <param name="Mandant"></param>
    ''' <remarks></remarks>
    Public Sub InitMandant(ByVal Mandant As OLSysIInterop71.Mandant)
        ' Takes effect only while no Mandant is set, so later calls are ignored. GetRealObject
        ' unwraps the interop wrapper into the engine Mandant that the rest of the class uses.
        ' CreateAdresse and the folder readers still overwrite _Mandant unconditionally.
        If _Mandant Is Nothing Then _Mandant = DirectCast(Mandant, Sagede.OfficeLine.Interop71.Mandant).GetRealObject

    End Sub
    Public Sub InitMandantNET(ByVal Mandant As Sagede.OfficeLine.Engine.Mandant)
        ' The .NET counterpart of InitMandant, with the same rule that the first Mandant set
        ' stays.
        If _Mandant Is Nothing Then _Mandant = Mandant

    End Sub


    ''' <summary>
    ''' Legt eine neue Adresse an
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function CreateAdresse(ByVal Mandant As Sagede.OfficeLine.Interop71.Mandant, ByVal Matchcode As String, ByVal Anrede As String, ByVal Name1 As String, ByVal Name2 As String, ByVal LieferStrasse As String, ByVal LieferLand As String, ByVal LieferOrt As String, ByVal LieferPLZ As String, ByVal Telefon As String, ByVal Telefax As String, ByVal Email As String, ByVal Vorlagekunde As String, ByVal ShopCustomerNumber As String, ByVal bFirma As Boolean, ByVal sMemo As String) As Boolean
        ' Builds the new address by loading the template customer's address and copying its
        ' classification, language and user fields. Name, contact and delivery data come from the
        ' shop, and the postal address fields are left empty. Only after a successful save is the
        ' new address number published in _AdressID.
        Dim eAdapter As IEntityAdapter
        Dim Vorlage As New AdressenItem
        Dim Adresse As AdressenItem
        Dim VorlageAdresse As Integer
        ' Unlike InitMandant, this call always replaces the shared Mandant with the one passed in,
        ' so every later call uses this Mandant.
        _Mandant = Mandant.GetRealObject
        With _Mandant.MainDevice
            Dim connection As IGenericConnection
            connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
            Dim lookup As New GenericDataLookup(connection)

            ' Vorlagekunde is an account number (Kto) and not an address number. This lookup turns
            ' it into the address number of that account, and that address supplies the defaults
            ' copied below.
            VorlageAdresse = lookup.GetInt32("Adresse", "KHKKontokorrent", "Mandant =" & _Mandant.Id & " AND Kto ='" & SqlText(Vorlagekunde) & "'")
            eAdapter = .Entities.Adapter
            Vorlage = .Entities.Adressen.GetItem(VorlageAdresse, _Mandant.Id)
            Adresse = .Entities.Adressen.CreateItem
            Adresse.A1Besteuerung = Vorlage.A1Besteuerung
            Adresse.Abladestelle = Vorlage.Abladestelle
            Adresse.Aktiv = Vorlage.Aktiv
            Adresse.Anrede = Anrede
            ' Companies get the generic greeting. Persons get a personal one only for Anrede
            ' "Herr" or "Frau", with Name1 used as the surname: Anrede "Frau" and Name1 "Meier"
            ' give "Sehr geehrte Frau Meier". Any other Anrede leaves Ansprache as CreateItem
            ' initialised it.
            If bFirma = True Then
                Adresse.Ansprache = "Sehr geehrte Damen und Herren"
            Else
                If Anrede = "Herr" Then
                    Adresse.Ansprache = "Sehr geehrter Herr " & Name1
                ElseIf Anrede = "Frau" Then
                    Adresse.Ansprache = "Sehr geehrte Frau " & Name1
                End If


            End If
            ' Ansprache is cut back to the generic greeting when it is longer than 50 characters.
            ' "Sehr geehrte Frau " is 18 characters long, so a Name1 of 33 characters or more
            ' triggers this. With "Herr" the prefix is 19 characters, so the limit is 32
            ' characters.
            If Len(Adresse.Ansprache) > 50 Then Adresse.Ansprache = "Sehr geehrte Damen und Herren"
            Adresse.Auswertungskennzeichen = Vorlage.Auswertungskennzeichen
            Adresse.EMail = Email
            Adresse.Erstkontakt = Now
            Adresse.Gruppe = Vorlage.Gruppe
            Adresse.Homepage = Vorlage.Homepage
            Adresse.Kategorie = Vorlage.Kategorie
            ' The shop sends a country name. ErmittleLand turns it into a code and falls back to
            ' "DE", so LieferLand is never left empty.
            Adresse.LieferLand = ErmittleLand(LieferLand)
            Adresse.LieferOrt = LieferOrt
            Adresse.LieferPLZ = LieferPLZ
            Adresse.LieferStrasse = LieferStrasse
            Adresse.LieferZusatz = ""
            Adresse.Mandant = _Mandant.Id
            Adresse.Matchcode = Matchcode
            ' The template memo is always kept. The shop memo is added on a new line only when it
            ' is not empty.
            If sMemo = "" Then
                Adresse.Memo = Vorlage.Memo
            Else
                Adresse.Memo = Vorlage.Memo & vbCrLf & sMemo
            End If


            ' The shop delivers a single address, which is stored as the delivery address. Mobile,
            ' postal address and reference fields are explicitly blanked instead of being
            ' inherited from the template.
            Adresse.Mobilfunk = ""
            Adresse.Name1 = Name1
            Adresse.Name2 = Name2
            Adresse.PostLand = ""
            Adresse.PostOrt = ""
            Adresse.PostPLZ = ""
            Adresse.PostStrasse = ""
            Adresse.PostZusatz = ""
            Adresse.Referenz = ""
            Adresse.Sprache = Vorlage.Sprache
            Adresse.Telefax = Telefax
            Adresse.Telefon = Telefon
            Adresse.Werkschluessel = Vorlage.Werkschluessel
            ' Every user-defined field registered for class 'Adresse' in USysClassFields is copied
            ' from the template. A newly added user field is therefore carried over without any
            ' change to this code.
            Dim sSQLString As String = "SELECT Field FROM USysClassFields WHERE Class='Adresse'"
            Dim lAdressen As New GenericRecordset(_Mandant.MainDevice)
            lAdressen.Open(sSQLString, False)
            Do While lAdressen.EOF = False
                Adresse.UserDefinedFields(ConversionHelper.ToString(lAdressen("Field"))).Value = Vorlage.UserDefinedFields(ConversionHelper.ToString(lAdressen("Field"))).Value
                lAdressen.MoveNext()
            Loop
            lAdressen.Close()
            lAdressen = Nothing
            ' Records whether Save succeeded. The handler then knows whether an address exists
            ' that must be removed again, which is the case when the UPDATE failed, or whether
            ' nothing was stored, which is the case when Save failed.
            Dim bGespeichert As Boolean = False
            Try
                Adresse.Save()
                bGespeichert = True
                ' Runs after Save because the UPDATE uses the key of the stored address. If it
                ' throws, the saved address is deleted again and the method returns False.
                If _Mandant.PropertyManager.GetValue(71088) < 0 Then
                    Dim sSQLKopfdatentext As String

                    ' Writes the shop customer number straight into the address's user column with
                    ' SQL. It uses Adresse.Adresse, which is only known after Save.
                    sSQLKopfdatentext = "UPDATE KHKAdressen SET USER__jaldetoShopCustomerNumber = '" & SqlText(ShopCustomerNumber) & "' WHERE Adresse =" & Adresse.Adresse & " AND Mandant =" & _Mandant.Id
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLKopfdatentext)
                End If
            Catch ex As Exception
                ' Any error from the delete is swallowed, so the method still reports False, and
                ' _AdressID is not updated.
                If bGespeichert Then
                    Try
                        Adresse.Delete()
                    Catch ex2 As Exception

                    End Try
                End If
                Return False
            End Try
            ' Published for the caller, who passes it on as the Adresse argument of
            ' CreateKontokorrent, SetSEPA, CreateAnsprechpartner and the other methods.
            _AdressID = Adresse.Adresse

            Return True

        End With
    End Function
    ''' <summary>
    ''' Adds an IBAN/BIC bank connection to an address and makes it the only default for payment and
    ''' direct debit. It first clears the default flags of all existing rows, then inserts the new
    ''' row with both defaults set to -1. It depends on _Mandant being set.
    ''' </summary>
    Public Sub SetSEPA(ByVal Adresse As Integer, ByVal IBAN As String, ByVal BIC As String, ByVal Bankname As String)
        Dim BankverbindungID As Integer

        ' The flags are cleared before the insert so that, afterwards, the new row is the only
        ' default row of the address.
        Dim sSQLstring As String = "UPDATE KHKBankverbindungenD SET ZahlungStandard = 0, LastschriftStandard = 0 WHERE Adresse = '" & Adresse & "'"
        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLstring)
        ' The condition 1=2 never matches, so this opens an empty recordset that still carries the
        ' table schema, and AddNew can append one row to it. The same pattern is used for every
        ' insert in this class.
        sSQLstring = "SELECT * FROM KHKBankverbindungenD WHERE 1=2"
        Dim kontokorrentExt As New GenericRecordset(_Mandant.MainDevice)
        kontokorrentExt.Open(sSQLstring, False)
        kontokorrentExt.AddNew()
        ' GetTan draws the next key for this table and Mandant. The key is kept in
        ' BankverbindungID so the mandate step can refer to the new row.
        kontokorrentExt("ID") = _Mandant.MainDevice.GetTan("KHKBankverbindungenD", _Mandant.Id)
        BankverbindungID = CInt(kontokorrentExt("ID"))

        kontokorrentExt("Mandant") = _Mandant.Id
        kontokorrentExt("Adresse") = Adresse
        kontokorrentExt("Zahlung") = -1
        kontokorrentExt("Lastschrift") = -1
        kontokorrentExt("Attribut") = 1
        ' The match code is built from the inputs, for example BIC "ABCDEFGH" and IBAN "DE00123"
        ' give "BIC ABCDEFGH IBAN DE00123".
        kontokorrentExt("Matchcode") = "BIC " & BIC & " IBAN " & IBAN
        kontokorrentExt("IBAN") = IBAN
        kontokorrentExt("Swift") = BIC
        kontokorrentExt("Institut") = Bankname
        kontokorrentExt("Lastschriftkennzeichen") = "05"
        kontokorrentExt("ZahlungStandard") = -1
        kontokorrentExt("LastschriftStandard") = -1
        kontokorrentExt.Update()
        kontokorrentExt.Dispose()
        ' ToInt32(...) = True compares the number with True converted to an Integer, which is -1.
        ' Only a stored value of -1 passes; a value of 1 does not. The same rule applies to every
        ' "= True" check on a property in this class.
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71140)) = True Then CreateMandat(Adresse, BankverbindungID)
    End Sub
    ''' <summary>
    ''' Makes an existing IBAN/BIC connection the default. It first clears the flags of all rows of
    ''' the address, then sets both flags on the first row whose IBAN, BIC and bank name all match.
    ''' If no row matches, the address is left without any default connection.
    ''' </summary>
    Public Sub SetSEPAStandard(ByVal Adresse As Integer, ByVal IBAN As String, ByVal BIC As String, ByVal Bankname As String)
        Dim sSQLstring As String = "UPDATE KHKBankverbindungenD SET ZahlungStandard = 0, LastschriftStandard = 0 WHERE Adresse = '" & Adresse & "'"
        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLstring)
        sSQLstring = "SELECT * FROM KHKBankverbindungenD WHERE Adresse = '" & Adresse & "' AND IBAN = '" & SqlText(IBAN) & "' AND Swift = '" & SqlText(BIC) & "' AND Institut = '" & SqlText(Bankname) & "'"
        Dim kontokorrentExt As New GenericRecordset(_Mandant.MainDevice)
        kontokorrentExt.Open(sSQLstring, False)
        If kontokorrentExt.EOF = False Then

            kontokorrentExt("ZahlungStandard") = -1
            kontokorrentExt("LastschriftStandard") = -1
            kontokorrentExt.Update()
        End If
        kontokorrentExt.Close()
        kontokorrentExt = Nothing
    End Sub
    ''' <summary>
    ''' The same as SetSEPAStandard, but the row is matched by account number, bank code (BLZ) and
    ''' bank name instead of IBAN and BIC.
    ''' </summary>
    Public Sub SetLastschriftStandard(ByVal Adresse As Integer, ByVal Konto As String, ByVal BLZ As String, ByVal Bankname As String)
        Dim sSQLstring As String = "UPDATE KHKBankverbindungenD SET ZahlungStandard = 0, LastschriftStandard = 0 WHERE Adresse = '" & Adresse & "'"
        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLstring)
        sSQLstring = "SELECT * FROM KHKBankverbindungenD WHERE Adresse = '" & Adresse & "' AND Konto = '" & SqlText(Konto) & "' AND BLZ = '" & SqlText(BLZ) & "' AND Institut = '" & SqlText(Bankname) & "'"
        Dim kontokorrentExt As New GenericRecordset(_Mandant.MainDevice)
        kontokorrentExt.Open(sSQLstring, False)
        If kontokorrentExt.EOF = False Then

            kontokorrentExt("ZahlungStandard") = -1
            kontokorrentExt("LastschriftStandard") = -1
            kontokorrentExt.Update()
        End If
        kontokorrentExt.Close()
        kontokorrentExt = Nothing
    End Sub
    Private Sub CreateMandat(ByVal iAdresse As Integer, ByVal iBankID As Integer)

    End Sub
    ''' <summary>
    ''' Legt eine Kontokorrentadresse an
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function CreateKontokorrent(ByVal Matchcode As String, ByVal Adresse As Integer, ByVal Kto As String, ByVal Vorlagekunde As String, ByVal UstID As String, ByVal sVersandtext As String, ByVal sZahlungsart As String) As Boolean
        ' Creates the account for an address that CreateAdresse has already made. This method
        ' takes no Mandant argument, so _Mandant must already be set. Every field is copied from
        ' the account of the template customer; match code, address, VAT id and Kto come from the
        ' caller. Delivery terms, shipping method and payment terms can be overridden from the
        ' mapping tables.
        Dim eAdapter As IEntityAdapter

        Dim Vorlage As New KontokorrentItem
        Dim K As New KontokorrentItem
        eAdapter = _Mandant.MainDevice.Entities.Adapter
        ' Vorlagekunde is used directly as the account key here, whereas CreateAdresse first turns
        ' it into an address number.
        Vorlage = _Mandant.MainDevice.Entities.Kontokorrent.GetItem(Vorlagekunde, _Mandant.Id)
        K = _Mandant.MainDevice.Entities.Kontokorrent.CreateItem
        K.ABCKlasse = Vorlage.ABCKlasse
        K.Adresse = Adresse
        K.Aktiv = Vorlage.Aktiv
        K.Auswertungskennzeichen = Vorlage.Auswertungskennzeichen
        K.Bebuchbarkeit = Vorlage.Bebuchbarkeit
        K.Besteuerung = Vorlage.Besteuerung
        K.DataNormLiefKuerzel = Vorlage.DataNormLiefKuerzel
        K.Erloescode = Vorlage.Erloescode
        K.EUDreiecksgeschaeft = Vorlage.EUDreiecksgeschaeft
        K.EULand = Vorlage.EULand
        K.EUUStID = UstID
        K.Formularvariante = Vorlage.Formularvariante
        K.GegenKto = Vorlage.GegenKto
        K.Geschaeftsart = Vorlage.Geschaeftsart
        K.Gruppe = Vorlage.Gruppe
        K.Inkassoart = Vorlage.Inkassoart
        K.IstGesperrt = Vorlage.IstGesperrt
        K.Kostenstelle = Vorlage.Kostenstelle
        K.Kostentraeger = Vorlage.Kostentraeger
        K.Kreditlimit = Vorlage.Kreditlimit
        K.KtoArt = Vorlage.KtoArt
        K.KtoTyp = Vorlage.KtoTyp
        K.Mandant = _Mandant.Id
        K.KundenSteuerNr = Vorlage.KundenSteuerNr
        K.LetzteMahnung = Vorlage.LetzteMahnung
        K.LetzterUmsatz = Vorlage.LetzterUmsatz
        K.Lieferbedingung = Vorlage.Lieferbedingung
        ' The override applies only when properties 71083 and 71148 both hold -1. The shop's
        ' payment method then selects a row in the payment mapping table. A non-empty
        ' Lieferbedingung from that row replaces the template's value; an empty result keeps it.
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71083)) = True Then
            If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71148)) = True Then
                Dim sLieferbedingung As String
                sLieferbedingung = fZahlungsabgleich("Lieferbedingung", sZahlungsart)
                If sLieferbedingung <> "" Then K.Lieferbedingung = sLieferbedingung
            End If
        End If

        K.Liefermoral = Vorlage.Liefermoral
        K.Mahnwesen = Vorlage.Mahnwesen
        K.Matchcode = Matchcode

        K.Nettobedingung = Vorlage.Nettobedingung
        K.Preiskennzeichen = Vorlage.Preiskennzeichen
        K.Preisliste = Vorlage.Preisliste
        K.Provisionsfaehig = Vorlage.Provisionsfaehig
        K.Rabattgruppe = Vorlage.Rabattgruppe
        K.Rabattliste = Vorlage.Rabattliste
        K.Rabattsatz = Vorlage.Rabattsatz
        K.Rechnungsempfaenger = Vorlage.Rechnungsempfaenger
        K.Rechnungskreis = Vorlage.Rechnungskreis
        K.Referenznummer = Vorlage.Referenznummer
        K.Sammelkto = Vorlage.Sammelkto
        K.Skontobedingung1 = Vorlage.Skontobedingung1
        K.Skontobedingung2 = Vorlage.Skontobedingung2
        K.Skontoprozent1 = Vorlage.Skontoprozent1
        K.Skontoprozent2 = Vorlage.Skontoprozent2
        K.Teillieferungen = Vorlage.Teillieferungen
        K.Tour = Vorlage.Tour
        K.TransferSchemaID = Vorlage.TransferSchemaID
        K.Verkehrszweig = Vorlage.Verkehrszweig
        K.Versand = Vorlage.Versand
        ' Versand can be overridden twice. The payment mapping runs first, then the shipping-text
        ' mapping, which needs properties 71342 and 71149. When both return a value, the
        ' shipping-text mapping wins because it is assigned last.
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71083)) = True Then
            If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71148)) = True Then
                Dim sVersand As String
                sVersand = fZahlungsabgleich("Versandart", sZahlungsart)
                If sVersand <> "" Then K.Versand = sVersand
            End If
        End If
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71342)) = True Then
            If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71149)) = True Then
                Dim sVersand As String
                sVersand = fVersandabgleich(sVersandtext)
                If sVersand <> "" Then K.Versand = sVersand
            End If
        End If
        K.Vertreter = Vorlage.Vertreter
        K.WKz = Vorlage.WKz
        K.Zahlungsavis = Vorlage.Zahlungsavis
        K.Zahlungskond = Vorlage.Zahlungskond
        ' The payment terms follow the same payment mapping rule: column ZKD replaces the
        ' template's Zahlungskond only when it is not empty.
        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71083)) = True Then
            If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71148)) = True Then
                Dim sZKD As String
                sZKD = fZahlungsabgleich("ZKD", sZahlungsart)
                If sZKD <> "" Then K.Zahlungskond = sZKD
            End If
        End If
        K.Zahlungsmoral = Vorlage.Zahlungsmoral
        K.Zahlungsverkehr = Vorlage.Zahlungsverkehr

        ' The account number is taken from the caller, so creating an account that already exists
        ' fails in Save and ends in the rollback below.
        K.Kto = Kto

        Try
            K.Save()
        Catch ex As Exception
            ' The address passed in is deleted so that a failed account does not leave an address
            ' without an account. Errors from that delete are swallowed. After False, _AdressID
            ' still holds the number of the deleted address and must not be reused.
            _Kto = ""
            Dim Adresse2 As New AdressenItem
            With _Mandant.MainDevice
                Dim connection As IGenericConnection
                connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
                Dim lookup As New GenericDataLookup(connection)

                eAdapter = .Entities.Adapter
                Adresse2 = .Entities.Adressen.GetItem(Adresse, _Mandant.Id)
                Try
                    Adresse2.Delete()
                Catch ex2 As Exception

                End Try
                Adresse2 = Nothing

            End With
            Return False
        End Try
        ' Read back from the saved item instead of the argument, so _Kto holds whatever value the
        ' entity finally stored.
        _Kto = K.Kto

        Return True
    End Function
    ''' <summary>
    ''' Reads column sFeld from the payment mapping row whose ZahlungsartWebshop equals the shop's
    ''' payment method. sFeld is put into the query as a column name, and the callers pass only
    ''' fixed names. Callers treat an empty result as "no mapping".
    ''' </summary>
    Private Function fZahlungsabgleich(ByVal sFeld As String, ByVal sZahlungsart As String) As String
        Dim connection As IGenericConnection
        connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)
        Return ConversionHelper.ToString(lookup.GetString(sFeld, "jaldetoWebshopZahlungsabgleich", "ZahlungsartWebshop='" & SqlText(sZahlungsart) & "'"))
    End Function
    ''' <summary>
    ''' Returns the Office Line shipping method mapped to the shop's shipping text; callers treat an
    ''' empty result as "no mapping".
    ''' </summary>
    Private Function fVersandabgleich(ByVal sVersandart As String) As String
        Dim connection As IGenericConnection
        connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)
        Return ConversionHelper.ToString(lookup.GetString("Versandart", "jaldetoWebshopVersandabgleich", "VersandartWebshop='" & SqlText(sVersandart) & "'"))
    End Function
    ''' <summary>
    ''' Anlegen eines Ansprechpartners
    ''' </summary>
    ''' <param name="Adresse"></param>
    ''' <param name="Ansprechpartner"></param>
    ''' <param name="Titel"></param>
    ''' <param name="Vorname"></param>
    ''' <param name="Nachname"></param>
    ''' <param name="Telefon"></param>
    ''' <param name="Telefax"></param>
    ''' <param name="Email"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function CreateAnsprechpartner(ByVal Adresse As Integer, ByVal Ansprechpartner As String, ByVal Titel As String, ByVal Vorname As String, ByVal Nachname As String, ByVal Telefon As String, ByVal Telefax As String, ByVal Email As String) As Boolean
        ' Creates a contact person for an address. Titel is stored in the Anrede field. The number
        ' assigned on save goes to _ASPID, and a failed save returns False with _ASPID unchanged.
        Dim eAdapter As IEntityAdapter
        eAdapter = _Mandant.MainDevice.Entities.Adapter
        Dim VorlageAP = _Mandant.MainDevice.Entities.Ansprechpartner.GetItem(12, _Mandant.Id)
        Dim A = _Mandant.MainDevice.Entities.Ansprechpartner.CreateItem
        A.Adresse = Adresse
        A.Ansprechpartner = Ansprechpartner
        A.EMail = Email
        A.Mandant = _Mandant.Id
        A.Nachname = Nachname
        A.Telefax = Telefax
        A.Telefon = Telefon
        A.Anrede = Titel
        A.Vorname = Vorname
        Try
            A.Save()
        Catch ex As Exception
            Return False
        End Try
        _ASPID = A.Nummer
        Return True
    End Function
    ''' <summary>
    ''' Translates a German country name from the shop into the country code stored on the address.
    ''' Names in the table are matched exactly as written. Codes are used as they appear here; for
    ''' example, Griechenland gives "EL".
    ''' </summary>
    Public Function ErmittleLand(ByVal Land As String) As String
        Dim sISO As String
        ' Names mapped to "" are handled like unknown names. For example, "Schweiz" returns "CH"
        ' at once, while "Japan" goes to the database lookup below.
        Select Case Land
            Case "Deutschland"
                sISO = "DE"
            Case "Arabische Emirate"
                sISO = ""
            Case "Australien"
                sISO = ""
            Case "Belgien"
                sISO = "BE"
            Case "Brasilien"
                sISO = ""
            Case "Bulgarien"
                sISO = "BG"
            Case "Dänemark"
                sISO = "DK"
            Case "Estland"
                sISO = "EE"
            Case "Finnland"
                sISO = "FI"
            Case "Frankreich"
                sISO = "FR"
            Case "Griechenland"
                sISO = "EL"
            Case "Großbritannien"
                sISO = "GB"
            Case "Irland"
                sISO = "IE"
            Case "Island"
                sISO = ""
            Case "Israel"
                sISO = ""
            Case "Italien"
                sISO = "IT"
            Case "Japan"
                sISO = ""
            Case "Kanada"
                sISO = ""
            Case "Kroatien"
                sISO = "HR"
            Case "Lettland"
                sISO = "LV"
            Case "Liechtenstein"
                sISO = ""
            Case "Litauen"
                sISO = "LT"
            Case "Luxemburg"
                sISO = "LU"
            Case "Luxembourg"
                sISO = "LU"
            Case "Malta"
                sISO = "MT"
            Case "Namibia"
                sISO = ""
            Case "Niederlande"
                sISO = "NL"
            Case "Norwegen"
                sISO = "NO"
            Case "Österreich"
                sISO = "AT"
            Case "Polen"
                sISO = "PL"
            Case "Portugal"
                sISO = "PT"
            Case "Rumänien"
                sISO = "RO"
            Case "Schweden"
                sISO = "SE"
            Case "Schweiz"
                sISO = "CH"
            Case "Slowakei"
                sISO = "SK"
            Case "Slowenien"
                sISO = "SI"
            Case "Spanien"
                sISO = "ES"
            Case "Tschechien"
                sISO = "CZ"
            Case "Tschechische Republik"
                sISO = "CZ"
            Case "Türkei"
                sISO = "TR"
            Case "Ungarn"
                sISO = "HU"
            Case "USA"
                sISO = ""
            Case Else
                sISO = ""
        End Select
        ' Names mapped to "" and unknown names are looked up in jaldetoWebshopLaender. If that
        ' also fails the result is "DE", so the method never returns an empty code.
        If sISO = "" Then
            Dim connection As IGenericConnection
            connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
            Dim lookup As New GenericDataLookup(connection)
            ' The lookup uses the shared Mandant, so this method also needs _Mandant to be set
            ' when the name is not in the table.
            sISO = ConversionHelper.ToString(lookup.GetString("ISO", "jaldetoWebshopLaender", "Land='" & SqlText(Land) & "'"))
            If sISO = "" Then sISO = "DE"
            Return sISO
        Else
            Return sISO
        End If
    End Function
    ''' <summary>
    ''' Inserts a bank connection with account number and bank code (BLZ) as the default for payment
    ''' and direct debit. Unlike SetSEPA, it leaves the flags of existing rows as they are and does
    ''' not call CreateMandat.
    ''' </summary>
    Public Sub SetBankverbindung(ByVal Adresse As Integer, ByVal Kto As String, ByVal BLZ As String, ByVal Bankname As String)
        Dim sSQLstring As String = "SELECT * FROM KHKBankverbindungenD WHERE 1=2"
        Dim BankverbindungExt As New GenericRecordset(_Mandant.MainDevice)
        BankverbindungExt.Open(sSQLstring, False)
        BankverbindungExt.AddNew()
        BankverbindungExt("ID") = _Mandant.MainDevice.GetTan("KHKBankverbindungenD", _Mandant.Id)

        BankverbindungExt("Mandant") = _Mandant.Id
        BankverbindungExt("Adresse") = Adresse
        BankverbindungExt("Zahlung") = -1
        BankverbindungExt("Lastschrift") = -1
        BankverbindungExt("Attribut") = 1
        BankverbindungExt("Matchcode") = "Blz " & BLZ & " Kto " & Kto
        BankverbindungExt("Konto") = Kto
        BankverbindungExt("BLZ") = BLZ
        BankverbindungExt("Institut") = Bankname
        BankverbindungExt("Lastschriftkennzeichen") = "05"
        BankverbindungExt("ZahlungStandard") = -1
        BankverbindungExt("LastschriftStandard") = -1
        BankverbindungExt.Update()
        BankverbindungExt.Dispose()
    End Sub
    ''' <summary>
    ''' Links an account to a shop customer id unless a row with the same Kto and customerid already
    ''' exists. An existing row is left untouched. For example, calling again with the same pair but
    ''' a different paymentid stores nothing new.
    ''' </summary>
    Public Sub SetKundenzuordnung(ByVal Kto As String, ByVal customerid As Integer, ByVal paymentid As Integer)
        Dim sSQLstring As String = "SELECT * FROM jaldetoWebshopKunden WHERE Kto ='" & SqlText(Kto) & "' AND customerid = " & customerid & ""
        Dim WebshopkundenExt As New GenericRecordset(_Mandant.MainDevice)
        WebshopkundenExt.Open(sSQLstring, False)
        If WebshopkundenExt.EOF = False Then
            WebshopkundenExt.Dispose()
            Exit Sub
        End If
        ' The first recordset is disposed of and a new, empty one is opened only for the insert.
        sSQLstring = "SELECT * FROM jaldetoWebshopKunden WHERE 1=2"
        WebshopkundenExt.Dispose()
        WebshopkundenExt = New GenericRecordset(_Mandant.MainDevice)
        WebshopkundenExt.Open(sSQLstring, False)
        WebshopkundenExt.AddNew()
        WebshopkundenExt("ID") = _Mandant.MainDevice.GetTan("jaldetoWebshopKunden", _Mandant.Id)

        WebshopkundenExt("Mandant") = _Mandant.Id
        WebshopkundenExt("customerid") = customerid
        WebshopkundenExt("Kto") = Kto
        WebshopkundenExt("Zahlungsart") = paymentid
        WebshopkundenExt.Update()
        WebshopkundenExt.Dispose()
    End Sub
#Region "Bilder auslesen"

    ''' <summary>
    ''' Removes every image row with AuspraegungID 0 of this Mandant and WebshopID before
    ''' re-reading the folder. Pfad must end with a path separator, since file names are appended
    ''' directly.
    ''' </summary>
    Public Function BilderAuslesen(ByVal Mandant As Sagede.OfficeLine.Interop71.Mandant, ByVal Pfad As String, ByVal WebshopID As Integer) As Boolean
        ' Lists only the top-level files of Pfad. Each image's article number comes from its file
        ' name, its title from the article, and its position from the suffix. Every call to
        ' GetBildID and to the position lookup reads the table again, so each insert sees the rows
        ' stored before it.
        Dim dir As DirectoryInfo
        Dim diar1() As FileInfo
        Dim sSQLString As String
        Dim i As Integer
        Dim BildID As Long
        dir = New DirectoryInfo(Pfad)
        diar1 = dir.GetFiles()
        i = 0
        BildID = 0
        ' This follows GetFiles and lies outside the Try. A missing folder therefore raises an
        ' exception to the caller instead of returning False.
        _Mandant = Mandant.GetRealObject
        Try
            sSQLString = "DELETE FROM jaldetoWebshopImages WHERE AuspraegungID=0 AND Mandant = " & _Mandant.Id & " AND WebshopID = " & WebshopID
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLString)
            ' The files are walked from last to first. Each image gets the highest position stored
            ' so far plus one, so this order decides which file of an article ends up in front.
            For n = diar1.Length - 1 To 0 Step -1
                ' The extension check is an exact string comparison. ".jpg", ".JPG", ".jpeg",
                ' ".JPEG", ".png" and ".PNG" are accepted, but a mixed case such as ".Jpg" is
                ' skipped.
                If diar1(n).Extension = ".jpg" Or diar1(n).Extension = ".jpeg" Or diar1(n).Extension = ".JPG" Or diar1(n).Extension = ".JPEG" Or diar1(n).Extension = ".png" Or diar1(n).Extension = ".PNG" Then
                    i = i + 1

                    BildID = GetBildID()
                    Bildeintrag(WebshopID, BildnameErmitteln(diar1(n).Name), _Mandant.Id, 0, Pfad & diar1(n).Name, getTitle(BildnameErmitteln(diar1(n).Name)), BildpositionErmitteln(diar1(n).Name, WebshopID, BildnameErmitteln(diar1(n).Name)), BildID)
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Re-reads the images of one article. If loeschen is True, deleteMode 1 removes all of the
    ''' article's base images, and any other deleteMode removes only those without a title; both
    ''' deletes ignore WebshopID. Files already registered under the same base name and path are
    ''' skipped. Folder errors show a message box, while database errors return False silently.
    ''' </summary>
    Public Function BilderAuslesenEinzeln(ByVal Mandant As Sagede.OfficeLine.Interop71.Mandant, ByVal Pfad As String, ByVal WebshopID As Integer, ByVal Artikel As String, Optional ByVal loeschen As Boolean = True, Optional ByVal deleteMode As Int16 = 0) As Boolean
        Dim dir As DirectoryInfo
        Dim diar1() As FileInfo
        Dim sSQLString As String
        Dim i As Integer
        Dim BildID As Long

        Try


            dir = New DirectoryInfo(Pfad)

            ' Matches any file whose name starts with the article number, so "100" also picks up
            ' "1001_1.jpg". Such files are stored and checked under their own base name, but the
            ' position uses Artikel.
            diar1 = dir.GetFiles(Artikel & "*")

            i = 0
            BildID = 0
            ' Set after the folder is read but before the first database call, because the delete
            ' and all helpers use _Mandant.
            _Mandant = Mandant.GetRealObject
            Try
                If loeschen = True Then
                    If deleteMode = 1 Then
                        sSQLString = "DELETE FROM jaldetoWebshopImages WHERE Artikelnummer='" & SqlText(Artikel) & "' AND AuspraegungID=0 AND Mandant = " & _Mandant.Id
                    Else
                        sSQLString = "DELETE FROM jaldetoWebshopImages WHERE Titel='' AND Artikelnummer='" & SqlText(Artikel) & "' AND AuspraegungID=0 AND Mandant = " & _Mandant.Id
                    End If
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLString)
                End If
                For n = 0 To diar1.Length - 1
                    If diar1(n).Extension = ".jpg" Or diar1(n).Extension = ".jpeg" Or diar1(n).Extension = ".JPG" Or diar1(n).Extension = ".JPEG" Or diar1(n).Extension = ".png" Or diar1(n).Extension = ".PNG" Then
                        ' BildVorhanden compares the base name and the full path, so a file stays
                        ' registered only once even when its row survived the delete above.
                        If BildVorhanden(BildnameErmitteln(diar1(n).Name), Pfad & diar1(n).Name) = False Then
                            i = i + 1

                            BildID = GetBildID()
                            Bildeintrag(WebshopID, BildnameErmitteln(diar1(n).Name), _Mandant.Id, 0, Pfad & diar1(n).Name, getTitle(BildnameErmitteln(diar1(n).Name)), BildpositionErmitteln(diar1(n).Name, WebshopID, Artikel), BildID)
                        End If
                    End If
                Next
            Catch ex As Exception
                Return False
            End Try
        Catch ex2 As Exception
            MsgBox(ex2.Message, vbExclamation, "Fehler")
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Returns True when a row exists for the Mandant, the base name and the full path. A lookup
    ''' error also gives True, so the caller skips the insert. No return type is declared, so the
    ''' result is an Object, which callers compare with False.
    ''' </summary>
    Public Function BildVorhanden(ByVal sArtikelnummer As String, ByVal sBild As String)
        Dim connection As IGenericConnection
        connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)
        Try
            If ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopImages", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "' AND Bild='" & SqlText(sBild) & "'")) = "" Then Return False
            Return True
        Catch
            Return True
        End Try
    End Function
    ''' <summary>
    ''' The download-table version of BildVorhanden, keyed on the PDF path; a lookup error also
    ''' counts as "present".
    ''' </summary>
    Public Function PDFVorhanden(ByVal sArtikelnummer As String, ByVal sPDF As String)
        Dim connection As IGenericConnection
        connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)
        Try
            If ConversionHelper.ToString(lookup.GetString("Artikelnummer", "jaldetoWebshopDownloads", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "' AND PDF='" & SqlText(sPDF) & "'")) = "" Then Return False
            Return True
        Catch
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Uses the article's webshop name and falls back to Bezeichnung1 when that is empty, so images
    ''' of articles without a shop name still get a title.
    ''' </summary>
    Public Function getTitle(ByVal sArtikelnummer As String) As String
        Dim connection As IGenericConnection
        connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim lookup As New GenericDataLookup(connection)
        Dim sTitle As String
        sTitle = ConversionHelper.ToString(lookup.GetString("USER_WebshopName", "KHKArtikel", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "'"))
        If sTitle = "" Then sTitle = ConversionHelper.ToString(lookup.GetString("Bezeichnung1", "KHKArtikel", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(sArtikelnummer) & "'"))
        Return sTitle
    End Function
#End Region
#Region "PDF auslesen"
    ''' <summary>
    ''' Registers the PDF files in Pfad as article downloads. A file is added only when its base
    ''' name is an existing article number and its full path is not yet in the download table. The
    ''' title stays empty when property 71142 is 0; otherwise it is read from the PDF's document
    ''' info. Afterwards every webshop article is flagged as updated.
    ''' </summary>
    Public Function PDFAuslesen(ByVal Mandant As Sagede.OfficeLine.Interop71.Mandant, ByVal Pfad As String, ByVal WebshopID As Integer) As Boolean
        Dim dir As DirectoryInfo
        Dim diar1() As FileInfo
        Dim sSQLString As String
        Dim sArtikelnummer As String
        Dim connection As IGenericConnection
        Dim lookup As GenericDataLookup
        Dim sPDF, sTitle As String
        Dim myPdfReader As PdfReader
        Dim i As Integer
        Dim PDFID As Long
        Dim myProperties As Hashtable
        Try


            dir = New DirectoryInfo(Pfad)

            diar1 = dir.GetFiles()

            i = 0
            PDFID = 0
            _Mandant = Mandant.GetRealObject
            connection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
            lookup = New GenericDataLookup(connection)
            Try
                ' With the YesNo style, the box returns only Yes or No, and No is the default
                ' button. Yes deletes all download rows of this Mandant and webshop; No keeps the
                ' rows that have a title.
                Select Case MsgBox("Möchten Sie alle Zuordnungen neu setzen?" & vbCrLf & vbCrLf & "Andernfalls bleiben alle Zuordnungen mit Titel bestehen.", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Aktualisierung PDF-Zuordnungen")
                    Case vbYes
                        sSQLString = "DELETE FROM jaldetoWebshopDownloads WHERE Mandant = " & _Mandant.Id & " AND WebshopID = " & WebshopID
                    Case vbNo
                        sSQLString = "DELETE FROM jaldetoWebshopDownloads WHERE Titel='' AND Mandant = " & _Mandant.Id & " AND WebshopID = " & WebshopID
                End Select
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLString)
                sSQLString = "SELECT * FROM jaldetoWebshopDownloads"
                For n = 0 To diar1.Length - 1
                    If diar1(n).Extension = ".pdf" Or diar1(n).Extension = ".PDF" Then
                        i = i + 1

                        PDFID = GetPDFID()
                        ' Looking up the base name in KHKArtikel skips PDFs whose name is not an
                        ' article number. For example, with separator "_", "4711_2.pdf" is checked
                        ' as "4711".
                        sArtikelnummer = lookup.GetString("Artikelnummer", "KHKArtikel", "Mandant=" & _Mandant.Id & " AND Artikelnummer='" & SqlText(PDFnameErmitteln(diar1(n).Name)) & "'")
                        If sArtikelnummer <> "" Then
                            ' The duplicate check uses the full path only, across all rows and
                            ' webshops, so a path that is already stored is never added a second
                            ' time.
                            sPDF = lookup.GetString("PDF", "jaldetoWebshopDownloads", "Mandant=" & _Mandant.Id & " AND PDF='" & SqlText(Pfad & diar1(n).Name) & "'")
                            If sPDF = "" Then
                                If _Mandant.PropertyManager.GetValue(71142) = 0 Then
                                    PDFeintrag(WebshopID, PDFnameErmitteln(diar1(n).Name), _Mandant.Id, 0, Pfad & diar1(n).Name, "", PDFpositionErmitteln(diar1(n).Name, WebshopID, PDFnameErmitteln(diar1(n).Name)), PDFID)

                                Else
                                    ' iTextSharp reads the document info dictionary. When it has
                                    ' no "Title" entry, sTitle becomes Nothing and is stored as
                                    ' such.
                                    myPdfReader = New PdfReader(diar1(n).FullName)
                                    myProperties = New Hashtable(myPdfReader.Info)
                                    sTitle = myProperties("Title")

                                    PDFeintrag(WebshopID, PDFnameErmitteln(diar1(n).Name), _Mandant.Id, 0, Pfad & diar1(n).Name, sTitle, PDFpositionErmitteln(diar1(n).Name, WebshopID, PDFnameErmitteln(diar1(n).Name)), PDFID)

                                End If
                            End If
                        End If

                    End If

                Next
            Catch ex As Exception
                MsgBox(ex.Message, vbExclamation, "Fehler")
                Return False
            End Try

            ' Assigning to the function name sets the result without leaving the function, so the
            ' flagging below still runs. The inner Return False exits before it, while an error
            ' caught by the outer handler still reaches it.
            PDFAuslesen = True
        Catch ex2 As Exception
            MsgBox(ex2.Message, vbExclamation, "Fehler")
            PDFAuslesen = False

        End Try
        SetArticleUpdatedAlle(WebshopID)
    End Function
#End Region
    ''' <summary>
    ''' Takes the highest PDFID in the whole table, across all Mandants and webshops, and adds 1. An
    ''' aggregate without GROUP BY returns one row even for an empty table, so the value comes from
    ''' converting Max.
    ''' </summary>
    Private Function GetPDFID() As Long
        Dim sSQLString As String
        sSQLString = "SELECT Max(PDFID) AS Max FROM jaldetoWebshopDownloads"
        Dim lImages As New GenericRecordset(_Mandant.MainDevice)
        lImages.Open(sSQLString, False)
        If lImages.EOF = False Then
            GetPDFID = ConversionHelper.ToInt32(lImages("Max")) + 1
        Else
            GetPDFID = 1
        End If
        lImages.Close()
    End Function
    ''' <summary>
    ''' Same as GetPDFID, for BildID across all of jaldetoWebshopImages.
    ''' </summary>
    Private Function GetBildID() As Long
        Dim sSQLString As String
        sSQLString = "SELECT Max(BildID) AS Max FROM jaldetoWebshopImages"
        Dim lImages As New GenericRecordset(_Mandant.MainDevice)
        lImages.Open(sSQLString, False)
        If lImages.EOF = False Then
            GetBildID = ConversionHelper.ToInt32(lImages("Max")) + 1
        Else
            GetBildID = 1
        End If
        lImages.Close()
    End Function
    ''' <summary>
    ''' Cuts the article number out of a file name. It keeps the text before the first separator
    ''' from SetZeichen or, when there is none, the text before the last dot. With "_": "4711_2.jpg"
    ''' gives "4711", and "4711.jpg" also gives "4711". A name containing neither character makes
    ''' Mid receive a length of -1, which throws.
    ''' </summary>
    Public Function BildnameErmitteln(ByVal Bild As String) As String
        Dim iPos As Integer
        iPos = InStr(Bild, SetZeichen, CompareMethod.Text)
        If iPos = 0 Then
            iPos = InStrRev(Bild, ".", , CompareMethod.Binary)
            Return Mid(Bild, 1, iPos - 1)
        Else
            Return Mid(Bild, 1, iPos - 1)
        End If
    End Function
    ''' <summary>
    ''' Applies the same rule as BildnameErmitteln to PDF file names.
    ''' </summary>
    Public Function PDFnameErmitteln(ByVal PDF As String) As String
        Dim iPos As Integer
        iPos = InStr(PDF, SetZeichen, CompareMethod.Text)
        If iPos = 0 Then
            iPos = InStrRev(PDF, ".", , CompareMethod.Binary)
            Return Mid(PDF, 1, iPos - 1)
        Else
            Return Mid(PDF, 1, iPos - 1)
        End If
    End Function
    ''' <summary>
    ''' Reads the suffix between the separator and the next dot. Any numeric suffix other than -1
    ''' appends the image after the article's current highest position; the number itself is not
    ''' used. A suffix of -1 reaches the end without a Return and yields 0. A missing or non-numeric
    ''' suffix throws, and the handler below puts the image first.
    ''' </summary>
    Public Function BildpositionErmitteln(ByVal Bild As String, Optional ByVal WebshopID As Integer = 0, Optional ByVal Artikelnummer As String = "") As Long
        Dim iPos, iPos2, iLaenge As Integer
        Try
            iPos = InStr(Bild, SetZeichen(), CompareMethod.Text)
            If iPos = 0 Then iPos = InStr(Bild, ".", CompareMethod.Text)
            ' Example with separator "_": for "4711_3.jpg", iPos is 5, iPos2 is 7 and iLaenge is
            ' 1, so the suffix is "3". For "4711.jpg", iPos falls back to the dot at 5 and iPos2
            ' is 0, giving iLaenge -6, so Mid throws.
            iPos2 = InStr(iPos + 1, Bild, ".", CompareMethod.Text)
            iLaenge = 0 + (iPos2 - iPos) - 1
            If CLng(Mid(Bild, iPos + 1, iLaenge)) + 1 <> 0 Then
                Return MaxBildPosition(Artikelnummer, WebshopID) + 1
            End If
        Catch ex As Exception
            Dim sSQLString2 As String
            ' Shifts every existing image of the article up by one so that position 1 becomes free
            ' for the new image. The rows are handled from the highest position down, so that
            ' moving position 2 to 3 happens before 1 moves to 2 and no row is moved twice.
            sSQLString2 = "SELECT * FROM jaldetoWebshopImages WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & " AND Mandant=" & _Mandant.Id & " ORDER BY Position DESC"
            Dim lImages2 As GenericRecordset
            lImages2 = New GenericRecordset(_Mandant.MainDevice)
            lImages2.Open(sSQLString2, False)


            Do While lImages2.EOF = False
                sSQLString2 = "UPDATE jaldetoWebshopImages SET Position=" & lImages2("Position") + 1 & " WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & " AND Mandant=" & _Mandant.Id & " AND Position=" & lImages2("Position") & ""
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLString2)
                lImages2.MoveNext()

            Loop
            lImages2.Close()
            Return 1
        End Try

    End Function
    ''' <summary>
    ''' Returns the highest image position of the article in this Mandant and webshop; an article
    ''' without images gives 0, so its first image gets position 1.
    ''' </summary>
    Public Function MaxBildPosition(ByVal Artikelnummer As String, ByVal WebshopID As Integer) As Integer
        Dim sSQLString As String
        sSQLString = "SELECT Max(Position) AS Max FROM jaldetoWebshopImages WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & ""
        Dim lImages As New GenericRecordset(_Mandant.MainDevice)
        lImages.Open(sSQLString, False)
        If lImages.EOF = False Then
            MaxBildPosition = ConversionHelper.ToInt32(lImages("Max"))
        Else
            MaxBildPosition = 0
        End If
        lImages.Close()
    End Function


    ''' <summary>
    ''' Same suffix rules as BildpositionErmitteln, applied to jaldetoWebshopDownloads. A
    ''' non-numeric or missing suffix puts the PDF first and shifts the others, highest position
    ''' first.
    ''' </summary>
    Public Function PDFpositionErmitteln(ByVal PDF As String, Optional ByVal WebshopID As Integer = 0, Optional ByVal Artikelnummer As String = "") As Long
        Dim iPos, iPos2, iLaenge As Integer
        Try
            iPos = InStr(PDF, SetZeichen(), CompareMethod.Text)
            ' Worked example: "Handbuch.pdf" has no numeric suffix, so the catch block shifts the
            ' existing downloads and returns 1. "4711_2.pdf" returns MaxPDFPosition plus 1.
            If iPos = 0 Then iPos = InStr(PDF, ".", CompareMethod.Text)
            iPos2 = InStr(iPos + 1, PDF, ".", CompareMethod.Text)
            iLaenge = 0 + (iPos2 - iPos) - 1
            If CLng(Mid(PDF, iPos + 1, iLaenge)) + 1 <> 0 Then
                Return MaxPDFPosition(Artikelnummer, WebshopID) + 1
            End If
        Catch ex As Exception
            Dim sSQLString2 As String
            sSQLString2 = "SELECT * FROM jaldetoWebshopDownloads WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & " AND Mandant=" & _Mandant.Id & " ORDER BY Position DESC"
            Dim lDownloads2 As GenericRecordset
            lDownloads2 = New GenericRecordset(_Mandant.MainDevice)
            lDownloads2.Open(sSQLString2, False)

            Do While lDownloads2.EOF = False
                sSQLString2 = "UPDATE jaldetoWebshopDownloads SET Position=" & lDownloads2("Position") + 1 & " WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND WebshopID=" & WebshopID & " AND Mandant=" & _Mandant.Id & " AND Position=" & lDownloads2("Position") & ""
                CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLString2)
                lDownloads2.MoveNext()

            Loop
            lDownloads2.Close()
            Return 1
        End Try
    End Function
    ''' <summary>
    ''' The download-table counterpart of MaxBildPosition.
    ''' </summary>
    Public Function MaxPDFPosition(ByVal Artikelnummer As String, ByVal WebshopID As Integer) As Integer
        Dim sSQLString As String
        sSQLString = "SELECT Max(Position) AS Max FROM jaldetoWebshopDownloads WHERE Artikelnummer='" & SqlText(Artikelnummer) & "' AND Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & ""
        Dim lDownloads As New GenericRecordset(_Mandant.MainDevice)
        lDownloads.Open(sSQLString, False)
        If lDownloads.EOF = False Then
            MaxPDFPosition = ConversionHelper.ToInt32(lDownloads("Max"))
        Else
            MaxPDFPosition = 0
        End If
        lDownloads.Close()
    End Function

    ''' <summary>
    ''' Inserts one image row through an empty recordset. Any error while the row is filled or saved
    ''' is swallowed, so callers cannot tell whether the row was stored.
    ''' </summary>
    Public Sub Bildeintrag(ByVal WebshopID As Long, ByVal Artikel As String, ByVal MandantID As Integer, ByVal AuspraegungID As Long, ByVal BildPfad As String, ByVal Titel As String, ByVal Position As Long, ByVal BildID As Long)

        Dim sSQLstring As String = "SELECT * FROM jaldetoWebshopImages WHERE 1=2"
        Dim jaldetoWebshopImagesExt As New GenericRecordset(_Mandant.MainDevice)
        jaldetoWebshopImagesExt.Open(sSQLstring, False)
        Try
            jaldetoWebshopImagesExt.AddNew()
            jaldetoWebshopImagesExt("WebshopID") = WebshopID
            If checkArtikel(Artikel) = False Then
                jaldetoWebshopImagesExt.Close()
                Exit Sub
            End If
            jaldetoWebshopImagesExt("Artikelnummer") = Artikel
            jaldetoWebshopImagesExt("Mandant") = MandantID
            jaldetoWebshopImagesExt("AuspraegungID") = AuspraegungID
            jaldetoWebshopImagesExt("BildID") = BildID
            jaldetoWebshopImagesExt("Bild") = BildPfad
            jaldetoWebshopImagesExt("Titel") = Titel
            jaldetoWebshopImagesExt("Position") = Position
            jaldetoWebshopImagesExt.Update()
        Catch ex As Exception
            jaldetoWebshopImagesExt.Dispose()
            Exit Sub
        End Try

        jaldetoWebshopImagesExt.Dispose()
    End Sub
    ''' <summary>
    ''' Inserts one download row the same way as Bildeintrag; here too, errors are swallowed
    ''' silently.
    ''' </summary>
    Public Sub PDFeintrag(ByVal WebshopID As Long, ByVal Artikel As String, ByVal MandantID As Integer, ByVal AuspraegungID As Long, ByVal PDFPfad As String, ByVal Titel As String, ByVal Position As Long, ByVal PDFID As Long)
        Dim sSQLstring As String = "SELECT * FROM jaldetoWebshopDownloads WHERE 1=2"
        Dim jaldetoWebshopDownloadsExt As New GenericRecordset(_Mandant.MainDevice)
        jaldetoWebshopDownloadsExt.Open(sSQLstring, False)
        Try
            jaldetoWebshopDownloadsExt.AddNew()
            jaldetoWebshopDownloadsExt("WebshopID") = WebshopID
            jaldetoWebshopDownloadsExt("Artikelnummer") = Artikel
            jaldetoWebshopDownloadsExt("Mandant") = MandantID
            jaldetoWebshopDownloadsExt("AuspraegungID") = AuspraegungID
            jaldetoWebshopDownloadsExt("PDFID") = PDFID
            jaldetoWebshopDownloadsExt("PDF") = PDFPfad
            jaldetoWebshopDownloadsExt("Titel") = Titel
            jaldetoWebshopDownloadsExt("Position") = Position
            jaldetoWebshopDownloadsExt.Update()
        Catch ex As Exception
            jaldetoWebshopDownloadsExt.Dispose()
            Exit Sub
        End Try
        jaldetoWebshopDownloadsExt.Dispose()

    End Sub
    ''' <summary>
    ''' Property 71095 selects the character that separates the article number from the position
    ''' suffix in file names: -1 gives "_", 0 gives ".", 1 gives "#", 2 gives "-", and any other
    ''' value gives ".". The property is read again on every call.
    ''' </summary>
    Private Function SetZeichen() As String
        Select Case CInt(_Mandant.PropertyManager.GetValue(71095))
            Case -1
                Return "_"
            Case 0
                Return "."
            Case 1
                Return "#"
            Case 2
                Return "-"
            Case Else
                Return "."
        End Select
    End Function
    Private Function checkArtikel(ByVal Artikel As String) As Boolean

        Return True
    End Function
    ''' <summary>
    ''' Sets Updated to -1 on every webshop article of this Mandant and webshop, not only on those
    ''' whose PDFs changed.
    ''' </summary>
    Private Sub SetArticleUpdatedAlle(ByVal WebshopID As Integer)
        Dim sSQLstring As String = "UPDATE jaldetoWebshopArtikel SET Updated=-1 WHERE Mandant=" & _Mandant.Id & " AND WebshopID=" & WebshopID & ""
        CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQLstring)
    End Sub
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, for example "O'Neil"
    ''' becomes "O''Neil". Nothing is returned unchanged, and concatenation then treats it as empty
    ''' text.
    ''' </summary>
    Private Shared Function SqlText(ByVal sWert As String) As String
        If sWert Is Nothing Then Return sWert
        Return sWert.Replace("'", "''")
    End Function

End Class
