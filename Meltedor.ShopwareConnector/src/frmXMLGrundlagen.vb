' Copies the webshop settings of the current Mandant between the database and an XML file, in the
' direction chosen by the mode passed to the constructor. Once the form has loaded, a timer tick
' hands mode 1 to Import and mode 2 to Export. Import first saves the current settings to a backup
' file through BackupBeforeImport when a backup path is set. It then checks the file's attribute
' names, clears the target tables and writes the file's rows back. Export and BackupBeforeImport
' write the same layout: a root element Einstellungen with one element per row and the columns as
' attributes. The field i serves both as the guard that keeps the timer from starting a second job
' and as the running row number in the progress label.
Imports System.Xml
Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Tools

Public Class frmXMLGrundlagen

    ''' <summary>
    ''' Starts at 0, which lets the first timer tick run the job. Import and Export set it to 1 and
    ''' then raise it by one per processed row, so it is both the re-entry guard checked in
    ''' Timer_Tick and the current number shown in the progress label.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' Mode from the constructor: 1 runs Import and 2 runs Export. Any other value makes
    ''' IImportExport do nothing, and the form then stays open, because neither job's Close call is
    ''' reached.
    ''' </summary>
    Dim ImportExport As Integer
    ''' <summary>
    ''' Path of the XML file. Import reads from it and Export writes to it, opening it directly from
    ''' this field.
    ''' </summary>
    Dim OrdnerPfad As String
    ''' <summary>
    ''' Target of the backup written before an import. An empty string makes BackupBeforeImport
    ''' return without writing anything.
    ''' </summary>
    Dim BackupPfad As String

    ''' <summary>
    ''' Only stores the mode and both paths. No file or database work happens until the first timer
    ''' tick after the form has loaded.
    ''' </summary>
    Public Sub New(iMode As Integer, Pfad As String, Backup As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        ImportExport = iMode
        OrdnerPfad = Pfad
        BackupPfad = Backup

    End Sub

    ''' <summary>
    ''' Starting the timer here, instead of running the job inside Load, lets Load return first, so
    ''' the job runs from a later tick of the message loop with the form already created.
    ''' </summary>
    Private Sub frmXMLGrundlagen_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Timer.Start()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        ' The check on i keeps a tick that arrives after the job has begun from starting it again.
        ' The timer is stopped before the call because Import and Export run synchronously on the
        ' UI thread until they finish.
        If i = 0 Then
            Timer.Stop()
            IImportExport(ImportExport, OrdnerPfad, BackupPfad)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the mode value. Import also receives the backup path, while Export only needs
    ''' the file path.
    ''' </summary>
    Sub IImportExport(iMode As Integer, Pfad As String, Backup As String)
        If iMode = 1 Then
            Import(Pfad, Backup)
        ElseIf iMode = 2 Then
            Export(Pfad)
        End If
    End Sub

    ''' <summary>
    ''' Doubles every single quote so that a value can sit between single quotes in a SQL literal;
    ''' for example A'B becomes A''B, which the database reads back as A'B. Every text value in the
    ''' statements below goes through this function, while the Mandant id is appended unquoted as a
    ''' number.
    ''' </summary>
    Private Function SqlText(Wert As String) As String
        Return Replace(Wert, "'", "''")
    End Function

    ''' <summary>
    ''' Restores settings from the XML file in five stages: backup, a structure check over the whole
    ''' file, an existence check and clearing of each target table, one database write per
    ''' attribute-bearing element, and a summary naming any sections whose tables were missing.
    ''' Clearing happens before any row is read, so a section absent from the file leaves its table
    ''' empty afterwards, or for the per-Mandant tables leaves the current Mandant's part empty.
    ''' </summary>
    Sub Import(Pfad, Backup)

        ' The backup is written before the structure check and before any delete. It therefore
        ' captures the database as it was, even when the file is rejected a moment later.
        BackupBeforeImport(Backup)

        ' From here on Timer_Tick no longer starts a job. The value 1 is also the first row number
        ' shown in the progress label.
        i = 1
        Dim counter As Integer
        Dim bAttributBekannt As Boolean
        Dim Datei As String = Pfad

        ' Any runtime error from here on jumps to errhandler, which closes the form and shows the
        ' message. Deletes and inserts that already ran stay in the database, because the handler
        ' performs no rollback.
        On Error GoTo errhandler

        Me.Text = "Grundlageneinstellungen importieren"

        ' Two readers over the same file are needed because XmlTextReader only moves forward.
        ' MyXmlTextReader2 makes the checking and counting pass, and MyXmlTextReader makes the
        ' import pass after the tables are cleared.
        Dim MyXmlTextReader As New XmlTextReader(Datei)
        Dim MyXmlTextReader2 As New XmlTextReader(Datei)
        ' With no resolver set, the readers do not fetch external resources such as a DTD that the
        ' file might reference.
        MyXmlTextReader.XmlResolver = Nothing
        MyXmlTextReader2.XmlResolver = Nothing
        Dim Sql As String
        Dim MyRecordSet As IGenericRecordset

        'Check auf Struktur, ob eine Testdatei Korrekt eingelesen wird
        Do While (MyXmlTextReader2.Read())
            ' Only element nodes are examined in this pass. Text, comments and end tags fall
            ' through the Select Case and neither change the check nor the counter.
            Select Case MyXmlTextReader2.NodeType
                Case XmlNodeType.Element
                    ' bAttributBekannt is reset for every attribute, so once the whole file has been
                    ' read it only tells whether the very last attribute in the file has one of the
                    ' names listed here. A file with no attributes at all leaves it False and is
                    ' rejected.
                    Do While (MyXmlTextReader2.MoveToNextAttribute())
                        bAttributBekannt = False
                        '*****Grundlage*****
                        Select Case MyXmlTextReader2.Name

                            'Bezeichnung
                            Case "Bezeichnung"
                                bAttributBekannt = True
                            Case "Eigenschaft"
                                bAttributBekannt = True
                            Case "Wert"
                                bAttributBekannt = True

                                'ArtikelEigenschaftsets
                            Case "nameArtikel"
                                bAttributBekannt = True
                            Case "position"
                                bAttributBekannt = True
                            Case "comparable"
                                bAttributBekannt = True
                            Case "sortmode"
                                bAttributBekannt = True
                            Case "imShop"
                                bAttributBekannt = True
                            Case "IDArtikel"
                                bAttributBekannt = True

                                'Auswertungskennzeichen
                            Case "Schluessel"
                                bAttributBekannt = True
                            Case "ShopID"
                                bAttributBekannt = True

                                'DummyKunden
                            Case "Zeichen"
                                bAttributBekannt = True
                            Case "KtoDummy"
                                bAttributBekannt = True
                            Case "MandantDummy"
                                bAttributBekannt = True
                            Case "MatchcodeDummy"
                                bAttributBekannt = True

                                'Preiseinheiten bearbeiten
                            Case "EinheitID"
                                bAttributBekannt = True
                            Case "Mengeneinheit"
                                bAttributBekannt = True
                            Case "UnitID"
                                bAttributBekannt = True
                            Case "UnitBez"
                                bAttributBekannt = True
                            Case "SprachIDEinheit"
                                bAttributBekannt = True

                                'Hersteller bearbeiten
                            Case "HerstellerID"
                                bAttributBekannt = True
                            Case "NameHersteller"
                                bAttributBekannt = True
                            Case "MandantHersteller"
                                bAttributBekannt = True
                            Case "KtoHersteller"
                                bAttributBekannt = True
                            Case "MatchcodeHersteller"
                                bAttributBekannt = True
                            Case "Link"
                                bAttributBekannt = True

                                'Kundenanlage
                            Case "IDMuster"
                                bAttributBekannt = True
                            Case "KtoMuster"
                                bAttributBekannt = True
                            Case "MatchcodeMuster"
                                bAttributBekannt = True
                            Case "Laenderkennung"
                                bAttributBekannt = True
                            Case "Standard"
                                bAttributBekannt = True
                            Case "Laenderkuerzel"
                                bAttributBekannt = True
                            Case "Shopgruppe"
                                bAttributBekannt = True

                                'Subshopzuordnung
                            Case "Sprache"
                                bAttributBekannt = True
                            Case "SprachIDSprache"
                                bAttributBekannt = True
                            Case "MandantSprache"
                                bAttributBekannt = True

                                'Versandabgleich
                            Case "VersandartWebshop"
                                bAttributBekannt = True
                            Case "Versandart"
                                bAttributBekannt = True

                                'Zahlungsabgleich
                            Case "ZahlungsartWebshop"
                                bAttributBekannt = True
                            Case "ZKD"
                                bAttributBekannt = True
                            Case "VersandartZahlung"
                                bAttributBekannt = True
                            Case "Lieferbedingung"
                                bAttributBekannt = True
                            Case "Sachkonto"
                                bAttributBekannt = True
                        End Select
                    Loop
                    ' counter goes up once per element node, with or without attributes, so it
                    ' includes the root element; a file with the root and 40 row elements gives
                    ' 41. The import pass uses this value as the progress bar maximum and shows
                    ' counter - 1 as the row total.
                    counter = counter + 1
            End Select
        Loop

        ' A rejected file ends the import here, after the backup has been written but before any
        ' table is checked or cleared.
        If bAttributBekannt = False Then
            MsgBox("Die Struktur der XML-Datei scheint fehlerhaft zu sein!", vbInformation, "Strukturfehler")
            Me.Close()
            Exit Sub
        End If

        ' Each of the nine settings tables goes through the same pattern. A lookup in
        ' INFORMATION_SCHEMA.TABLES decides whether it exists; an existing table is cleared, and a
        ' missing one is reported and gets a False flag. That flag later gates the table's insert
        ' branch and names the table in the final summary.
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopArtikelEigenschaftenSets'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebShopArtikelEigenschaftenSetsTable As Boolean
        ' EOF right after opening means the catalog query returned no row, so no table of this
        ' name exists in the database behind the main device.
        If Not MyRecordSet.EOF Then
            ' Every existing row of this table is removed before the file's rows are inserted, so
            ' the table ends up holding exactly the rows of this section in the file.
            Sql = "DELETE FROM jaldetoWebshopArtikelEigenschaftenSets"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebShopArtikelEigenschaftenSetsTable = True
        Else
            ' A missing table does not stop the import. The run continues, this section's rows are
            ' skipped later, and the section is named in the closing message.
            MsgBox("Die Tabelle jaldetoWebshopArtikelEigenschaftenSets ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "ArtikelEigenschaften")
            jaldetoWebShopArtikelEigenschaftenSetsTable = False
        End If
        MyRecordSet.Close()

        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopAuswertungskennzeichen'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopAuswertungskennzeichen As Boolean
        If Not MyRecordSet.EOF Then
            Sql = "DELETE FROM jaldetoWebshopAuswertungskennzeichen"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebshopAuswertungskennzeichen = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopAuswertungskennzeichen ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "Zuordnung Auswertungskennzeichen")
            jaldetoWebshopAuswertungskennzeichen = False
        End If
        MyRecordSet.Close()

        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopDummykunden'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopDummykunden As Boolean
        If Not MyRecordSet.EOF Then
            ' Only the current Mandant's rows are removed from this table and rows of other
            ' Mandanten stay. The same holds for jaldetoWebshopHersteller and jaldetoWebshopSprachen,
            ' while the other tables are emptied completely.
            Sql = "DELETE FROM jaldetoWebshopDummykunden WHERE Mandant = " & _mandant.Id
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebshopDummykunden = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopDummykunden ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "Dummykunden-Konfiguration")
            jaldetoWebshopDummykunden = False
        End If
        MyRecordSet.Close()

        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopEinheiten'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopEinheiten As Boolean
        If Not MyRecordSet.EOF Then
            Sql = "DELETE FROM jaldetoWebshopEinheiten"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebshopEinheiten = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopEinheiten ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "Preiseinheiten bearbeiten")
            jaldetoWebshopEinheiten = False
        End If
        MyRecordSet.Close()

        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopHersteller'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopHersteller As Boolean
        If Not MyRecordSet.EOF Then
            Sql = "DELETE FROM jaldetoWebshopHersteller WHERE Mandant = " & _mandant.Id
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebshopHersteller = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopHersteller ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "Hersteller bearbeiten")
            jaldetoWebshopHersteller = False
        End If
        MyRecordSet.Close()

        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopMusterkunden'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopMusterkunden As Boolean
        If Not MyRecordSet.EOF Then
            Sql = "DELETE FROM jaldetoWebshopMusterkunden"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebshopMusterkunden = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopMusterkunden ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "Kundenanlage")
            jaldetoWebshopMusterkunden = False
        End If
        MyRecordSet.Close()

        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopSprachen'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopSprache As Boolean
        If Not MyRecordSet.EOF Then
            Sql = "DELETE FROM jaldetoWebshopSprachen WHERE Mandant = " & _mandant.Id
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebshopSprache = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopSprachen ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "Subshopzuordnung")
            jaldetoWebshopSprache = False
        End If
        MyRecordSet.Close()

        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopVersandabgleich'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopVersandabgleich As Boolean
        If Not MyRecordSet.EOF Then
            Sql = "DELETE FROM jaldetoWebshopVersandabgleich"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebshopVersandabgleich = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopVersandabgleich ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "Versandabgleich")
            jaldetoWebshopVersandabgleich = False
        End If
        MyRecordSet.Close()

        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopZahlungsabgleich'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopZahlungsabgleich As Boolean
        If Not MyRecordSet.EOF Then
            Sql = "DELETE FROM jaldetoWebshopZahlungsabgleich"
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)
            jaldetoWebshopZahlungsabgleich = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopZahlungsabgleich ist in der Datenbank nicht vorhanden, somit können die Einstellungen nicht importiert werden.", vbInformation, "Zahlungsabgleich")
            jaldetoWebshopZahlungsabgleich = False
        End If
        MyRecordSet.Close()

        ' Second pass: each element with attributes leads to at most one database write, chosen by
        ' the key attribute it carries. The element name plays no role, so dispatch depends on
        ' attribute names alone.
        Do While (MyXmlTextReader.Read())
            Select Case MyXmlTextReader.NodeType
                Case XmlNodeType.Element
                    ' Elements without attributes, such as the root Einstellungen, are passed
                    ' over. They neither update the label nor move the progress bar.
                    If MyXmlTextReader.AttributeCount > 0 Then

                        ' These variables are declared inside the loop with an initial value, so
                        ' each element starts from empty strings and no value carries over from
                        ' the previous row. An attribute that an element lacks therefore reaches
                        ' the SQL as an empty string.
                        Dim nodeBezeichnung As String = ""
                        Dim nodeEigenschaft As String = ""
                        Dim nodeWert As String = ""

                        'Artikeleigenschaften
                        Dim nodeNameArtikel As String = ""
                        Dim nodePosition As String = ""
                        Dim nodeComparable As String = ""
                        Dim nodeSortmode As String = ""
                        Dim nodeImShop As String = ""
                        Dim nodeIDArtikel As String = ""

                        'Auswertungskennzeichen
                        Dim nodeSchluessel As String = ""
                        Dim nodeShopID As String = ""

                        'DummyKunden
                        Dim nodeZeichen As String = ""
                        Dim nodeKtoDummy As String = ""
                        Dim nodeMandant As String
                        Dim nodeMatchcodeDummy As String = ""

                        'Preiseinheiten
                        Dim nodeEinheitID As String = ""
                        Dim nodeMengeneinheit As String = ""
                        Dim nodeUnitID As String = ""
                        Dim nodeUnitBez As String = ""
                        Dim nodeSprachIDEinheiten As String = ""

                        'Hersteller
                        Dim nodeHerstellerID As String = ""
                        Dim nodeNameHersteller As String = ""
                        Dim nodeKtoHersteller As String = ""
                        Dim nodeMatchcodeHersteller As String = ""
                        Dim nodeLink As String = ""

                        'Musterkunden
                        Dim nodeIDMuster As String = ""
                        Dim nodeKtoMuster As String = ""
                        Dim nodeMatchcodeMuster As String = ""
                        Dim nodeLaenderkennung As String = ""
                        Dim nodeStandard As String = ""
                        Dim nodeLaenderkuerzel As String = ""
                        Dim nodeShopgruppe As String = ""

                        'Sprachen
                        Dim nodeSprache As String = ""
                        Dim nodeSprachIDSprache As String = ""

                        'Versandabgleich
                        Dim nodeVersandartWebshop As String = ""
                        Dim nodeVersandartVersand As String = ""

                        'Zahlungsabgleich
                        Dim nodeZahlungsartWebshop As String = ""
                        Dim nodeZKD As String = ""
                        Dim nodeVersandartZahlung As String = ""
                        Dim nodeLieferbedingung As String = ""
                        Dim nodeSachkonto As String = ""

                        ' Each recognised attribute name lands in its own variable, and names not
                        ' listed are ignored. Columns that share a database name, such as Kto or
                        ' Versandart, are written by Export under different attribute names, which
                        ' is what lets them reach different variables here.
                        Do While (MyXmlTextReader.MoveToNextAttribute())
                            Select Case MyXmlTextReader.Name
                                Case "Bezeichnung"
                                    nodeBezeichnung = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Eigenschaft"
                                    nodeEigenschaft = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Wert"
                                    nodeWert = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "nameArtikel"
                                    nodeNameArtikel = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "position"
                                    nodePosition = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "comparable"
                                    nodeComparable = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "sortmode"
                                    nodeSortmode = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "imShop"
                                    nodeImShop = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "IDArtikel"
                                    nodeIDArtikel = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "Schluessel"
                                    nodeSchluessel = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "ShopID"
                                    nodeShopID = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "Zeichen"
                                    nodeZeichen = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "KtoDummy"
                                    nodeKtoDummy = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "MandantDummy"
                                    ' MandantDummy, MandantHersteller and MandantSprache all fill
                                    ' nodeMandant. The rows are written to the current Mandant
                                    ' all the same.
                                    nodeMandant = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "MatchcodeDummy"
                                    nodeMatchcodeDummy = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "EinheitID"
                                    nodeEinheitID = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Mengeneinheit"
                                    nodeMengeneinheit = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "UnitID"
                                    nodeUnitID = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "UnitBez"
                                    nodeUnitBez = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "SprachIDEinheit"
                                    nodeSprachIDEinheiten = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "HerstellerID"
                                    nodeHerstellerID = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "NameHersteller"
                                    nodeNameHersteller = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "MandantHersteller"
                                    nodeMandant = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "KtoHersteller"
                                    nodeKtoHersteller = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "MatchcodeHersteller"
                                    nodeMatchcodeHersteller = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Link"
                                    nodeLink = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "IDMuster"
                                    nodeIDMuster = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "KtoMuster"
                                    nodeKtoMuster = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "MatchcodeMuster"
                                    nodeMatchcodeMuster = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Laenderkennung"
                                    nodeLaenderkennung = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Standard"
                                    nodeStandard = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Laenderkuerzel"
                                    nodeLaenderkuerzel = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Shopgruppe"
                                    nodeShopgruppe = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "Sprache"
                                    nodeSprache = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "SprachIDSprache"
                                    nodeSprachIDSprache = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "MandantSprache"
                                    nodeMandant = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "VersandartWebshop"
                                    nodeVersandartWebshop = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Versandart"
                                    nodeVersandartVersand = ConversionHelper.ToString(MyXmlTextReader.Value)

                                Case "ZahlungsartWebshop"
                                    nodeZahlungsartWebshop = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "ZKD"
                                    nodeZKD = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "VersandartZahlung"
                                    nodeVersandartZahlung = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Lieferbedingung"
                                    nodeLieferbedingung = ConversionHelper.ToString(MyXmlTextReader.Value)
                                Case "Sachkonto"
                                    nodeSachkonto = ConversionHelper.ToString(MyXmlTextReader.Value)
                            End Select
                        Loop

                        ' Step and Maximum are set again for every element but keep the same
                        ' values. With counter 41, the label shows "[1 / 40]" at the first row
                        ' element, since i is displayed before it is raised.
                        ProgressBar.Step = 1
                        ProgressBar.Maximum = counter
                        lblAnzahl.Text = "[" & i & " / " & counter - 1 & "]"
                        lblAnzahl.Visible = True

                        ' The first matching branch wins, and the checks run in this order. An
                        ' element carrying both Bezeichnung and nameArtikel is treated only as a
                        ' Mandant property. When a section's flag is False, its condition fails
                        ' and the element falls through the remaining checks, normally matching
                        ' none and being skipped without a progress step.
                        If Not nodeBezeichnung = "" Or Not nodeEigenschaft = "" Then

                            ' The row is looked up by the current Mandant and by Eigenschaft.
                            ' Bezeichnung from the file only helps select this branch and is not
                            ' written. No range filter applies here, unlike Export, so any
                            ' Eigenschaft in the file is considered.
                            Sql = "SELECT * FROM KHKMandanten WHERE Mandant = " & _mandant.Id & " AND Eigenschaft = '" & SqlText(nodeEigenschaft) & "'"

                            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                            MyRecordSet.Open(Sql, 0)

                            ' Only properties that already exist are changed. A property missing
                            ' from KHKMandanten for this Mandant is not created, yet the element
                            ' still counts as a step in the progress.
                            If Not MyRecordSet.EOF Then
                                ' Wert is assigned as text on the open recordset and written to
                                ' the database by Update.
                                MyRecordSet("Wert") = nodeWert
                                MyRecordSet.Update()
                            End If

                            ProgressBar.PerformStep()
                            ' Refreshing the bar and the form repaints them while the loop keeps
                            ' the UI thread busy. Without these calls the window would not visibly
                            ' update until the import ends.
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                            MyRecordSet.Close()
                            MyRecordSet = Nothing

                        ElseIf Not nodeNameArtikel = "" And jaldetoWebShopArtikelEigenschaftenSetsTable = True Then

                            ' Every column, position and sortmode included, is sent as a quoted
                            ' string literal, and any type conversion is left to the database. An
                            ' empty attribute becomes ''.
                            Sql = "INSERT INTO jaldetoWebshopArtikelEigenschaftenSets(name,position,comparable,sortmode,imShop,ID) VALUES('" & SqlText(nodeNameArtikel) & "','" & SqlText(nodePosition) & "','" & SqlText(nodeComparable) & "','" & SqlText(nodeSortmode) & "','" & SqlText(nodeImShop) & "','" & SqlText(nodeIDArtikel) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        ElseIf Not nodeSchluessel = "" And jaldetoWebshopAuswertungskennzeichen = True Then

                            ' A non-empty Schluessel selects this branch. If ShopID is missing it
                            ' is inserted as an empty string.
                            Sql = "INSERT INTO jaldetoWebshopAuswertungskennzeichen(Schluessel,ShopID) VALUES('" & SqlText(nodeSchluessel) & "','" & SqlText(nodeShopID) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        ElseIf Not nodeZeichen = "" And jaldetoWebshopDummykunden = True Then

                            ' The rows go to the current Mandant, whose rows the delete above
                            ' cleared, whatever Mandant the file was exported under.
                            Sql = "INSERT INTO jaldetoWebshopDummykunden(Zeichen,Kto,Mandant,Matchcode) VALUES('" & SqlText(nodeZeichen) & "','" & SqlText(nodeKtoDummy) & "'," & _mandant.Id & ",'" & SqlText(nodeMatchcodeDummy) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        ElseIf Not nodeEinheitID = "" And jaldetoWebshopEinheiten = True Then

                            ' EinheitID is the key for this branch. SprachIDEinheit goes into the
                            ' SprachID column, the column from which Export wrote it.
                            Sql = "INSERT INTO jaldetoWebshopEinheiten(EinheitID,Mengeneinheit,UnitID,UnitBez,SprachID) VALUES('" & SqlText(nodeEinheitID) & "','" & SqlText(nodeMengeneinheit) & "','" & SqlText(nodeUnitID) & "','" & SqlText(nodeUnitBez) & "','" & SqlText(nodeSprachIDEinheiten) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        ElseIf Not nodeHerstellerID = "" And jaldetoWebshopHersteller = True Then

                            ' As with Dummykunden, the Mandant column receives the current Mandant
                            ' id. This matches the delete above, which cleared only that Mandant's
                            ' Hersteller rows.
                            Sql = "INSERT INTO jaldetoWebshopHersteller(HerstellerID,Name,Mandant,Kto,Matchcode,Link) VALUES('" & SqlText(nodeHerstellerID) & "','" & SqlText(nodeNameHersteller) & "'," & _mandant.Id & ",'" & SqlText(nodeKtoHersteller) & "','" & SqlText(nodeMatchcodeHersteller) & "','" & SqlText(nodeLink) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        ElseIf Not nodeIDMuster = "" And jaldetoWebshopMusterkunden = True Then

                            ' IDMuster goes into the ID column, and the Muster-suffixed attributes
                            ' go into Kto and Matchcode. Standard is inserted as text like every
                            ' other value.
                            Sql = "INSERT INTO jaldetoWebshopMusterkunden(ID,Kto,Matchcode,Laenderkennung,Standard,Laenderkuerzel,Shopgruppe) VALUES('" & SqlText(nodeIDMuster) & "','" & SqlText(nodeKtoMuster) & "','" & SqlText(nodeMatchcodeMuster) & "','" & SqlText(nodeLaenderkennung) & "','" & SqlText(nodeStandard) & "','" & SqlText(nodeLaenderkuerzel) & "','" & SqlText(nodeShopgruppe) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        ElseIf Not nodeSprache = "" And jaldetoWebshopSprache = True Then

                            ' Language rows are written for the current Mandant, the same Mandant
                            ' whose rows were deleted before the loop.
                            Sql = "INSERT INTO jaldetoWebshopSprachen(Sprache,SprachID,Mandant) VALUES('" & SqlText(nodeSprache) & "','" & SqlText(nodeSprachIDSprache) & "'," & _mandant.Id & ")"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        ElseIf Not nodeVersandartWebshop = "" And jaldetoWebshopVersandabgleich = True Then

                            ' The Versandart attribute of a Versandabgleich element goes into the
                            ' Versandart column here. A Zahlungsabgleich element carries its own
                            ' value as VersandartZahlung, so the two sections never fill each
                            ' other's variable.
                            Sql = "INSERT INTO jaldetoWebshopVersandabgleich(VersandartWebshop,Versandart) VALUES('" & SqlText(nodeVersandartWebshop) & "','" & SqlText(nodeVersandartVersand) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        ElseIf Not nodeZahlungsartWebshop = "" And jaldetoWebshopZahlungsabgleich = True Then

                            ' ZahlungsartWebshop is the key. All five values are inserted as
                            ' quoted text, empty ones included.
                            Sql = "INSERT INTO jaldetoWebshopZahlungsabgleich(ZahlungsartWebshop,ZKD,Versandart,Lieferbedingung,Sachkonto) VALUES('" & SqlText(nodeZahlungsartWebshop) & "','" & SqlText(nodeZKD) & "','" & SqlText(nodeVersandartZahlung) & "','" & SqlText(nodeLieferbedingung) & "','" & SqlText(nodeSachkonto) & "')"
                            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(Sql)

                            ProgressBar.PerformStep()
                            ProgressBar.Refresh()
                            Me.Refresh()
                            i = i + 1

                        End If

                    End If
            End Select
        Loop

        ' Closing the reader releases its handle on the import file before the summary is built.
        MyXmlTextReader.Close()
        MyXmlTextReader = Nothing

        ' Closing the form does not end the method. The summary below still runs, and its message
        ' box appears after the form is gone.
        Me.Close()

        ' ErrorImport starts as Nothing, and each missing table appends its label with a leading
        ' space. If only Hersteller and Zahlungsabgleich were missing, it becomes " Hersteller
        ' Zahlungsabgleich", and the message reads "...Einstellung/en Hersteller Zahlungsabgleich
        ' erfolgreich!".
        Dim ErrorImport As String
        If jaldetoWebShopArtikelEigenschaftenSetsTable = False Then
            ErrorImport = " ArtikelEigenschaftenSets"
        End If
        If jaldetoWebshopAuswertungskennzeichen = False Then
            ErrorImport = ErrorImport & " Auswertungskennzeichen"
        End If
        If jaldetoWebshopDummykunden = False Then
            ErrorImport = ErrorImport & " Dummykunden"
        End If
        If jaldetoWebshopEinheiten = False Then
            ErrorImport = ErrorImport & " Preiseinheiten"
        End If
        If jaldetoWebshopHersteller = False Then
            ErrorImport = ErrorImport & " Hersteller"
        End If
        If jaldetoWebshopMusterkunden = False Then
            ErrorImport = ErrorImport & " Musterkunden"
        End If
        If jaldetoWebshopSprache = False Then
            ErrorImport = ErrorImport & " Subshop-Zuordnung"
        End If
        If jaldetoWebshopVersandabgleich = False Then
            ErrorImport = ErrorImport & " Versandabgleich"
        End If
        If jaldetoWebshopZahlungsabgleich = False Then
            ErrorImport = ErrorImport & " Zahlungsabgleich"
        End If

        ' In Visual Basic a Nothing string compares equal to "", so when every table existed this
        ' branch reports full success.
        If ErrorImport = "" Then
            MsgBox("Der Import war erfolgreich!", vbInformation + vbOKOnly, "Grundlagen Import")
        Else
            MsgBox("Der Import war bis auf die Einstellung/en" & ErrorImport & " erfolgreich!", vbInformation + vbOKOnly, "Grundlagen Import")
        End If

        Exit Sub

' Reached from any runtime error after On Error. The form closes first, then Err.Description is
' shown, and the method returns without the summary message.
errhandler:

        Me.Close()
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Writes the current settings to the XML file held in OrdnerPfad, making two passes over the
    ''' database. The first counts the rows for the progress display and checks which tables exist.
    ''' The second writes one element per row under the root element Einstellungen. Every attribute
    ''' name written here is one that Import accepts and dispatches on, so an exported file can be
    ''' imported again.
    ''' </summary>
    Public Sub Export(Pfad)

        Dim counter As Integer

        ' Any runtime error jumps to errhandler, which closes the form and shows the error text
        ' instead of the success message.
        On Error GoTo errhandler

        Dim Unicode As New System.Text.UnicodeEncoding
        ' UnicodeEncoding makes the file UTF-16, and WriteStartDocument later declares that
        ' encoding in the XML header. The file is created or overwritten here, before any table is
        ' checked.
        Dim MyXmlWriter As New XmlTextWriter(OrdnerPfad, Unicode)

        Me.Text = "Grundlageneinstellungen exportieren"

        Dim Sql As String
        Dim MyRecordSet As IGenericRecordset

        'ZaehleDatensaetze

        Sql = "SELECT * FROM KHKMandanten WHERE Mandant = " & _mandant.Id & " AND Eigenschaft > 71000 AND Eigenschaft < 73999"
        ' Only properties of the current Mandant whose Eigenschaft lies strictly between 71000 and
        ' 73999 are taken, so 71000 and 73999 themselves are excluded. The writing pass below and
        ' BackupBeforeImport use the same filter.
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        ' counter adds up the RecordCount of this property query and of a full SELECT on each
        ' existing table. The sum becomes ProgressBar.Maximum and the total shown in the label.
        counter = counter + MyRecordSet.RecordCount
        MyRecordSet.Close()

        Dim jaldetoWebshopArtikelEigenschaftenSetsTable As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopArtikelEigenschaftenSets'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        ' For an existing table, the catalog recordset is replaced by one over the table itself,
        ' and its RecordCount is added. A missing table only produces a message and a False flag,
        ' and its section is left out of the file.
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopArtikelEigenschaftenSets"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopArtikelEigenschaftenSetsTable = True
        Else
            ' Unlike Import, a missing table here is not named again at the end. The closing
            ' message reports success either way.
            MsgBox("Die Tabelle jaldetoWebshopArtikelEigenschaftenSets ist in der Datenbank nicht vorhanden.", vbInformation, "ArtikelEigenschaften")
            jaldetoWebshopArtikelEigenschaftenSetsTable = False
        End If

        Dim jaldetoWebshopAuswertungskennzeichen As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopAuswertungskennzeichen'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopAuswertungskennzeichen"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopAuswertungskennzeichen = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopAuswertungskennzeichen ist in der Datenbank nicht vorhanden.", vbInformation, "Auswertungskennzeichen")
            jaldetoWebshopAuswertungskennzeichen = False
        End If

        Dim jaldetoWebshopDummykunden As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopDummykunden'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopDummykunden"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopDummykunden = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopDummykunden ist in der Datenbank nicht vorhanden.", vbInformation, "Dummykunden-Konfiguration")
            jaldetoWebshopDummykunden = False
        End If

        Dim jaldetoWebshopEinheiten As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopEinheiten'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopEinheiten"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopEinheiten = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopEinheiten ist in der Datenbank nicht vorhanden.", vbInformation, "Preiseinheiten bearbeiten")
            jaldetoWebshopEinheiten = False
        End If

        Dim jaldetoWebshopHersteller As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopHersteller'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopHersteller"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopHersteller = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopHersteller ist in der Datenbank nicht vorhanden.", vbInformation, "Hersteller bearbeiten")
            jaldetoWebshopHersteller = False
        End If

        Dim jaldetoWebshopMusterkunden As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopMusterkunden'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopMusterkunden"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopMusterkunden = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopMusterkunden ist in der Datenbank nicht vorhanden.", vbInformation, "Kundenanlage")
            jaldetoWebshopMusterkunden = False
        End If

        Dim jaldetoWebshopSprache As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopSprachen'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopSprachen"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopSprache = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopSprachen ist in der Datenbank nicht vorhanden.", vbInformation, "Subshopzuordnung")
            jaldetoWebshopSprache = False
        End If

        Dim jaldetoWebshopVersandabgleich As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopVersandabgleich'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopVersandabgleich"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopVersandabgleich = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopVersandabgleich ist in der Datenbank nicht vorhanden.", vbInformation, "Versandabgleich")
            jaldetoWebshopVersandabgleich = False
        End If

        Dim jaldetoWebshopZahlungsabgleich As Boolean
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopZahlungsabgleich'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        If Not MyRecordSet.EOF Then
            Sql = "SELECT * FROM jaldetoWebshopZahlungsabgleich"
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)
            counter = counter + MyRecordSet.RecordCount
            MyRecordSet.Close()
            MyRecordSet = Nothing
            jaldetoWebshopZahlungsabgleich = True
        Else
            MsgBox("Die Tabelle jaldetoWebshopZahlungsabgleich ist in der Datenbank nicht vorhanden.", vbInformation, "Zahlungsabgleich")
            jaldetoWebshopZahlungsabgleich = False
        End If

        'ENDE ZaehleDatensaetze

        ProgressBar.Step = 1
        ' Maximum equals the counted rows and Step is 1, so each PerformStep below moves the bar
        ' by one row.
        ProgressBar.Maximum = counter

        With (MyXmlWriter)

            ' Indented output with four spaces puts each row element on its own line beneath the
            ' root.
            .Formatting = Formatting.Indented
            .Indentation = 4

            'Start Einstellungen
            .WriteStartDocument()
            ' The root element holds every row element. Import does not depend on its name, only
            ' on the fact that it has no attributes.
            .WriteStartElement("Einstellungen")

            'Grundlagenbereich - Start Einstellungen
            Sql = "SELECT * FROM KHKMandanten WHERE Mandant = " & _mandant.Id & " AND Eigenschaft > 71000 AND Eigenschaft < 73999"

            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)

            ' Row numbering restarts at 1 and continues across all sections, so at the twelfth row
            ' overall the label reads "[12 / 40]", not a number within the current section.
            ' Setting i also keeps Timer_Tick from starting the job again.
            i = 1
            Do While Not MyRecordSet.EOF

                lblAnzahl.Text = "[" & i & " / " & counter & "]"
                lblAnzahl.Visible = True

                .WriteStartElement("Eigenschaft")
                ' Bezeichnung and Eigenschaft are written from the raw column values, while Wert
                ' goes through ConversionHelper.ToString. On import, Eigenschaft is the lookup key
                ' and Wert the value written back.
                .WriteAttributeString("Bezeichnung", MyRecordSet("Bezeichnung"))
                .WriteAttributeString("Eigenschaft", MyRecordSet("Eigenschaft"))
                .WriteAttributeString("Wert", ConversionHelper.ToString(MyRecordSet("Wert")))
                .WriteEndElement()

                MyRecordSet.MoveNext()

                ' As in Import, the refresh calls repaint the bar and the label while this loop
                ' keeps the UI thread busy.
                ProgressBar.PerformStep()
                ProgressBar.Refresh()
                Me.Refresh()
                i = i + 1

            Loop
            'Ende Einstellungen
            MyRecordSet.Close()
            MyRecordSet = Nothing

            'ArtikelEigenschaftsets
            If jaldetoWebshopArtikelEigenschaftenSetsTable = True Then

                Sql = "SELECT * FROM jaldetoWebshopArtikelEigenschaftenSets"
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Artikeleigenschaften")
                    ' The name column is written as nameArtikel and ID as IDArtikel, keeping these
                    ' attribute names apart from those of other sections. Import recognises this
                    ' section by a non-empty nameArtikel.
                    .WriteAttributeString("nameArtikel", MyRecordSet("name"))
                    .WriteAttributeString("position", MyRecordSet("position"))
                    .WriteAttributeString("comparable", MyRecordSet("comparable"))
                    .WriteAttributeString("sortmode", MyRecordSet("sortmode"))
                    .WriteAttributeString("imShop", MyRecordSet("imShop"))
                    .WriteAttributeString("IDArtikel", ConversionHelper.ToString(MyRecordSet("ID")))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende ArtikelEigenschaften

            'Zuodnung Auswertungskennzeichen
            If jaldetoWebshopAuswertungskennzeichen = True Then

                Sql = "SELECT * FROM jaldetoWebshopAuswertungskennzeichen"
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Auswertungskennzeichen")
                    ' Both values pass through ConversionHelper.ToString before being written. On
                    ' import, a non-empty Schluessel selects the insert into this table.
                    .WriteAttributeString("Schluessel", ConversionHelper.ToString(MyRecordSet("Schluessel")))
                    .WriteAttributeString("ShopID", ConversionHelper.ToString(MyRecordSet("ShopID")))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Zuodnung Auswertungskennzeichen

            'Dummykunden
            If jaldetoWebshopDummykunden = True Then

                ' Only the current Mandant's Dummykunden are written. This matches Import, which
                ' deletes and refills just that Mandant's rows in this table.
                Sql = "SELECT * FROM jaldetoWebshopDummykunden WHERE Mandant = " & _mandant.Id

                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Dummykunden")
                    .WriteAttributeString("Zeichen", MyRecordSet("Zeichen"))
                    ' The Kto column is written as KtoDummy, while Hersteller and Musterkunden
                    ' write theirs as KtoHersteller and KtoMuster. On import, each of them
                    ' therefore lands in its own variable.
                    .WriteAttributeString("KtoDummy", MyRecordSet("Kto"))
                    .WriteAttributeString("MandantDummy", MyRecordSet("Mandant"))
                    .WriteAttributeString("MatchcodeDummy", ConversionHelper.ToString(MyRecordSet("Matchcode")))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'ENDE Dummykunden

            'Einheiten
            If jaldetoWebshopEinheiten = True Then

                Sql = "SELECT * FROM jaldetoWebshopEinheiten"

                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Einheiten")
                    .WriteAttributeString("EinheitID", MyRecordSet("EinheitID"))
                    .WriteAttributeString("Mengeneinheit", MyRecordSet("Mengeneinheit"))
                    .WriteAttributeString("UnitID", MyRecordSet("UnitID"))
                    .WriteAttributeString("UnitBez", ConversionHelper.ToString(MyRecordSet("UnitBez")))
                    ' The SprachID column is written as SprachIDEinheit, distinct from
                    ' SprachIDSprache in the Sprachen section.
                    .WriteAttributeString("SprachIDEinheit", MyRecordSet("SprachID"))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Einheiten

            'Hersteller
            If jaldetoWebshopHersteller = True Then

                ' Filtered by the current Mandant, the same scope that Import clears and refills
                ' for this table.
                Sql = "SELECT * FROM jaldetoWebshopHersteller WHERE Mandant = " & _mandant.Id

                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Hersteller")
                    .WriteAttributeString("HerstellerID", MyRecordSet("HerstellerID"))
                    .WriteAttributeString("NameHersteller", ConversionHelper.ToString(MyRecordSet("Name")))
                    .WriteAttributeString("MandantHersteller", MyRecordSet("Mandant"))
                    .WriteAttributeString("KtoHersteller", ConversionHelper.ToString(MyRecordSet("Kto")))
                    .WriteAttributeString("MatchcodeHersteller", ConversionHelper.ToString(MyRecordSet("Matchcode")))
                    .WriteAttributeString("Link", ConversionHelper.ToString(MyRecordSet("Link")))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Hersteller

            'Musterkunden
            If jaldetoWebshopMusterkunden = True Then

                Sql = "SELECT * FROM jaldetoWebshopMusterkunden"

                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Musterkunden")
                    ' IDMuster is the key attribute of this section. Import inserts a Musterkunden
                    ' row only when IDMuster is non-empty.
                    .WriteAttributeString("IDMuster", MyRecordSet("ID"))
                    .WriteAttributeString("KtoMuster", MyRecordSet("Kto"))
                    .WriteAttributeString("MatchcodeMuster", ConversionHelper.ToString(MyRecordSet("Matchcode")))
                    .WriteAttributeString("Laenderkennung", ConversionHelper.ToString(MyRecordSet("Laenderkennung")))
                    .WriteAttributeString("Standard", ConversionHelper.ToString(MyRecordSet("Standard")))
                    .WriteAttributeString("Laenderkuerzel", ConversionHelper.ToString(MyRecordSet("Laenderkuerzel")))
                    .WriteAttributeString("Shopgruppe", ConversionHelper.ToString(MyRecordSet("Shopgruppe")))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Musterkunden

            'Sprachen
            If jaldetoWebshopSprache = True Then

                ' As with Dummykunden and Hersteller, only the current Mandant's language rows go
                ' into the file.
                Sql = "SELECT * FROM jaldetoWebshopSprachen WHERE Mandant = " & _mandant.Id

                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Sprachen")
                    .WriteAttributeString("Sprache", MyRecordSet("Sprache"))
                    .WriteAttributeString("SprachIDSprache", ConversionHelper.ToString(MyRecordSet("SprachID")))
                    .WriteAttributeString("MandantSprache", ConversionHelper.ToString(MyRecordSet("Mandant")))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Subshopzuordnung

            'Versandabgleich
            If jaldetoWebshopVersandabgleich = True Then

                Sql = "SELECT * FROM jaldetoWebshopVersandabgleich"

                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Versandabgleich")
                    .WriteAttributeString("VersandartWebshop", MyRecordSet("VersandartWebshop"))
                    ' Versandart keeps its column name here. The Zahlungsabgleich section below
                    ' writes its own Versandart column as VersandartZahlung.
                    .WriteAttributeString("Versandart", MyRecordSet("Versandart"))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Versandabgleich

            'Zahlungsabgleich
            If jaldetoWebshopZahlungsabgleich = True Then

                Sql = "SELECT * FROM jaldetoWebshopZahlungsabgleich"

                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF

                    lblAnzahl.Text = "[" & i & " / " & counter & "]"

                    .WriteStartElement("Zahlungsabgleich")
                    .WriteAttributeString("ZahlungsartWebshop", MyRecordSet("ZahlungsartWebshop"))
                    .WriteAttributeString("ZKD", MyRecordSet("ZKD"))
                    ' Written as VersandartZahlung so that Import keeps it apart from the
                    ' Versandart attribute of Versandabgleich rows.
                    .WriteAttributeString("VersandartZahlung", MyRecordSet("Versandart"))
                    .WriteAttributeString("Lieferbedingung", MyRecordSet("Lieferbedingung"))
                    .WriteAttributeString("Sachkonto", ConversionHelper.ToString(MyRecordSet("Sachkonto")))
                    .WriteEndElement()

                    MyRecordSet.MoveNext()

                    ProgressBar.PerformStep()
                    ProgressBar.Refresh()
                    Me.Refresh()
                    i = i + 1

                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Zahlungsabgleich

            'Ende Einstellungen
            .WriteEndElement()
            ' Closing the writer after the root's end tag flushes the document to disk. Only then
            ' is the file complete.
            .Close()
        End With

        ' The success message follows once writing is done, even when some tables were missing and
        ' their sections left out.
        Me.Close()
        MsgBox("Der Export war erfolgreich", vbInformation + vbOKOnly, "Grundlagen Export")
        Exit Sub

' Reached from any runtime error after On Error. The form closes, the error text is shown, and the
' success message is skipped.
errhandler:

        Me.Close()
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Writes the same XML layout as Export to BackupPfad, but without a progress display and
    ''' without messages about missing tables. Because it uses the same attribute names, the
    ''' resulting file can itself be fed to Import later to restore the settings as they were before
    ''' the import.
    ''' </summary>
    Private Sub BackupBeforeImport(Backup)

        On Error GoTo errhandler

        ' An empty backup path turns the backup off. Import then goes straight on to its structure
        ' check.
        If BackupPfad = "" Then
            Exit Sub
        End If

        Dim Unicode As New System.Text.UnicodeEncoding
        ' The backup file is created or overwritten as UTF-16, the same as the export file.
        Dim MyXmlWriter As New XmlTextWriter(BackupPfad, Unicode)

        Dim Sql As String
        Dim MyRecordSet As IGenericRecordset

        'Test ob Belege exportiert werden KÖNNEN, d.h. ob die Tabellen in der DB existieren
        'Artikeleigenschaftssets
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopArtikelEigenschaftenSets'"
        ' The nine existence checks here only set flags. Unlike Export they count no rows, since
        ' no progress total is needed.
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebShopArtikelEigenschaftenSetsTable As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebShopArtikelEigenschaftenSetsTable = True
        Else
            jaldetoWebShopArtikelEigenschaftenSetsTable = False
        End If

        'Auswertungskennzeichen
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopAuswertungskennzeichen'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopAuswertungskennzeichen As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebshopAuswertungskennzeichen = True
        Else
            jaldetoWebshopAuswertungskennzeichen = False
        End If

        'Dummykunden
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopDummykunden'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopDummykunden As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebshopDummykunden = True
        Else
            jaldetoWebshopDummykunden = False
        End If

        'Einheiten
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopEinheiten'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopEinheiten As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebshopEinheiten = True
        Else
            jaldetoWebshopEinheiten = False
        End If

        'Hersteller
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopHersteller'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopHersteller As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebshopHersteller = True
        Else
            jaldetoWebshopHersteller = False
        End If

        'Musterkunden
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopMusterkunden'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopMusterkunden As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebshopMusterkunden = True
        Else
            jaldetoWebshopMusterkunden = False
        End If

        'Subshops
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopSprachen'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopSprache As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebshopSprache = True
        Else
            jaldetoWebshopSprache = False
        End If

        'Versandabgleich
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopVersandabgleich'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopVersandabgleich As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebshopVersandabgleich = True
        Else
            jaldetoWebshopVersandabgleich = False
        End If

        'Zahlungsabgleich
        Sql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='jaldetoWebshopZahlungsabgleich'"
        MyRecordSet = New GenericRecordset(_mandant.MainDevice)
        MyRecordSet.Open(Sql, 0)
        Dim jaldetoWebshopZahlungsabgleich As Boolean

        If Not MyRecordSet.EOF Then
            jaldetoWebshopZahlungsabgleich = True
        Else
            jaldetoWebshopZahlungsabgleich = False
        End If

        'ENDE Test ob Belege exportiert werden KÖNNEN, d.h. ob die Tabellen in der DB existieren

        With (MyXmlWriter)

            .Formatting = Formatting.Indented
            .Indentation = 4

            'Start Einstellungen
            .WriteStartDocument()
            .WriteStartElement("Einstellungen")

            'Grundlagenbereich - Start Einstellungen
            Sql = "SELECT * FROM KHKMandanten WHERE Mandant = " & _mandant.Id & " AND Eigenschaft > 71000 AND Eigenschaft < 73999"
            ' Same property range as Export, so a backup and an export of the same database hold
            ' the same property elements.
            MyRecordSet = New GenericRecordset(_mandant.MainDevice)
            MyRecordSet.Open(Sql, 0)

            ' Writes one element per property row with the same three attributes as Export, so
            ' Import can restore Wert by looking up Eigenschaft.
            Do While Not MyRecordSet.EOF

                .WriteStartElement("Eigenschaft")
                .WriteAttributeString("Bezeichnung", MyRecordSet("Bezeichnung"))
                .WriteAttributeString("Eigenschaft", MyRecordSet("Eigenschaft"))
                .WriteAttributeString("Wert", ConversionHelper.ToString(MyRecordSet("Wert")))
                .WriteEndElement()
                MyRecordSet.MoveNext()

            Loop
            'Ende Einstellungen
            MyRecordSet.Close()
            MyRecordSet = Nothing

            'ArtikelEigenschaftsets
            If jaldetoWebShopArtikelEigenschaftenSetsTable = True Then
                ' Same attribute names as in Export, so restoring the backup sends these rows
                ' through the nameArtikel branch of Import.
                Sql = "SELECT * FROM jaldetoWebshopArtikelEigenschaftenSets"
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Artikeleigenschaften")
                    .WriteAttributeString("nameArtikel", MyRecordSet("name"))
                    .WriteAttributeString("position", MyRecordSet("position"))
                    .WriteAttributeString("comparable", MyRecordSet("comparable"))
                    .WriteAttributeString("sortmode", MyRecordSet("sortmode"))
                    .WriteAttributeString("imShop", MyRecordSet("imShop"))
                    .WriteAttributeString("IDArtikel", ConversionHelper.ToString(MyRecordSet("ID")))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop
                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende ArtikelEigenschaften

            'Zuodnung Auswertungskennzeichen
            If jaldetoWebshopAuswertungskennzeichen = True Then

                Sql = "SELECT * FROM jaldetoWebshopAuswertungskennzeichen"
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Auswertungskennzeichen")
                    .WriteAttributeString("Schluessel", ConversionHelper.ToString(MyRecordSet("Schluessel")))
                    .WriteAttributeString("ShopID", ConversionHelper.ToString(MyRecordSet("ShopID")))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Zuodnung Auswertungskennzeichen

            'Dummykunden
            If jaldetoWebshopDummykunden = True Then

                ' Limited to the current Mandant, so restoring this backup refills exactly the
                ' rows that Import deletes for that Mandant.
                Sql = "SELECT * FROM jaldetoWebshopDummykunden WHERE Mandant = " & _mandant.Id
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Dummykunden")
                    .WriteAttributeString("Zeichen", MyRecordSet("Zeichen"))
                    .WriteAttributeString("KtoDummy", MyRecordSet("Kto"))
                    .WriteAttributeString("MandantDummy", MyRecordSet("Mandant"))
                    .WriteAttributeString("MatchcodeDummy", ConversionHelper.ToString(MyRecordSet("Matchcode")))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop
                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'ENDE Dummykunden

            'Einheiten
            If jaldetoWebshopEinheiten = True Then

                Sql = "SELECT * FROM jaldetoWebshopEinheiten"
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Einheiten")
                    .WriteAttributeString("EinheitID", MyRecordSet("EinheitID"))
                    .WriteAttributeString("Mengeneinheit", MyRecordSet("Mengeneinheit"))
                    .WriteAttributeString("UnitID", MyRecordSet("UnitID"))
                    .WriteAttributeString("UnitBez", ConversionHelper.ToString(MyRecordSet("UnitBez")))
                    .WriteAttributeString("SprachIDEinheit", MyRecordSet("SprachID"))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Einheiten

            'Hersteller
            If jaldetoWebshopHersteller = True Then

                ' Same Mandant filter as for Dummykunden, matching the per-Mandant delete in
                ' Import.
                Sql = "SELECT * FROM jaldetoWebshopHersteller WHERE Mandant = " & _mandant.Id
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Hersteller")
                    .WriteAttributeString("HerstellerID", MyRecordSet("HerstellerID"))
                    .WriteAttributeString("NameHersteller", ConversionHelper.ToString(MyRecordSet("Name")))
                    .WriteAttributeString("MandantHersteller", MyRecordSet("Mandant"))
                    .WriteAttributeString("KtoHersteller", ConversionHelper.ToString(MyRecordSet("Kto")))
                    .WriteAttributeString("MatchcodeHersteller", ConversionHelper.ToString(MyRecordSet("Matchcode")))
                    .WriteAttributeString("Link", ConversionHelper.ToString(MyRecordSet("Link")))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Hersteller

            'Musterkunden
            If jaldetoWebshopMusterkunden = True Then

                Sql = "SELECT * FROM jaldetoWebshopMusterkunden"
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Musterkunden")
                    .WriteAttributeString("IDMuster", MyRecordSet("ID"))
                    .WriteAttributeString("KtoMuster", MyRecordSet("Kto"))
                    .WriteAttributeString("MatchcodeMuster", ConversionHelper.ToString(MyRecordSet("Matchcode")))
                    .WriteAttributeString("Laenderkennung", ConversionHelper.ToString(MyRecordSet("Laenderkennung")))
                    .WriteAttributeString("Standard", ConversionHelper.ToString(MyRecordSet("Standard")))
                    .WriteAttributeString("Laenderkuerzel", ConversionHelper.ToString(MyRecordSet("Laenderkuerzel")))
                    .WriteAttributeString("Shopgruppe", ConversionHelper.ToString(MyRecordSet("Shopgruppe")))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop
                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Musterkunden

            'Sprachen
            If jaldetoWebshopSprache = True Then

                ' Again only the current Mandant's rows, the part of jaldetoWebshopSprachen that
                ' Import clears.
                Sql = "SELECT * FROM jaldetoWebshopSprachen WHERE Mandant = " & _mandant.Id
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Sprachen")
                    .WriteAttributeString("Sprache", MyRecordSet("Sprache"))
                    .WriteAttributeString("SprachIDSprache", ConversionHelper.ToString(MyRecordSet("SprachID")))
                    .WriteAttributeString("MandantSprache", ConversionHelper.ToString(MyRecordSet("Mandant")))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop
                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Subshopzuordnung

            'Versandabgleich
            If jaldetoWebshopVersandabgleich = True Then

                Sql = "SELECT * FROM jaldetoWebshopVersandabgleich"
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Versandabgleich")
                    .WriteAttributeString("VersandartWebshop", MyRecordSet("VersandartWebshop"))
                    .WriteAttributeString("Versandart", MyRecordSet("Versandart"))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Versandabgleich

            'Zahlungsabgleich
            If jaldetoWebshopZahlungsabgleich = True Then

                Sql = "SELECT * FROM jaldetoWebshopZahlungsabgleich"
                MyRecordSet = New GenericRecordset(_mandant.MainDevice)
                MyRecordSet.Open(Sql, 0)

                Do While Not MyRecordSet.EOF
                    .WriteStartElement("Zahlungsabgleich")
                    .WriteAttributeString("ZahlungsartWebshop", MyRecordSet("ZahlungsartWebshop"))
                    .WriteAttributeString("ZKD", MyRecordSet("ZKD"))
                    .WriteAttributeString("VersandartZahlung", MyRecordSet("Versandart"))
                    .WriteAttributeString("Lieferbedingung", MyRecordSet("Lieferbedingung"))
                    .WriteAttributeString("Sachkonto", ConversionHelper.ToString(MyRecordSet("Sachkonto")))
                    .WriteEndElement()
                    MyRecordSet.MoveNext()
                Loop

                MyRecordSet.Close()
                MyRecordSet = Nothing
            End If
            'Ende Zahlungsabgleich

            'Ende Einstellungen
            .WriteEndElement()
            ' Closing the writer completes the backup file before control returns to Import.
            .Close()
        End With

        ' Returning normally lets Import go on with its structure check.
        Exit Sub

' An error while writing the backup closes the form and shows the message. Control then returns to
' Import, which carries on with its next step.
errhandler:

        Me.Close()
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        Exit Sub
    End Sub

End Class
