' ShopwareFunctions (jaldeto.Shopware80) reached as Office Line's import scripts reach it: CreateObject + InitMandant through the
' host stand-in, one database for the class with a template customer D10000, articles 4711/4712 and their settings.
Imports System.Globalization
Imports System.Windows.Forms
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports jaldeto.Shopware80
Imports Npgsql

Public Class ShopwareFunctionsTests
    Shared ReadOnly Mandant As Sagede.OfficeLine.Engine.Mandant = FreshMandant("shopwarefunctions_tests")
    ''' <summary>
    ''' Shared fields initialise in declaration order, so Seed runs once, after Mandant exists,
    ''' before any test.
    ''' </summary>
    Shared ReadOnly Seeded As Boolean = Seed()

    Private Shared Function Seed() As Boolean
        ' Address 1 is the template: group, language, memo and newsletter flag are expected on
        ' every address copied from it.
        Query("INSERT INTO KHKAdressen (Mandant, Adresse, Aktiv, Gruppe, Sprache, Memo, Name1, USER_Newsletter) VALUES (1, 1, -1, 'SHOP', 'D', 'Vorlage', 'Vorlage Shop', -1)")
        ' Registers the newsletter field as a class field of Adresse; the test expects the copied
        ' address to carry it.
        Query("INSERT INTO USysClassFields (Class, Field) VALUES ('Adresse', 'USER_Newsletter')")
        ' Account D10000 is the template account: its group, credit limit and shipping are kept,
        ' while terms and delivery come from the payment mapping below.
        Query("INSERT INTO KHKKontokorrent (Mandant, Kto, Adresse, Gruppe, Zahlungskond, Versand, Lieferbedingung, Kreditlimit) VALUES (1, 'D10000', 1, 'SHOP', 'ZK14', 'DHL', 'FH', 500)")
        ' Payment "PayPal" maps to ZKSOFORT and FH2, replacing the template's ZK14 and FH.
        Query("INSERT INTO jaldetoWebshopZahlungsabgleich (ZahlungsartWebshop, ZKD, Lieferbedingung) VALUES ('PayPal', 'ZKSOFORT', 'FH2')")
        ' Country name to ISO: "Island" gives IS, and a name not found falls back to DE.
        Query("INSERT INTO jaldetoWebshopLaender (Land, ISO) VALUES ('Island', 'IS')")
        Query("INSERT INTO KHKMandanten (Mandant, Jahr, Eigenschaft, Wert) VALUES (1, 0, 71083, '-1'), (1, 0, 71148, '-1'), (1, 0, 71095, '-1'), (1, 0, 71142, '-1')")
        ' 4711 has no shop name, so its image titles use Bezeichnung1; 4712 uses 'Mutter M8'.
        Query("INSERT INTO KHKArtikel (Mandant, Artikelnummer, Bezeichnung1, USER_WebshopName) VALUES (1, '4711', 'Schraube', NULL), (1, '4712', 'Mutter', 'Mutter M8')")
        ' One article row each; the PDF test checks that only the row of the article with a PDF is
        ' marked updated.
        Query("INSERT INTO jaldetoWebshopArtikel (Mandant, WebshopID, Artikelnummer) VALUES (1, 1, '4711'), (1, 2, '4712')")
        Return True
    End Function

    ''' <summary>Runs SQL with values @p0.. and gives each row's columns joined by |.</summary>
    Private Shared Function Query(sql As String, ParamArray values As Object()) As List(Of String)
        ' Runs on the Mandant's own connection, so it sees what the code under test has written.
        Using cmd As New NpgsqlCommand(sql, Mandant.MainDevice.GenericConnection.Connection)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Using reader = cmd.ExecuteReader()
                Dim rows As New List(Of String)
                While reader.Read()
                    ' Each column is converted with invariant culture and joined by |, so 500 as a
                    ' money value reads "500.0000" and NULL becomes "".
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(c) Convert.ToString(reader.GetValue(c), CultureInfo.InvariantCulture))))
                End While
                Return rows
            End Using
        End Using
    End Function

    Private Shared Function Run(method As String, ParamArray args As Object()) As Object
        ' The shared _Mandant is reset before every call, so no call depends on what an earlier
        ' test left on it.
        ShopwareFunctions._Mandant = Nothing
        Return Host.Invoke(Mandant, "jaldeto.Shopware80.ShopwareFunctions", method, args)
    End Function

    Private Shared Function Folder(name As String) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), name)
        ' Any folder from an earlier run is deleted first, so only the files this test writes are
        ' read.
        If IO.Directory.Exists(path) Then IO.Directory.Delete(path, True)
        IO.Directory.CreateDirectory(path)
        Return path & "/"
    End Function

    <Fact>
    Public Sub CustomerIsCreatedFromTheTemplate()
        ' Positional arguments: matchcode, salutation, name, street, country name, city, postcode,
        ' phone, email, template account, shop customer number, flag and a note.
        Assert.True(Run("CreateAdresse", "@Mandant", "Müller Hans", "Herr", "Hans Müller", "", "Hauptstr. 1", "Island", "Reykjavík", "101", "0123", "", "h@m.example", "D10000", "S-4711", False, "Bitte klingeln"))
        Dim adresse = CInt(Query("SELECT Adresse FROM KHKAdressen WHERE Matchcode=@p0", "Müller Hans").Single())
        ' The greeting joins "Sehr geehrter", salutation and name; the template memo gets the note
        ' on a new line; Island becomes IS; the newsletter flag is copied.
        Assert.Equal({"Sehr geehrter Herr Hans Müller|IS|Reykjavík|SHOP|D|Vorlage" & vbCrLf & "Bitte klingeln|S-4711|-1"}, Query("SELECT Ansprache, LieferLand, LieferOrt, Gruppe, Sprache, Memo, USER__jaldetoShopCustomerNumber, USER_Newsletter FROM KHKAdressen WHERE Adresse=@p0", adresse))

        ' D10001 copies D10000's credit limit and DHL shipping, while "PayPal" brings ZKSOFORT and
        ' FH2.
        Assert.True(Run("CreateKontokorrent", "Müller Hans", adresse, "D10001", "D10000", "IS123", "Standard", "PayPal"))
        Assert.Equal({$"{adresse}|Müller Hans|SHOP|500.0000|ZKSOFORT|FH2|DHL|IS123"}, Query("SELECT Adresse, Matchcode, Gruppe, Kreditlimit, Zahlungskond, Lieferbedingung, Versand, EUUStID FROM KHKKontokorrent WHERE Kto='D10001'"))

        Assert.True(Run("CreateAnsprechpartner", adresse, "Hans Müller", "Herr", "Hans", "Müller", "0123", "", "h@m.example"))
        Assert.Equal({"Hans Müller|Herr|Hans|Müller|h@m.example"}, Query("SELECT Ansprechpartner, Anrede, Vorname, Nachname, EMail FROM KHKAnsprechpartner WHERE Adresse=@p0", adresse))
        Assert.Equal("DE", Run("ErmittleLand", "Atlantis"))
    End Sub

    <Fact>
    Public Sub MissingTemplateOrTakenAccountLeavesNoAddress()
        ' A lambda, so each call counts the rows anew.
        Dim count = Function() Query("SELECT count(*) FROM KHKAdressen").Single()
        Dim before = count()
        ' Template account D99999 does not exist, so CreateAdresse throws and no address is left
        ' behind.
        Assert.ThrowsAny(Of Exception)(Function() Run("CreateAdresse", "@Mandant", "Ohne Vorlage", "Frau", "Eva Ohne", "", "Weg 2", "Deutschland", "Köln", "50667", "", "", "", "D99999", "", False, ""))
        Assert.Equal(before, count())

        Assert.True(Run("CreateAdresse", "@Mandant", "Doppelt", "Frau", "Eva Doppelt", "", "Weg 3", "Deutschland", "Köln", "50667", "", "", "", "D10000", "", False, ""))
        Dim adresse = ShopwareFunctions._AdressID
        ' The account D10000 is taken, so the account is refused and the address made just before
        ' is removed, bringing the count back.
        Assert.False(Run("CreateKontokorrent", "Doppelt", adresse, "D10000", "D10000", "", "", ""))
        Assert.Equal(before, count())
    End Sub

    <Fact>
    Public Sub BankAccountsTakeTheStandardFlagsInTurn()
        Dim accounts = Function() Query("SELECT Matchcode, ZahlungStandard, LastschriftStandard FROM KHKBankverbindungenD WHERE Adresse=50 ORDER BY ID")
        Run("SetBankverbindung", 50, "1234567", "10020030", "Testbank")
        Run("SetSEPA", 50, "DE02120300000000202051", "BYLADEM1001", "DKB")
        ' The account added later, the SEPA one, takes both standard flags (-1) and the bank
        ' account loses them.
        Assert.Equal({"Blz 10020030 Kto 1234567|0|0", "BIC BYLADEM1001 IBAN DE02120300000000202051|-1|-1"}, accounts())
        Run("SetLastschriftStandard", 50, "1234567", "10020030", "Testbank")
        ' Setting a standard moves both flags to that account and clears them on the other.
        Assert.Equal({"Blz 10020030 Kto 1234567|-1|-1", "BIC BYLADEM1001 IBAN DE02120300000000202051|0|0"}, accounts())
        Run("SetSEPAStandard", 50, "DE02120300000000202051", "BYLADEM1001", "DKB")
        Assert.Equal({"Blz 10020030 Kto 1234567|0|0", "BIC BYLADEM1001 IBAN DE02120300000000202051|-1|-1"}, accounts())
    End Sub

    <Fact>
    Public Sub ShopCustomerIsMappedOnce()
        Run("SetKundenzuordnung", "D20000", 77, 5)
        ' The second call for the same Kto leaves the first mapping, so payment 5 remains.
        Run("SetKundenzuordnung", "D20000", 77, 6)
        Assert.Equal({"77|5"}, Query("SELECT customerid, Zahlungsart FROM jaldetoWebshopKunden WHERE Kto='D20000'"))
    End Sub

    <Fact>
    Public Sub ImagesOfTheFolderAreEnteredOnce()
        Dim path = Folder("sf-images")
        ' notiz.txt is not an image and is skipped; a "_2" suffix gives position 2.
        For Each file In {"4711.jpg", "4711_2.jpg", "4712.png", "notiz.txt"}
            IO.File.WriteAllText(path & file, "x")
        Next
        Assert.True(Run("BilderAuslesen", "@Mandant", path, 1))
        Dim images = Function() Query("SELECT Artikelnummer, Bild, Titel, Position FROM jaldetoWebshopImages ORDER BY Artikelnummer, Position")
        ' Full paths are stored, and the title is the article's shop name when set, else
        ' Bezeichnung1.
        Assert.Equal({$"4711|{path}4711.jpg|Schraube|1", $"4711|{path}4711_2.jpg|Schraube|2", $"4712|{path}4712.png|Mutter M8|1"}, images())

        IO.File.WriteAllText(path & "4711_3.jpg", "x")
        ' The single-article scan adds only the new file, as position 3, and keeps the three
        ' entries already there.
        Assert.True(Run("BilderAuslesenEinzeln", "@Mandant", path, 1, "4711"))
        Assert.Equal($"4711|{path}4711_3.jpg|Schraube|3", images()(2))
        Assert.Equal(4, images().Count)

        ' Reading the folder again for webshop 1 leaves webshop 2's images alone.
        Query("INSERT INTO jaldetoWebshopImages (Mandant, WebshopID, Artikelnummer, Bild, Position) VALUES (1, 2, '4712', 'anders.png', 1)")
        ' A rescan for webshop 1 must not touch rows of webshop 2.
        Assert.True(Run("BilderAuslesen", "@Mandant", path, 1))
        Assert.Equal({"4712|anders.png"}, Query("SELECT Artikelnummer, Bild FROM jaldetoWebshopImages WHERE WebshopID=2"))
    End Sub

    <Fact>
    Public Sub PdfOfAnArticleIsEnteredWithItsTitle()
        Dim path = Folder("sf-pdf")
        Using stream As New IO.FileStream(path & "4711_1.pdf", IO.FileMode.Create)
            ' A real PDF whose title metadata is expected as the download's Titel.
            Dim doc As New Document()
            PdfWriter.GetInstance(doc, stream)
            doc.AddTitle("Datenblatt Schraube")
            doc.Open()
            doc.Add(New Paragraph("Schraube"))
            doc.Close()
        End Using
        ' No article 9999 exists, so this file yields no row.
        IO.File.WriteAllText(path & "9999.pdf", "kein Artikel")
        Using dialogs As New Dialogs
            ' The answer to the "reset all mappings?" question.
            dialogs.Answers.Enqueue(DialogResult.No)
            Assert.True(Run("PDFAuslesen", "@Mandant", path, 1))
            Assert.StartsWith("Möchten Sie alle Zuordnungen neu setzen?", dialogs.Seen.Single())
        End Using
        Assert.Equal({$"4711|{path}4711_1.pdf|Datenblatt Schraube|1"}, Query("SELECT Artikelnummer, PDF, Titel, Position FROM jaldetoWebshopDownloads"))
        Assert.Equal({"1|-1", "2|0"}, Query("SELECT WebshopID, Updated FROM jaldetoWebshopArtikel ORDER BY WebshopID"))
    End Sub
End Class
