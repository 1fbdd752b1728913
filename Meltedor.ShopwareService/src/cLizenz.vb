Imports System.IO
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports Sagede.OfficeLine.Shared
Imports Sagede.OfficeLine.Data.Devices.Main
Imports Sagede.OfficeLine.Data
Imports Sagede.Core.Logging
Imports System.Net
Imports Microsoft.VisualBasic.Logging
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Engine
Imports System.Configuration.Install.AssemblyInstaller
''' <summary>
''' Checks which webshop service features the client is licensed for, and creates the database
''' objects the service relies on. The constructor runs in a fixed order: Setup creates any missing
''' log, schedule and stock snapshot tables, views, procedures and license rows; CleanLog trims the
''' log; the customer number is read from the client serial number; PruefeBerechtigung then
''' refreshes and reads the license. The license text and the date of its last refresh are stored
''' encoded in the Bezeichnung of the 'Funk-Serv' and 'Liz-Serv' KHKGruppen rows. LizenzUpdate
''' writes them with EncodeString, and they are read back through DecodeString. The four feature
''' flags come from the last three characters of the decoded license text and are exposed through
''' the read-only accessor functions.
''' </summary>
Public Class cLizenz
    ''' <summary>
    ''' Client whose main device connection every query in this class runs on.
    ''' </summary>
    Private _Mandant As Mandant
    ''' <summary>
    ''' Set by get_ServerDate: False when the license service supplied the date, True when it fell
    ''' back to NTP. Lizenzupdate_pruefen reads it to choose its refresh interval.
    ''' </summary>
    Private FehlerTime As Boolean = False
    ''' <summary>
    ''' Feature flags start as False. Only a successful PruefeBerechtigung changes them, and when it
    ''' fails they keep their previous values.
    ''' </summary>
    Private bLizenzService As Boolean = False
    Private bLizenzLagerbestand As Boolean = False
    Private bLizenzArtikel As Boolean = False
    Private bLizenzBestellungen As Boolean = False
    ''' <summary>
    ''' Customer number, taken from the serial number text before its first dot.
    ''' </summary>
    Private sKundenNr As String

    ''' <summary>
    ''' The accessors only report the flags last set by PruefeBerechtigung; they trigger no check of
    ''' their own.
    ''' </summary>
    Public Function LizenzService() As Boolean
        Return bLizenzService
    End Function
    Public Function LizenzLagerbestand() As Boolean
        Return bLizenzLagerbestand
    End Function
    Public Function LizenzArtikel() As Boolean
        Return bLizenzArtikel
    End Function
    Public Function LizenzBestellungen() As Boolean
        Return bLizenzBestellungen
    End Function

    ''' <summary>
    ''' Construction queries the database and may contact the license service, so it can be slow. It
    ''' also fails if the serial number has no dot.
    ''' </summary>
    Public Sub New(oMandant As Mandant)
        _Mandant = oMandant
        ' Setup runs before CleanLog so the log table exists by the time old rows are deleted from
        ' it.
        Setup()
        CleanLog()

        ' Example: serial "12345.678" gives iPoint 4 and customer number "12345". With no dot,
        ' InStr returns 0, Mid receives length -1 and throws, and the constructor fails.
        Dim iPoint As Integer = InStr(_Mandant.License.FullSerialNumber, ".")
        sKundenNr = Mid(_Mandant.License.FullSerialNumber, 1, iPoint - 1)

        ' The version is fixed here. The Boolean result is discarded; only the flags it sets are
        ' used.
        PruefeBerechtigung(sKundenNr, "7.1.2")
    End Sub
    ''' <summary>
    ''' Removes log rows older than 14 days. Any failure, such as a missing table, is ignored.
    ''' </summary>
    Private Sub CleanLog()
        Try
            Dim sSQL As String = "DELETE FROM jaldetoWebshopServiceLog WHERE DATEDIFF(day,Zeitpunkt,GETDATE())>14"
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Idempotent setup: each object is created only if its catalog lookup returns no name, so
    ''' repeated runs change nothing that already exists. Each step has its own Try, so one failing
    ''' step does not stop the steps after it.
    ''' </summary>
    Private Sub Setup()
        Dim conn As IGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim d As New GenericDataLookup(conn)
        Dim sSQL As String

        ' The outer Try also catches exceptions thrown by InsertLog in the inner Catch. In SQL log
        ' mode that happens when the log table itself could not be created.
        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.tables", "name='jaldetoWebshopServiceLog'")) = "" Then
                Try
                    ' Log table that InsertLog writes to when SQL logging is enabled.
                    sSQL = "CREATE TABLE [dbo].[jaldetoWebshopServiceLog]([LogID] [bigint] IDENTITY(1,1) NOT NULL," &
                           "[Event] [varchar](250) NOT NULL," &
                           "[Zeitpunkt] [datetime] NOT NULL," &
                           "[Message] [text] NOT NULL " &
                           ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die Tabelle jaldetoWebshopServiceLog wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die Tabelle jaldetoWebshopServiceLog konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            ' Schedule table with one row per service function, keyed by Index.
            If ConversionHelper.ToString(d.GetString("name", "sys.tables", "name='jaldetoWebshopService'")) = "" Then
                Try
                    sSQL = "CREATE TABLE [dbo].[jaldetoWebshopService]([Index] [int] NOT NULL," &
                           "[Funktion] [varchar](50) NOT NULL," &
                           "[ZeitVon] [varchar](50) NULL," &
                           "[ZeitBis] [varchar](50) NULL, " &
                           "[TimerMinuten] [int] NULL," &
                           "[Ruhemodus] [int] NULL," &
                           "[Aktiv] [dbo].[KHKBoolean] NULL, " &
                           "CONSTRAINT [PK_jaldetoWebshopService] PRIMARY KEY CLUSTERED (" &
                           "[Index] Asc " &
                           ")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]" &
                           ") ON [PRIMARY]"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die Tabelle jaldetoWebshopService wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die Tabelle jaldetoWebshopService konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            ' The four seeding steps form a chain. Each step checks for exactly the row count left
            ' by the previous step, so an empty table receives rows 1 to 4 in one run, and a table
            ' with two rows receives only rows 3 and 4. If one insert fails, the later counts no
            ' longer match, and the remaining rows wait for the next run.
            If ConversionHelper.ToInt32(d.RowCount("jaldetoWebshopService")) = 0 Then
                Try
                    sSQL = "INSERT INTO jaldetoWebshopService([Index],Funktion,ZeitVon,ZeitBis,TimerMinuten,Ruhemodus,Aktiv) VALUES(1,'Lagerbestände','07:00 Uhr','20:00 Uhr',10,3,0)"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "jaldetoWebshopService -Lagerbestände- wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "jaldetoWebshopService -Lagerbestände- konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToInt32(d.RowCount("jaldetoWebshopService")) = 1 Then
                Try
                    ' Rows 2 and 3 omit ZeitBis and TimerMinuten, which are nullable, so those
                    ' columns stay NULL.
                    sSQL = "INSERT INTO jaldetoWebshopService([Index],Funktion,ZeitVon,Ruhemodus,Aktiv) VALUES(2,'UpdateArtikel','22:00 Uhr',3,0)"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                    InsertLog("Setup", "jaldetoWebshopService -UpdateArtikel- wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "jaldetoWebshopService -UpdateArtikel- konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToInt32(d.RowCount("jaldetoWebshopService")) = 2 Then
                Try
                    sSQL = "INSERT INTO jaldetoWebshopService([Index],Funktion,ZeitVon,Ruhemodus,Aktiv) VALUES(3,'InsertArtikel','22:00 Uhr',3,0)"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
                    InsertLog("Setup", "jaldetoWebshopService -InsertArtikel- wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "jaldetoWebshopService -InsertArtikel- konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToInt32(d.RowCount("jaldetoWebshopService")) = 3 Then
                Try
                    sSQL = "INSERT INTO jaldetoWebshopService([Index],Funktion,ZeitVon,ZeitBis,TimerMinuten,Ruhemodus,Aktiv) VALUES(4,'Bestellungen','07:00 Uhr','20:00 Uhr',10,3,0)"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "jaldetoWebshopService -Bestellungen- wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "jaldetoWebshopService -Bestellungen- konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            ' The Funk-Serv row is created without a Bezeichnung. Until LizenzUpdate fills it,
            ' PruefeBerechtigung finds it empty and returns False.
            If ConversionHelper.ToString(d.GetString("Gruppe", "KHKGruppen", "Gruppe='Funk-Serv' AND Typ=50100 AND Mandant=" & _Mandant.Id & "")) = "" Then
                Try
                    sSQL = "INSERT INTO KHKGruppen(Typ,Gruppe,Mandant) VALUES(50100,'Funk-Serv'," & _Mandant.Id & ")"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Lizenz-Felder wurden angelegt (KHKGruppen - Funk-Serv)")
                Catch ex As Exception
                    InsertLog("Setup", "Lizenz-Felder konnten nicht angelegt werden (KHKGruppen - Funk-Serv)")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("Gruppe", "KHKGruppen", "Gruppe='Liz-Serv' AND Typ=50100 AND Mandant=" & _Mandant.Id & "")) = "" Then
                Try
                    ' Liz-Serv is seeded with an encoded date far in the past, so the first check
                    ' sees at least one elapsed day and triggers a refresh. Apostrophes in the
                    ' encoded text are doubled because the encoded characters can be any code,
                    ' including a quote.
                    sSQL = "INSERT INTO KHKGruppen(Typ,Gruppe,Mandant,Bezeichnung) VALUES(50100,'Liz-Serv'," & _Mandant.Id & ",'" & Replace(EncodeString("01.01.1970", "ENCODING_KEY_PLACEHOLDER"), "'", "''") & "')"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Lizenz-Felder wurden angelegt (KHKGruppen - Liz-Serv)")
                Catch ex As Exception
                    InsertLog("Setup", "Lizenz-Felder konnten nicht angelegt werden (KHKGruppen - Liz-Serv)")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.tables", "name='tswiWebshopLagerbestand'")) = "" Then
                Try
                    ' Stock snapshot table. Its column order must match
                    ' viewswiWebshopLagerbestand, because the procedure refills it with SELECT *.
                    sSQL = "CREATE TABLE [dbo].[tswiWebshopLagerbestand](" &
                           "[Mandant] [smallint] NOT NULL, " &
                           "[Artikelnummer] [varchar](31) NOT NULL, " &
                           "[AuspraegungID] [int] NOT NULL, " &
                           "[Lagerbestand] [money] NULL, " &
                           "[PlatzID] [smallint] NOT NULL " &
                           ") ON [PRIMARY]"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die Tabelle tswiWebshopLagerbestand wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die Tabelle tswiWebshopLagerbestand konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.tables", "name='tswiWebshopLagerbestandDiff'")) = "" Then
                Try
                    ' Holds only the rows the procedure found new or changed since the last
                    ' snapshot; the procedure truncates it on every run.
                    sSQL = "CREATE TABLE [dbo].[tswiWebshopLagerbestandDiff](" &
                           "[Mandant] [smallint] NOT NULL, " &
                           "[Artikelnummer] [varchar](31) NOT NULL, " &
                           "[AuspraegungID] [int] NOT NULL, " &
                           "[Lagerbestand] [money] NULL, " &
                           ") ON [PRIMARY]"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die Tabelle tswiWebshopLagerbestandDiff wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die Tabelle tswiWebshopLagerbestandDiff konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.tables", "name='tswiWebshopLagerbestandDispo'")) = "" Then
                Try
                    ' Snapshot table for the dispo-based stock, refilled by
                    ' spswiWebshopLagerbestaende_Dispo.
                    sSQL = "CREATE TABLE [dbo].[tswiWebshopLagerbestandDispo](" &
                           "[Mandant] [smallint] NOT NULL, " &
                           "[Artikelnummer] [varchar](31) NOT NULL, " &
                           "[AuspraegungID] [int] NOT NULL, " &
                           "[Lagerbestand] [money] NULL, " &
                           ") ON [PRIMARY]"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die Tabelle tswiWebshopLagerbestandDispo wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die Tabelle tswiWebshopLagerbestandDispo konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.tables", "name='tswiWebshopLagerbestandDiffDispo'")) = "" Then
                Try
                    ' Receives the new or changed dispo-based stock rows from the last run of
                    ' spswiWebshopLagerbestaende_Dispo.
                    sSQL = "CREATE TABLE [dbo].[tswiWebshopLagerbestandDiffDispo](" &
                           "[Mandant] [smallint] NOT NULL, " &
                           "[Artikelnummer] [varchar](31) NOT NULL, " &
                           "[AuspraegungID] [int] NOT NULL, " &
                           "[Lagerbestand] [money] NULL, " &
                           ") ON [PRIMARY]"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die Tabelle tswiWebshopLagerbestandDiffDispo wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die Tabelle tswiWebshopLagerbestandDiffDispo konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.views", "name='viewswiWebshopLagerbestand'")) = "" Then
                Try
                    ' Current stock summed per client, article, variant and storage place.
                    sSQL = "CREATE VIEW [dbo].[viewswiWebshopLagerbestand] AS SELECT Mandant, Artikelnummer, AuspraegungID, SUM(Bestand) AS Lagerbestand, PlatzID FROM KHKLagerplatzbestaende GROUP BY Mandant, Artikelnummer, AuspraegungID, PlatzID"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die View viewswiWebshopLagerbestand wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die View viewswiWebshopLagerbestand konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.views", "name='viewswiWebshopLagerbestandDispo'")) = "" Then
                Try
                    ' The lager part sums stock per variant, scaled by (IstSperrlager + 1), the
                    ' absolute IstDispoLager flag and the unit conversion factor; missing values
                    ' count as 0 or 1. The dispo sums are then added, and negative totals are
                    ' clamped. Example: stock 10 plus a dispo sum of -12 gives -2, which is
                    ' reported as 0.
                    sSQL = "CREATE VIEW [dbo].[viewswiWebshopLagerbestandDispo] AS With " &
                           "dispo AS (" &
                           "Select d.Mandant,d.Artikelnummer,d.AuspraegungID,sum(d.Menge) Dispo " &
                           "FROM KHKDispoArtikel d " &
                           "GROUP BY d.Mandant,d.Artikelnummer,d.AuspraegungID" &
                           ")," &
                           "lager AS (" &
                           "SELECT a.Mandant,a.Artikelnummer,av.AuspraegungID,sum(isnull(b.Bestand, 0) * (isnull(o.IstSperrlager, 0) + 1) * abs(isnull(o.IstDispoLager, 1)) * isnull(a.UmrechnungsFaktorLME, 1)) Lagerbestand " &
                           "FROM KHKArtikel a INNER JOIN KHKArtikelVarianten av ON a.Mandant = av.Mandant " &
                           "And a.Artikelnummer = av.Artikelnummer " &
                           "LEFT JOIN KHKLagerplatzbestaende b ON av.Mandant = b.Mandant " &
                           "AND av.Artikelnummer = b.Artikelnummer " &
                           "AND av.AuspraegungID = b.AuspraegungID " &
                           "LEFT JOIN KHKLagerorte o ON b.Mandant = o.Mandant" & vbTab & "AND b.Lagerkennung = o.Lagerkennung " &
                           "GROUP BY a.Mandant,a.Artikelgruppe,a.Artikelnummer,av.AuspraegungID) " &
                           "SELECT l.Mandant,l.Artikelnummer,l.AuspraegungID,CASE WHEN l.Lagerbestand + isnull(d.Dispo, 0) < 0 THEN 0 ELSE l.Lagerbestand + isnull(d.Dispo, 0) END Lagerbestand " &
                           "FROM lager l " &
                           "LEFT JOIN dispo d " &
                           "ON l.Mandant = d.Mandant " &
                           "AND l.Artikelnummer = d.Artikelnummer " &
                           "AND l.AuspraegungID = d.AuspraegungID"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die View viewswiWebshopLagerbestandDispo wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die View viewswiWebshopLagerbestandDispo konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.procedures", "name='spswiWebshopLagerbestaende'")) = "" Then
                Try
                    ' Compares the view with the snapshot and writes new or changed rows to the
                    ' diff table, restricted to the place IDs in @platzid. That list text is
                    ' spliced into IN (...), and the value written is the stock summed over those
                    ' places. Afterwards the snapshot is replaced with the whole view, so the next
                    ' run compares against this one.
                    sSQL = "CREATE procedure [dbo].[spswiWebshopLagerbestaende](@mandant varchar(3), @platzid varchar(250)) " &
                           "as " &
                           "begin " &
                           "set nocount on; " &
                           "DECLARE @qry varchar(8000); " &
                           "TRUNCATE TABLE tswiWebshopLagerbestandDiff; " &
                           "set @qry = N'select a.Mandant,a.Artikelnummer,a.AuspraegungID,(SELECT SUM(Bestand) FROM KHKLagerplatzbestaende WHERE Mandant=' + @mandant + ' AND Artikelnummer=a.Artikelnummer AND AuspraegungID=a.AuspraegungID AND PlatzID IN (' + @platzid + ')) AS Lagerbestand FROM viewswiWebshopLagerbestand a LEFT join tswiWebshopLagerbestand t on a.Mandant=t.Mandant and a.Artikelnummer=t.Artikelnummer and a.AuspraegungID=t.AuspraegungID AND a.PlatzID=t.PlatzID where (t.Mandant IS NULL or a.Lagerbestand <> t.Lagerbestand) AND a.PlatzID IN (' + @platzid + ')'; " &
                           "insert into tswiWebshopLagerbestandDiff EXEC(@qry); " &
                           "TRUNCATE TABLE tswiWebshopLagerbestand; " &
                           "INSERT INTO tswiWebshopLagerbestand SELECT * FROM viewswiWebshopLagerbestand a; " &
                           "end"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die SP spswiWebshopLagerbestaende wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die SP spswiWebshopLagerbestaende konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

        Try
            If ConversionHelper.ToString(d.GetString("name", "sys.procedures", "name='spswiWebshopLagerbestaende_Dispo'")) = "" Then
                Try
                    ' Same snapshot-and-diff cycle as the other procedure, but over the dispo
                    ' view, without a place filter and without dynamic SQL.
                    sSQL = "CREATE procedure [dbo].[spswiWebshopLagerbestaende_Dispo](@mandant smallint) " &
                           "as " &
                           "begin " &
                           "set nocount on; " &
                           "TRUNCATE TABLE tswiWebshopLagerbestandDiffDispo; " &
                           "insert into tswiWebshopLagerbestandDiffDispo select" & vbTab & "a.Mandant,a.Artikelnummer,a.AuspraegungID,a.Lagerbestand from viewswiWebshopLagerbestandDispo a left join tswiWebshopLagerbestandDispo t on a.Mandant=t.Mandant and a.Artikelnummer=t.Artikelnummer and a.AuspraegungID=t.AuspraegungID where t.Mandant IS NULL or a.Lagerbestand <> t.Lagerbestand; " &
                           "TRUNCATE TABLE tswiWebshopLagerbestandDispo; " &
                           "INSERT INTO tswiWebshopLagerbestandDispo SELECT * FROM viewswiWebshopLagerbestandDispo; " &
                           "end"
                    CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

                    InsertLog("Setup", "Die SP spswiWebshopLagerbestaende_Dispo wurde angelegt")
                Catch ex As Exception
                    InsertLog("Setup", "Die SP spswiWebshopLagerbestaende_Dispo konnte nicht angelegt werden")
                End Try
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Refreshes the stored license: checks the requested version against the highest version the
    ''' service allows, downloads the license text, and stores it and the current server date
    ''' encoded. Any exception stores a license code of 000, and a version mismatch stores a marker
    ''' that PruefeBerechtigung cannot parse.
    ''' </summary>
    Public Sub LizenzUpdate(KundenNr As String, Version As String)
        Dim webClient As New System.Net.WebClient
        Dim bBeta As Boolean = False
        Dim bFalscheVersion As Boolean = False

        If ConversionHelper.ToInt32(_Mandant.PropertyManager.GetValue(71092)) = -1 Then bBeta = True

        ' License request addressed by customer number in the path.
        Dim sOLTSWebservice As String = "http://license.example/Webservice.svc/KundenNr=" & KundenNr & "/Anwendung=OLTS-Service"
        Dim sMaxVersion As String = get_MaxVersion(KundenNr)
        LogManager.GetLogger().Information("OLTS-Service: Nach Abruf Version" & vbCrLf &
                                        "Version:" & sMaxVersion)

        Try
            ' "0" or an empty string, which get_MaxVersion returns on any failure, skips the
            ' version check, and the download still proceeds.
            If sMaxVersion <> "0" And sMaxVersion <> "" Then
                LogManager.GetLogger().Information("OLTS-Service: Prüfung Version")
                ' Versions are compared by character position, which assumes one-character major
                ' and minor parts. Example: "7.1.2" against "7.1.5" passes the first two checks,
                ' and 2 is not greater than 5, so it is accepted; against "7.1.1" it is rejected.
                ' Exit Try skips the download and both updates.
                If Not CInt(Mid(Version, 1, 1)) = CInt(Mid(sMaxVersion, 1, 1)) Then
                    bFalscheVersion = True
                    Exit Try
                End If
                LogManager.GetLogger().Information("OLTS-Service: Nach Prüfung 1")
                If Not CInt(Mid(Version, 3, 1)) = CInt(Mid(sMaxVersion, 3, 1)) Then
                    bFalscheVersion = True
                    Exit Try
                End If
                LogManager.GetLogger().Information("OLTS-Service: Nach Prüfung 2")
                ' A non-numeric remainder makes CInt throw, which lands in the Catch below and
                ' stores the 000 code.
                If CInt(Mid(Version, 5)) > CInt(Mid(sMaxVersion, 5)) Then
                    bFalscheVersion = True
                    Exit Try
                End If
                LogManager.GetLogger().Information("OLTS-Service: Nach Überprüfung Version")
            End If

            LogManager.GetLogger().Information("OLTS-Service: Vor Abruf Lizenzinformationen")
            Dim sLizInfo As String = webClient.DownloadString(sOLTSWebservice)
            LogManager.GetLogger().Information("OLTS-Service: Nach Abruf Lizenzinformationen")
            ' Drops the first and last character of the response, such as surrounding quotes. A
            ' response shorter than two characters makes Mid throw and leads to the Catch.
            sLizInfo = Mid(sLizInfo, 2, Len(sLizInfo) - 2)

            Dim sLizInfoCoded As String = EncodeString(sLizInfo, "ENCODING_KEY_PLACEHOLDER")
            LogManager.GetLogger().Information("OLTS-Service: Nach verschlüsseln Lizenzinformationen" & vbCrLf &
                                            "LizInfo: " & sLizInfoCoded)

            ' The encoded license text goes into Funk-Serv, with apostrophes doubled for the SQL
            ' literal.
            Dim sSQL As String = "UPDATE KHKGruppen SET Bezeichnung='" & Replace(ConversionHelper.ToString(sLizInfoCoded), "'", "''") & "' WHERE Mandant=" & _Mandant.Id & " AND Typ=50100 AND Gruppe='Funk-Serv'"
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)

            ' Liz-Serv stores the encoded date of this refresh, which Lizenzdatum later reads.
            ' This second get_ServerDate call sets FehlerTime again. The date is only updated on
            ' this success path, so failures and version mismatches lead to a new attempt on the
            ' next check.
            sSQL = "UPDATE KHKGruppen SET Bezeichnung='" & Replace(EncodeString(get_ServerDate(), "ENCODING_KEY_PLACEHOLDER"), "'", "''") & "' WHERE Mandant=" & _Mandant.Id & " AND Typ=50100 AND Gruppe='Liz-Serv'"
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
            LogManager.GetLogger().Information("OLTS-Service: Nach Update DB")

            ' Characters 11 to 13 of the license text equal to "000" only change the log message;
            ' the text is stored either way.
            If Not Mid(sLizInfo, 11, 3) = "000" Then
                InsertLog("Lizenz", "Lizenz erfolgreich abgerufen")
            Else
                InsertLog("Lizenz", "Das Produkt ist nicht lizenziert")
            End If
        Catch ex As Exception
            ' With KundenNr & "000", the last three characters parse to 0, so PruefeBerechtigung
            ' clears all four flags.
            Dim sSQL As String = "UPDATE KHKGruppen SET Bezeichnung='" & Replace(EncodeString(ConversionHelper.ToString(KundenNr & "000"), "ENCODING_KEY_PLACEHOLDER"), "'", "''") & "' WHERE Mandant=" & _Mandant.Id & " AND Typ=50100 AND Gruppe='Funk-Serv'"
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)


            LogManager.GetLogger().Error("OLTS-Service: " & ex.Message)
            InsertLog("Lizenz", "Es ist ein Fehler beim Lizenzabruf aufgetreten")
        End Try

        If bFalscheVersion Then
            ' The marker ends in "4CS", which CInt cannot parse. PruefeBerechtigung then logs
            ' wrong license information, returns False and leaves the flags unchanged.
            Dim sSQL As String = "UPDATE KHKGruppen SET Bezeichnung='" & Replace(EncodeString(ConversionHelper.ToString(KundenNr & "0000SW4CS"), "ENCODING_KEY_PLACEHOLDER"), "'", "''") & "' WHERE Mandant=" & _Mandant.Id & " AND Typ=50100 AND Gruppe='Funk-Serv'"
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
            InsertLog("Lizenz", "Diese Version ist für Sie nicht verfügbar")
        End If
    End Sub
    ''' <summary>
    ''' Decodes the Liz-Serv text and converts it implicitly to Date, so text that is not a valid
    ''' date makes this throw.
    ''' </summary>
    Private Function Lizenzdatum() As Date
        Dim conn As IGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim d As New GenericDataLookup(conn)

        Lizenzdatum = DecodeString(d.GetString("Bezeichnung", "KHKGruppen", "Mandant=" & _Mandant.Id & " AND Typ=50100 AND Gruppe='Liz-Serv'"), "ENCODING_KEY_PLACEHOLDER")
    End Function
    ''' <summary>
    ''' Refreshes the license once at least one whole day has passed since the stored date. When the
    ''' current date came from the NTP fallback, it waits at least five days instead.
    ''' </summary>
    Private Sub Lizenzupdate_pruefen(KundenNr As String, Version As String)
        ' get_ServerDate runs first, so FehlerTime reflects this call. If every source failed, the
        ' empty string cannot convert to Date, and the exception reaches PruefeBerechtigung.
        Dim ServerDatum As Date = get_ServerDate()
        Dim sErgebnis As String = ""

        If FehlerTime = False Then
            Dim res As TimeSpan = ServerDatum - Lizenzdatum()

            If res.Days >= 1 Then
                LizenzUpdate(KundenNr, Version)
            End If
        Else
            Dim res As TimeSpan = ServerDatum - Lizenzdatum()

            If res.Days >= 5 Then
                LizenzUpdate(KundenNr, Version)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the date text from the license service. If that fails, it tries four NTP hosts in
    ''' turn and keeps the first ten characters of the first answer. The result is an empty string
    ''' when all of them fail.
    ''' </summary>
    Private Function get_ServerDate() As String
        Dim webClient As New System.Net.WebClient
        Dim sOLTSWebservice As String = "http://license.example/Webservice.svc/Date"

        Dim sSever As String = ""

        Try
            sSever = webClient.DownloadString(sOLTSWebservice)
            ' Strips the first and last character, as for the other service responses.
            sSever = Mid(sSever, 2, Len(sSever) - 2)
            FehlerTime = False
        Catch ex As Exception
            FehlerTime = True
            Try
                ' The NTP host is set in a shared setting of TimeFromNtpServer before each
                ' attempt.
                TimeFromNtpServer.DEFAULT_NTP_SERVER = "time1.google.com"
                sSever = Left(TimeFromNtpServer.GetNetworkTimeLocal(), 10)
            Catch ex1 As Exception
                Try
                    TimeFromNtpServer.DEFAULT_NTP_SERVER = "time2.google.com"
                    sSever = Left(TimeFromNtpServer.GetNetworkTimeLocal(), 10)
                Catch ex2 As Exception
                    Try
                        TimeFromNtpServer.DEFAULT_NTP_SERVER = "time3.google.com"
                        sSever = Left(TimeFromNtpServer.GetNetworkTimeLocal(), 10)
                    Catch ext3 As Exception
                        Try
                            TimeFromNtpServer.DEFAULT_NTP_SERVER = "time4.google.com"
                            sSever = Left(TimeFromNtpServer.GetNetworkTimeLocal(), 10)
                        Catch ext4 As Exception

                        End Try
                    End Try

                End Try
            End Try
        End Try

        get_ServerDate = sSever

    End Function
    ''' <summary>
    ''' Returns the highest allowed version text without its first and last character, or an empty
    ''' string if the request fails.
    ''' </summary>
    Private Function get_MaxVersion(KundenNr As String)
        Dim webClient As New System.Net.WebClient
        Dim sOLTSWebservice As String = "http://license.example/Webservice.svc/KundenNr=" & KundenNr & "/Anwendung=OLTS-Service/Version"

        Dim sMaxVersion As String = ""

        Try
            sMaxVersion = webClient.DownloadString(sOLTSWebservice)
            sMaxVersion = Mid(sMaxVersion, 2, Len(sMaxVersion) - 2)
        Catch ex As Exception
        End Try

        get_MaxVersion = sMaxVersion
    End Function

    ''' <summary>
    ''' Inverse of EncodeString. The password is turned into an array of character codes, indexed
    ''' from 1; each input character has the matching password code subtracted, and 255 is added
    ''' when the result goes below zero.
    ''' </summary>
    Private Function DecodeString(ByVal strToDecode As String, ByVal strPassword As String) As String
        Dim chRight
        Dim i As Long
        Dim intDecode() As Integer
        Dim intPassword() As Integer
        ReDim intPassword(Len(strPassword))
        ReDim intDecode(Len(strToDecode))
        ' Right(s, Len - i + 1) is the suffix that starts at position i, and Asc takes its first
        ' character, so element i holds the code of password character i.
        For i = 1 To UBound(intPassword)
            intPassword(i) = Asc(Right(strPassword, (Len(strPassword) - i + 1)))
        Next
        Dim strCode As String
        Dim k
        For i = 1 To Len(strToDecode)
            ' Character i is decoded with password code VirtPos(i), so the password repeats over
            ' the input.
            strCode = strCode & Chr(GetOfIndex(Asc(Right(strToDecode, (Len(strToDecode) - i + 1))), VirtPos(i, intPassword)))
        Next
        DecodeString = strCode
    End Function

    ''' <summary>
    ''' Example: 5 minus 10 is -5, plus 255 gives 250, which undoes addToIndex(250, 10) = 5.
    ''' </summary>
    Private Function GetOfIndex(ByVal i As Integer, ByVal j As Integer) As Integer
        If CInt(i) - CInt(j) < 0 Then
            GetOfIndex = (CInt(i) - CInt(j) + 255)
        Else
            GetOfIndex = (CInt(i) - CInt(j))
        End If
    End Function
    ''' <summary>
    ''' Maps a 1-based position onto the password array by repeatedly subtracting its length.
    ''' Example: with four codes, position 10 becomes 6, then 2, so a(2) is used.
    ''' </summary>
    Private Function VirtPos(i As Long, a() As Integer) As Integer
        If i > UBound(a) Then
            VirtPos = VirtPos((i - UBound(a)), a)
        Else
            VirtPos = a(i)
        End If
    End Function
    ''' <summary>
    ''' Shifts each character code up by the code of the password character at the same position,
    ''' with the password repeating. Sums above 255 wrap by subtracting 255, so DecodeString with
    ''' the same password restores the text.
    ''' </summary>
    Private Function EncodeString(ByVal strToEncode As String, ByVal strPassword As String) As String
        Dim chRight
        Dim i As Long
        Dim intDecode() As Integer
        Dim intPassword() As Integer
        Dim j As Long
        Dim strCode As String
        Dim k

        strCode = ""
        ReDim intPassword(Len(strPassword))
        For j = 1 To UBound(intPassword)
            intPassword(j) = Asc(vb6_right((strPassword), (Len(strPassword) - j + 1)))
        Next
        For i = 1 To Len(strToEncode)
            ' vb6_right returns the suffix starting at position i, and Asc reads its first
            ' character, so this processes the input left to right.
            strCode = strCode & Chr(addToIndex(Asc(vb6_right(strToEncode, (Len(strToEncode) - i + 1))), VirtPos(i, intPassword)))
        Next
        EncodeString = strCode
    End Function
    ''' <summary>
    ''' Example: 250 plus 10 is 260, above 255, so the result is 5.
    ''' </summary>
    Private Function addToIndex(ByVal i As Integer, ByVal j As Integer) As Integer
        If CInt(i) + CInt(j) > 255 Then
            addToIndex = CInt(i) + CInt(j) - 255
        Else
            addToIndex = CInt(i) + CInt(j)
        End If
    End Function
    ''' <summary>
    ''' Builds the last nLaenge characters by prepending from the end. Example: "abcd" with 2 gives
    ''' "d" and then "cd". A length above the string length makes Substring throw.
    ''' </summary>
    Private Function vb6_right(sString As String, nLaenge As Integer)
        Dim sTemp As String = ""
        Dim nPos As Integer, nLen As Integer

        nLen = sString.Length

        For nPos = 1 To nLaenge
            sTemp = sString.Substring(nLen - nPos, 1) + sTemp
        Next

        vb6_right = sTemp
    End Function
    ''' <summary>
    ''' Sets the four feature flags from the stored license and returns True when that succeeded.
    ''' Returns False when the stored text is empty or when any step, including the refresh, throws.
    ''' </summary>
    Public Function PruefeBerechtigung(KundenNr As String, Version As String) As Boolean
        Dim db As IGenericConnection = CType(_Mandant.MainDevice, GenericDevice).GenericConnection
        Dim d As New GenericDataLookup(db)
        Dim sBezeichnung As String, sDez As Integer

        Try
            ' The refresh runs before the read, so a due update is applied before the flags are
            ' derived.
            Lizenzupdate_pruefen(KundenNr, Version)
            sBezeichnung = ConversionHelper.ToString(d.GetString("Bezeichnung", "KHKGruppen", "Mandant = " & _Mandant.Id & " AND Typ = 50100 AND Gruppe = 'Funk-Serv'"))

            ' Empty means the Funk-Serv row has never been filled, or the lookup returned nothing.
            If sBezeichnung = "" Then
                PruefeBerechtigung = False
                Exit Function
            End If

            sBezeichnung = DecodeString(sBezeichnung, "ENCODING_KEY_PLACEHOLDER")

            Dim sBin As String
            ' The last three characters of the decoded text are read as a decimal code. A
            ' non-numeric ending throws here and leads to the Catch.
            sDez = CInt(Microsoft.VisualBasic.Right(sBezeichnung, 3))
            sBin = Dez2Bin(sDez)

            ' The binary digits map from the left: digit 1 is Service, 2 is Bestellungen, 3 is
            ' Artikel and 4 is Lagerbestand. Example: code 5 gives "0101", so only Bestellungen
            ' and Lagerbestand are set. Codes above 15 give more than four digits, and these
            ' positions then read the leading ones.
            bLizenzLagerbestand = ConversionHelper.ToInt32(Mid(sBin, 4, 1)) <> 0
            bLizenzArtikel = ConversionHelper.ToInt32(Mid(sBin, 3, 1)) <> 0
            bLizenzBestellungen = ConversionHelper.ToInt32(Mid(sBin, 2, 1)) <> 0
            bLizenzService = ConversionHelper.ToInt32(Mid(sBin, 1, 1)) <> 0

            PruefeBerechtigung = True
        Catch ex As Exception
            ' The flags keep whatever values they had before this call.
            InsertLog("Lizenz", "Falsche Lizenzinformationen")
            PruefeBerechtigung = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Converts a non-negative integer to binary text by repeated division by two, prepending each
    ''' remainder, and pads it to at least four digits. Example: 5 gives remainders 1, 0, 1, so
    ''' "101", padded to "0101". Zero gives "0000".
    ''' </summary>
    Public Function Dez2Bin(nWert As Integer) As String
        Dim sBin As String
        Dim i As Integer
        Dim nQuotient As Integer
        Dim nBin As New Collection()

        nQuotient = 1
        ' nQuotient starts at 1 so the loop body runs at least once, which makes 0 produce "0".
        Do While nQuotient >= 1
            nQuotient = nWert \ 2
            sBin = (nWert Mod 2) & sBin
            nWert = nQuotient
        Loop

        If Len(sBin) < 4 Then
            For i = 1 To 4 - Len(sBin)
                sBin = "0" & sBin
            Next
        End If

        Dez2Bin = sBin

    End Function
    ''' <summary>
    ''' Writes to the SQL log table or appends to the log file, depending on the service setting
    ''' bSQLLog.
    ''' </summary>
    Private Sub InsertLog(sEvent As String, sMessage As String)
        If MeltedorShopwareService.bSQLLog = True Then
            ' In SQL mode no Try surrounds this insert, so a failure propagates to the caller;
            ' Setup's outer Catch blocks absorb it. Now is inserted as text in its default string
            ' form.
            Dim sSQL As String = "INSERT INTO jaldetoWebshopServiceLog(Event,Zeitpunkt,Message) VALUES ('" & Replace(sEvent, "'", "''") & "','" & Now & "','" & Replace(sMessage, "'", "''") & "')"
            CType(_Mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sSQL)
        Else
            Try
                ' Opens the file in append mode and closes it after each line. Failures in file
                ' mode are silently ignored.
                Dim sw As StreamWriter = New StreamWriter(MeltedorShopwareService._LogPfad, True)
                sw.WriteLine(sEvent & " | " & Now & " | " & sMessage)
                sw.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub
End Class
