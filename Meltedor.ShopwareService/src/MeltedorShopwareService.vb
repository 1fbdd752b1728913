' Runs as a Windows service that keeps stock levels, orders and articles in sync by calling worker
' classes. Each job is gated by a license object and by a row in jaldetoWebshopService. OnStart
' builds the shared login, mandant and license objects, starts three System.Threading timers
' (stock, articles, orders) and a System.Timers watchdog, then runs each licensed job once with
' bStart True. Every job stops its own timer while it runs and re-arms it afterwards, using an
' interval from its config row or 60 s. The watchdog counts 30 s ticks and rebuilds the shared
' objects and timers when a job has not finished for about 5 minutes, and again every hour. All
' state lives in Shared fields that the watchdog and the timer callbacks read and replace.
Imports System.ServiceProcess
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Meltedor.ShopwareServiceDLL
Imports Sagede.OfficeLine.Engine

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class MeltedorShopwareService
    Inherits System.ServiceProcess.ServiceBase

#Region "Global declarations"
    ''' <summary>
    ''' Declared without a type, so it is an Object holding a Boolean; when True, OnStart attaches a
    ''' debugger before doing anything else.
    ''' </summary>
    Public Shared bDebug = False
    Public Shared bSQLLog = True

    ''' <summary>
    ''' Single mandant connection shared by every job and the watchdog. The watchdog disposes and
    ''' rebuilds it, and the stock and order jobs create it when they find Nothing. The article jobs
    ''' read oMandant.Mandant.MainDevice before their own Nothing check, so it must already exist
    ''' when they start.
    ''' </summary>
    Shared oMandant As cMandant
    Shared oLogin As cLogin
    ''' <summary>
    ''' Day of the last timer-driven article update. Starting far in the past makes DateDiff to
    ''' today at least one day, so the first timer run is not blocked by the once-a-day rule.
    ''' </summary>
    Shared dArtikelUpdateDay As Date = "01.01.1970"
    Shared dArtikelInsertDay As Date = "01.01.1970"
    ''' <summary>
    ''' Time of day of the last timer-driven article update. Example: after a run today at 10:00,
    ''' later ticks today skip because the day matches. Tomorrow at 09:00 they still skip because
    ''' 10:00 &gt;= 09:00, and from 10:00 onward the job may run again.
    ''' </summary>
    Shared dtArtikelUpdateTime As TimeSpan = TimeSpan.Parse("00:00")
    Shared dtArtikelInsertTime As TimeSpan = TimeSpan.Parse("00:00")
    Shared oLizenz As cLizenz
    ''' <summary>
    ''' Watchdog timer. Its handler disables it on entry and re-enables it on exit, so two watchdog
    ''' ticks never run at once.
    ''' </summary>
    Shared TimerService As New Timers.Timer
    ''' <summary>
    ''' Counts watchdog ticks toward the hourly full rebuild. It is reset only when that rebuild
    ''' succeeds.
    ''' </summary>
    Shared iCountInit As Integer = 0

    Shared oLagerbestand As cLagerbestand
    Shared oBestellungen As cBestellungen
    Shared oArtikel As cArtikel
    ''' <summary>
    ''' Each job calls Change(Infinite, Infinite) on its own timer when it starts and re-arms the
    ''' timer when it finishes, so a long run is never re-entered by its own timer. Both article
    ''' jobs share TimerArtikel.
    ''' </summary>
    Private Shared TimerLager, TimerArtikel, TimerBestellungen As Threading.Timer
    Private Shared TimerInfoLager, TimerInfoArtikel, TimerInfoBestellungen As Object
    Private Shared CallbackLager, CallbackArtikel, CallbackBestellungen As Threading.TimerCallback
    ''' <summary>
    ''' Last interval in milliseconds computed from the TimerMinuten column by the stock and order
    ''' jobs.
    ''' </summary>
    Private Shared TimeLager, TimeBestellungen As Integer
    ''' <summary>
    ''' Incremented by each watchdog tick and reset to 0 at the end of every Lagerbestaende or
    ''' ImportBestellungen run, whether it succeeded, failed or lacked a license. A value above 10
    ''' therefore means that job has not finished for more than 10 ticks.
    ''' </summary>
    Private Shared iCountLager, iCountBestellungen As Integer
    ''' <summary>
    ''' True while Lagerbestaende is running. The hourly rebuild polls this flag, and the flag below
    ''' for orders, before disposing the timers.
    ''' </summary>
    Private Shared bLagerIsRunning As Boolean = False
    Private Shared bBestellungenIsRunning As Boolean = False
    Public Shared _LogPfad As String
    Public Shared _LogPfadDetail As String

#End Region

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Registers this one service instance; ServiceBase.Run blocks until the service control
        ' manager stops the service.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MeltedorShopwareService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'MeltedorShopwareService
        '
        Me.ServiceName = "Service1"

    End Sub

    ''' <summary>
    ''' The shared objects are built in a fixed order: cLogin supplies the credentials for cMandant,
    ''' and the license reads oMandant.Mandant. The timers are armed before the initial runs, so
    ''' they exist when each job disables and re-arms its own timer.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        If bDebug = True Then
            System.Diagnostics.Debugger.Launch()
        End If


        oLogin = New cLogin

        oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)

        oLizenz = New cLizenz(oMandant.Mandant)

        ' Marks the service start in the mandant log.
        oMandant.InsertLog("Service", "Start")

        CallbackLager = New Threading.TimerCallback(AddressOf OnTimedEventLager)
        ' The timer is created disabled (Timeout.Infinite) and armed only after the assignment. Its first
        ' callback, 60 s later, then finds TimerLager set.
        TimerLager = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        TimerLager.Change(60000, 60000)

        CallbackArtikel = New Threading.TimerCallback(AddressOf OnTimedEventArtikel)
        TimerArtikel = New Threading.Timer(CallbackArtikel, TimerInfoArtikel, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        TimerArtikel.Change(60000, 60000)

        CallbackBestellungen = New Threading.TimerCallback(AddressOf OnTimedEventBestellungen)
        TimerBestellungen = New Threading.Timer(CallbackBestellungen, TimerInfoBestellungen, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        TimerBestellungen.Change(60000, 60000)

        ' The handler is Shared, so it is attached directly. With a 30 s interval, the tick counts
        ' below convert to minutes.
        AddHandler TimerService.Elapsed, AddressOf OnTimedEventService
        TimerService.Interval = 30000
        TimerService.Enabled = True

        ' The initial runs execute synchronously in OnStart with bStart True. This skips the
        ' article once-a-day check, does not record the run day, and keeps oLogin and oLizenz
        ' afterwards. Orders run first, then stock, then article insert before article update.
        If oLizenz.LizenzService = True Then
            If oLizenz.LizenzBestellungen = True Then
                Call ImportBestellungen(True)
            Else
                oMandant.InsertLog("Lizenz", "Keine Lizenz für Bestellungen vorhanden")
            End If
            If oLizenz.LizenzLagerbestand = True Then
                Call Lagerbestaende(True)
            Else
                oMandant.InsertLog("Lizenz", "Keine Lizenz für Lagerbestände vorhanden")
            End If
            If oLizenz.LizenzArtikel = True Then
                Call InsertArtikel(True)
                Call UpdateArtikel(True)
            Else
                oMandant.InsertLog("Lizenz", "Keine Lizenz für Artikel vorhanden")
            End If
        Else
            oMandant.InsertLog("Lizenz", "Keine Lizenz für Service vorhanden")
        End If

    End Sub

    ''' <summary>
    ''' Watchdog tick. It bumps all three counters and then picks at most one kind of rebuild for
    ''' the job timers. A full rebuild happens after 120 ticks; otherwise an order rebuild happens
    ''' when the order counter exceeds 10; otherwise a stock rebuild happens when the stock counter
    ''' exceeds 10. The tick ends by logging the counters and re-arming itself at 30 s.
    ''' </summary>
    Private Shared Sub OnTimedEventService(source As Object, e As Timers.ElapsedEventArgs)

        ' Tells the stock branch below whether the order branch already rebuilt everything in this
        ' tick.
        Dim bBestellungenNeuInit = False

        Dim iWarteSekunden = 0

        ' Keeps this tick from overlapping the next one while a rebuild sleeps or waits for
        ' running jobs.
        TimerService.Enabled = False

        iCountBestellungen += 1
        iCountLager += 1
        iCountInit += 1

        ' 120 ticks at 30 s each is about 60 minutes.
        If iCountInit >= 120 Then 'ca. 60 Minuten

            'Timer Pause und neue Mandanteneinstellungen
            oMandant.Dispose()
            oMandant = Nothing


            Try
                'Anmeldedaten der Seriennummer zuordnen
                oLogin = New cLogin

                'Mandantenobjekt instanzieren
                oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)

                ' Position of the first dot in the full serial number. Mid keeps the characters
                ' before it, e.g. "ABC.123" gives position 4 and "ABC". Without a dot InStr
                ' returns 0, Mid receives length -1 and throws, and the Catch handles it.
                Dim iPosition = InStr(oMandant.Mandant.License.FullSerialNumber, ".")

                Dim sSeriennummer = Mid(oMandant.Mandant.License.FullSerialNumber, 1, iPosition - 1)

                ' The field now points to a new watchdog. The old instance, disabled at the top of
                ' this handler, stays disabled because the final Enabled = True acts on the new
                ' one. The 60 s interval set here is overwritten with 30 s at the end of the tick.
                TimerService = New Timers.Timer

                AddHandler TimerService.Elapsed, AddressOf OnTimedEventService
                TimerService.Interval = 60000
                TimerService.Enabled = True


                oLizenz = New cLizenz(oMandant.Mandant)

                oLizenz.LizenzUpdate(sSeriennummer, "7.1.2")
                oLizenz.PruefeBerechtigung(sSeriennummer, "7.1.2")

                ' Logged before the wait loops, so the log shows the rebuild started even if the
                ' jobs are still busy.
                Call oMandant.InsertLog("Timer", "New INIT")

                ' Polls once a second and logs each second. After 20 s the loop clears the flag
                ' itself, so it waits at most about 20 s even if Lagerbestaende never finishes.
                Do While bLagerIsRunning = True
                    Call Threading.Thread.Sleep(1000)
                    iWarteSekunden += 1
                    Call oMandant.InsertLog("Timer", "New INIT | Timer Lager is running - " & iWarteSekunden)
                    If iWarteSekunden = 20 Then
                        bLagerIsRunning = False
                    End If
                Loop

                ' Reset so the order wait gets its own 20 s limit.
                iWarteSekunden = 0

                Do While bBestellungenIsRunning = True
                    Call Threading.Thread.Sleep(1000)
                    iWarteSekunden += 1
                    Call oMandant.InsertLog("Timer", "New INIT | Timer Bestellungen is running - " & iWarteSekunden)
                    If iWarteSekunden = 20 Then
                        bBestellungenIsRunning = False
                    End If
                Loop


                ' The old timers are disposed only after the waits. The replacements first fire
                ' after 10 s, so each job runs soon after the rebuild.
                TimerLager.Dispose()
                TimerArtikel.Dispose()
                TimerBestellungen.Dispose()


                'Timer Ende
                CallbackLager = New Threading.TimerCallback(AddressOf OnTimedEventLager)
                TimerLager = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerLager.Change(10000, 10000)

                CallbackArtikel = New Threading.TimerCallback(AddressOf OnTimedEventArtikel)
                TimerArtikel = New Threading.Timer(CallbackArtikel, TimerInfoArtikel, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerArtikel.Change(10000, 10000)

                CallbackBestellungen = New Threading.TimerCallback(AddressOf OnTimedEventBestellungen)
                TimerBestellungen = New Threading.Timer(CallbackBestellungen, TimerInfoBestellungen, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerBestellungen.Change(10000, 10000)


                ' Reached only when every step succeeded. After a failure the counter stays at 120
                ' or more, so the next tick tries the full rebuild again.
                iCountInit = 0

            Catch ex As Exception
                ' After a failed reinit the three timers are replaced with instances created
                ' disabled (Timeout.Infinite). The jobs stay idle until a later reinit succeeds.
                oMandant.InsertLog("Timer", ex.Message)
                TimerArtikel = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerBestellungen = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerLager = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)

            End Try
        End If

        ' More than 10 ticks, about 5.5 minutes, without ImportBestellungen finishing. Unlike the
        ' hourly rebuild, this one neither waits for running jobs nor replaces TimerService.
        If iCountBestellungen > 10 Then 'ca. 5 Minuten

            'Timer Pause und neue Mandanteneinstellungen
            oMandant.Dispose()
            oMandant = Nothing


            Try
                'Anmeldedaten der Seriennummer zuordnen
                oLogin = New cLogin

                'Mandantenobjekt instanzieren
                oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)

                ' Same serial number split as in the hourly rebuild; a serial without a dot throws
                ' and lands in the Catch.
                Dim iPosition = InStr(oMandant.Mandant.License.FullSerialNumber, ".")

                Dim sSeriennummer = Mid(oMandant.Mandant.License.FullSerialNumber, 1, iPosition - 1)

                oLizenz = New cLizenz(oMandant.Mandant)

                oLizenz.LizenzUpdate(sSeriennummer, "7.1.2")
                oLizenz.PruefeBerechtigung(sSeriennummer, "7.1.2")

                Call oMandant.InsertLog("Timer", "New INIT Bestellungen")

                'Timer Ende
                CallbackLager = New Threading.TimerCallback(AddressOf OnTimedEventLager)
                TimerLager = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerLager.Change(10000, 10000)

                CallbackArtikel = New Threading.TimerCallback(AddressOf OnTimedEventArtikel)
                TimerArtikel = New Threading.Timer(CallbackArtikel, TimerInfoArtikel, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerArtikel.Change(10000, 10000)

                CallbackBestellungen = New Threading.TimerCallback(AddressOf OnTimedEventBestellungen)
                TimerBestellungen = New Threading.Timer(CallbackBestellungen, TimerInfoBestellungen, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerBestellungen.Change(10000, 10000)

                ' Set only after all rebuild steps succeed. iCountBestellungen is not reset here;
                ' it drops back to 0 only when the re-armed order job finishes, so another stall
                ' leads to another rebuild.
                bBestellungenNeuInit = True

            Catch ex As Exception
                oMandant.InsertLog("Timer", "New INIT Bestellungen " & ex.Message)
                TimerArtikel = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerBestellungen = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                TimerLager = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)

            End Try
        End If

        ' bBestellungenNeuInit is True only when the order reinit succeeded in this tick.
        If bBestellungenNeuInit = False Then
            ' The same watchdog for stock levels, reset by Lagerbestaende. It is skipped in a tick
            ' where the order branch already rebuilt everything (bBestellungenNeuInit True), so one tick never
            ' rebuilds twice.
            If iCountLager > 10 Then 'ca. 5 Minuten

                'Timer Pause und neue Mandanteneinstellungen
                oMandant.Dispose()
                oMandant = Nothing


                Try
                    'Anmeldedaten der Seriennummer zuordnen
                    oLogin = New cLogin

                    'Mandantenobjekt instanzieren
                    oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)

                    ' Same serial number split as the other rebuild branches.
                    Dim iPosition = InStr(oMandant.Mandant.License.FullSerialNumber, ".")

                    Dim sSeriennummer = Mid(oMandant.Mandant.License.FullSerialNumber, 1, iPosition - 1)

                    oLizenz = New cLizenz(oMandant.Mandant)

                    oLizenz.LizenzUpdate(sSeriennummer, "7.1.2")
                    oLizenz.PruefeBerechtigung(sSeriennummer, "7.1.2")

                    Call oMandant.InsertLog("Timer", "New INIT Lager")

                    'Timer Ende
                    CallbackLager = New Threading.TimerCallback(AddressOf OnTimedEventLager)
                    TimerLager = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                    TimerLager.Change(10000, 10000)

                    CallbackArtikel = New Threading.TimerCallback(AddressOf OnTimedEventArtikel)
                    TimerArtikel = New Threading.Timer(CallbackArtikel, TimerInfoArtikel, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                    TimerArtikel.Change(10000, 10000)

                    CallbackBestellungen = New Threading.TimerCallback(AddressOf OnTimedEventBestellungen)
                    TimerBestellungen = New Threading.Timer(CallbackBestellungen, TimerInfoBestellungen, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                    TimerBestellungen.Change(10000, 10000)

                Catch ex As Exception
                    oMandant.InsertLog("Timer", "New INIT Lager " & ex.Message)
                    TimerArtikel = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                    TimerBestellungen = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                    TimerLager = New Threading.Timer(CallbackLager, TimerInfoLager, Threading.Timeout.Infinite, Threading.Timeout.Infinite)

                End Try
            End If
        End If

        ' Runs on every tick, so the log shows how close each counter is to its limit.
        oMandant.InsertLog("Timer", "Lager: " & iCountLager & " | Bestellungen: " & iCountBestellungen & " | INIT: " & iCountInit)

        ' Restores the 30 s tick that the counter thresholds assume, even if the full rebuild set
        ' 60 s.
        TimerService.Interval = 30000

        TimerService.Enabled = True
    End Sub

    ''' <summary>
    ''' Builds a fresh mandant only to write the End log entry, creating a login first if none is
    ''' held. It then drops the references to all shared objects.
    ''' </summary>
    Protected Overrides Sub OnStop()

        If oLogin Is Nothing Then
            oLogin = New cLogin
        End If

        oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)

        oMandant.InsertLog("Service", "End")

        oLagerbestand = Nothing
        oArtikel = Nothing
        oBestellungen = Nothing
        oLogin = Nothing
        oMandant = Nothing

        If oLizenz IsNot Nothing Then
            oLizenz = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The timer state argument is not used; all data comes from the Shared fields.
    ''' </summary>
    Private Shared Sub OnTimedEventLager(state As Object)

        Call Lagerbestaende(False)

    End Sub
    Private Shared Sub OnTimedEventArtikel(state As Object)

        ' Insert always runs before update. Each one stops TimerArtikel on entry and sets it to 60
        ' s on exit, so update stops the timer again right after insert re-armed it.
        Call InsertArtikel(False)
        Call UpdateArtikel(False)

    End Sub
    Private Shared Sub OnTimedEventBestellungen(state As Object)

        ' ImportBestellungen sets its own next interval from the config row.
        Call ImportBestellungen(False)

    End Sub

    ''' <summary>
    ''' Runs cArtikel.UpdateArtikel at most once per calendar day. It first does a quick check that
    ''' the config row exists and is active, then applies the once-a-day check for timer runs. After
    ''' that it ensures the login, mandant and license objects exist and checks the licenses.
    ''' Finally it re-reads the row to apply the start time and rest-day rules before updating.
    ''' </summary>
    Private Shared Sub UpdateArtikel(Optional ByVal bStart As Boolean = False)
        Dim bBereitsGelaufen As Boolean = False
        Dim oRecord As IGenericRecordset
        Dim sSql As String


        Try
            '0. Änderung der Artikel
            '====QUERY====DURCHLAUF 0====QUERY====
            TimerArtikel.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)


            'SQL-String für den Status des Services und des Updates erstellen
            sSql = "SELECT * FROM jaldetoWebshopService WHERE Funktion='UpdateArtikel'"


            oRecord = New GenericRecordset(oMandant.Mandant.MainDevice)
            oRecord.Open(sSql, False)

            If oRecord.EOF = True Then
                GoTo Durchlauf0_Ende
            End If
            ' The same Aktiv column is read here as Int16 and later as Boolean. Zero stops the job
            ' in either case.
            If ConversionHelper.ToInt16(oRecord("Aktiv")) = 0 Then
                GoTo Durchlauf0_Ende
            End If

            'Recordset schließen
            oRecord.Close()

            ' Only timer runs are limited. Start runs always continue, and they do not record the
            ' day or time.
            If bStart = False Then
                If (dtArtikelUpdateTime >= System.DateTime.Now.TimeOfDay) Or (dArtikelUpdateDay = Now.Date) Then
                    bBereitsGelaufen = True
                    GoTo Durchlauf0_Ende
                End If
            End If

            'Logindaten des Mandanten zuweisen
            If Not oLogin Is Nothing Then
                oLogin = oLogin
            Else : oLogin = New cLogin
            End If

            'Mandantenobjekt instanzieren
            If Not oMandant Is Nothing Then
                oMandant = oMandant
            Else : oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)
            End If

            'Lizenzobjekt instanzieren
            If Not oLizenz Is Nothing Then
                oLizenz = oLizenz
            Else : oLizenz = New cLizenz(oMandant.Mandant)
            End If


            'Lizenz prüfen
            If oLizenz.LizenzService = True Then
                If oLizenz.LizenzArtikel = False Then
                    oMandant.InsertLog("Lizenz", "Keine Lizenz für Artikel vorhanden")
                    Exit Try
                End If
            Else
                oMandant.InsertLog("Lizenz", "Keine Lizenz für Service vorhanden")
                Exit Try
            End If

            'Update erfolgt 1x Tag
            If (DateDiff(DateInterval.Day, dArtikelUpdateDay, Now.Date) >= 1) Or (bStart = True) Then
                '1. Status des Service abrufen
                '===QUERY===DURCHLAUF 0======QUERY=========================

                sSql = "SELECT * FROM jaldetoWebshopService " &
                       "WHERE Funktion='UpdateArtikel'"


                oRecord = New GenericRecordset(oMandant.Mandant.MainDevice)
                oRecord.Open(sSql, False)

                If Not oRecord.EOF Then
                    '2. Update durchführen
                    '===QUERY=========================DURCHLAUF 0============QUERY========
                    '2.0 Timer & Ruhemodus prüfen

                    If ConversionHelper.ToBoolean(oRecord("Aktiv")) = True Then
                        ' The first five characters of ZeitVon are parsed as hours and minutes,
                        ' e.g. "08:30:00" gives 08:30, and the update runs only at or after that
                        ' time of day. No end time is checked here, unlike the stock and order
                        ' jobs.
                        If TimeSpan.Parse(Left(ConversionHelper.ToString(oRecord("ZeitVon")), 5)) <= System.DateTime.Now.TimeOfDay Then
                            ' Rest mode 1 skips only Saturday, 2 only Sunday, and 3 both weekend
                            ' days. A skipped day records nothing, so later ticks keep trying.
                            Select Case ConversionHelper.ToInt32(oRecord("Ruhemodus"))
                                Case 0 'Aktiv
                                Case 1 'Wochenende
                                    If System.DateTime.Now.DayOfWeek = DayOfWeek.Saturday Then
                                        GoTo Durchlauf0_Ende
                                    End If
                                Case 2 'Sonntag
                                    If System.DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                                        GoTo Durchlauf0_Ende
                                    End If
                                Case 3 'Feiertage
                                    If System.DateTime.Now.DayOfWeek = DayOfWeek.Saturday Or System.DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                                        GoTo Durchlauf0_Ende
                                    End If
                            End Select

                            '2.1 Update durchführen

                            oMandant.InsertLog("UpdateArtikel", "Start")

                            'Artikel instanzieren
                            oArtikel = New cArtikel(oMandant.Mandant)

                            'Artikel aktualisieren
                            oArtikel.UpdateArtikel()

                            'Datum des erfolgreichen Updates speichern
                            If bStart = False Then
                                dArtikelUpdateDay = DateAndTime.Now.Date
                                dtArtikelUpdateTime = DateAndTime.Now.TimeOfDay
                            End If
                        End If
                    End If
                End If
            End If

' Target of every GoTo exit in this method. On the early exits the recordset opened at the top is
' still open here.
Durchlauf0_Ende:
            'Recordset schließen
            oRecord.Close()
            oRecord = Nothing

            'Programmdurchlaufzeit festlegen
            TimerArtikel.Change(60000, 60000)
        Catch ex As Exception
            ' The timer is re-armed before logging, so a failing log write cannot leave it
            ' stopped. The inner Try swallows logging errors, for example when oMandant is
            ' Nothing.
            TimerArtikel.Change(60000, 60000)
            Try
                oMandant.InsertLog("UpdateArtikel", ex.Message)
            Catch exLog As Exception
            End Try
        End Try

        'Instanzen leeren
        oArtikel = Nothing
        ' After timer runs, oLogin and oLizenz are cleared, so the next job rebuilds them through
        ' its Nothing checks while oMandant is kept. Start runs keep them for the runs that follow
        ' in OnStart.
        If bStart = False Then
            oLogin = Nothing
            If bBereitsGelaufen = False Then
            End If
            oLizenz = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Same flow as UpdateArtikel but for the InsertArtikel config row, calling
    ''' cArtikel.InsertArtikel. It keeps its own day and time fields, so insert and update each run
    ''' once per day independently.
    ''' </summary>
    Private Shared Sub InsertArtikel(Optional ByVal bStart As Boolean = False)
        Dim bBereitsGelaufen As Boolean = False
        Dim oRecord As IGenericRecordset
        Dim sSql As String

        Try
            '0. Einfügen der Artikel
            TimerArtikel.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)

            'SQL-String für den Status des Services und des Updates erstellen
            sSql = "SELECT * FROM jaldetoWebshopService WHERE Funktion='InsertArtikel'"

            oRecord = New GenericRecordset(oMandant.Mandant.MainDevice)
            oRecord.Open(sSql, False)

            If oRecord.EOF = True Then
                GoTo Durchlauf0_Ende
            End If
            If ConversionHelper.ToInt16(oRecord("Aktiv")) = 0 Then
                GoTo Durchlauf0_Ende
            End If

            'Recordset schließen
            oRecord.Close()

            If bStart = False Then
                ' Same once-a-day check as in UpdateArtikel, here using the insert day and time.
                If (dtArtikelInsertTime >= System.DateTime.Now.TimeOfDay) Or (dArtikelInsertDay = Now.Date) Then
                    GoTo Durchlauf0_Ende
                End If
            End If

            'Logindaten des Mandanten zuweisen
            If Not oLogin Is Nothing Then
                oLogin = oLogin
            Else : oLogin = New cLogin
            End If

            'Mandantenobjekt instanzieren
            If Not oMandant Is Nothing Then
                oMandant = oMandant
            Else : oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)
            End If

            'Lizenzobjekt instanzieren
            If Not oLizenz Is Nothing Then
                oLizenz = oLizenz
            Else : oLizenz = New cLizenz(oMandant.Mandant)
            End If


            'Lizenz prüfen
            If oLizenz.LizenzService = True Then
                If oLizenz.LizenzArtikel = False Then
                    oMandant.InsertLog("Lizenz", "Keine Lizenz für Artikel vorhanden")
                    Exit Try
                End If
            Else
                oMandant.InsertLog("Lizenz", "Keine Lizenz für Service vorhanden")
                Exit Try
            End If


            'Update erfolgt 1x Tag
            If (DateDiff(DateInterval.Day, dArtikelInsertDay, Now.Date) >= 1) Or (bStart = True) Then
                '1. Status des Service abrufen
                '===QUERY===DURCHLAUF 0======QUERY=========================
                sSql = "SELECT * FROM jaldetoWebshopService WHERE Funktion='InsertArtikel'"

                oRecord = New GenericRecordset(oMandant.Mandant.MainDevice)
                oRecord.Open(sSql, False)

                If Not oRecord.EOF Then
                    '2. Update durchführen
                    '===QUERY=========================DURCHLAUF 0============QUERY========
                    '2.0 Timer & Ruhemodus prüfen

                    If ConversionHelper.ToBoolean(oRecord("Aktiv")) = True Then
                        If TimeSpan.Parse(Left(ConversionHelper.ToString(oRecord("ZeitVon")), 5)) <= System.DateTime.Now.TimeOfDay Then
                            Select Case ConversionHelper.ToInt32(oRecord("Ruhemodus"))
                                Case 0 'Aktiv
                                Case 1 'Wochenende
                                    If System.DateTime.Now.DayOfWeek = DayOfWeek.Saturday Then
                                        GoTo Durchlauf0_Ende
                                    End If
                                Case 2 'Sonntag
                                    If System.DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                                        GoTo Durchlauf0_Ende
                                    End If
                                Case 3 'Feiertage
                                    If System.DateTime.Now.DayOfWeek = DayOfWeek.Saturday Or System.DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                                        GoTo Durchlauf0_Ende
                                    End If
                            End Select

                            '2.1 Update durchführen

                            oMandant.InsertLog("InsertArtikel", "Start")

                            'Artikel instanzieren
                            oArtikel = New cArtikel(oMandant.Mandant)

                            'Artikel einfügen
                            oArtikel.InsertArtikel()

                            'Datum des erfolgreichen Updates speichern
                            If bStart = False Then
                                ' Recorded only for timer runs, after InsertArtikel returned
                                ' without throwing.
                                dArtikelInsertDay = DateAndTime.Now.Date
                                dtArtikelInsertTime = DateAndTime.Now.TimeOfDay
                            End If
                        End If
                    End If
                End If
            End If

Durchlauf0_Ende:
            'Recordset schließen
            oRecord.Close()
            oRecord = Nothing

            'Programmdurchlaufzeit festlegen
            TimerArtikel.Change(60000, 60000)
        Catch ex As Exception
            TimerArtikel.Change(60000, 60000)
            Try
                oMandant.InsertLog("InsertArtikel", ex.Message)
            Catch exLog As Exception
            End Try
        End Try

        'Instanzen leeren
        oArtikel = Nothing
        If bStart = False Then
            oLogin = Nothing
            If bBereitsGelaufen = False Then
            End If
            oLizenz = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Updates stock levels on every run, not once a day, inside the ZeitVon–ZeitBis window. It
    ''' then re-arms TimerLager with the row's TimerMinuten. The running flag and the counter reset
    ''' at the end let the watchdog tell a live job from a stalled one.
    ''' </summary>
    Private Shared Sub Lagerbestaende(Optional ByVal bStart As Boolean = False)
        Dim bBereitsGelaufen As Boolean = False
        Dim oRecord As IGenericRecordset
        Dim sSql As String
        Dim iTimer As Integer

        Try

            TimerLager.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            ' Set after the timer is stopped so the hourly rebuild can wait for this run to
            ' finish.
            bLagerIsRunning = True
            'Logindaten des Mandanten zuweisen
            If Not oLogin Is Nothing Then
                oLogin = oLogin
            Else : oLogin = New cLogin
            End If

            'Mandantenobjekt instanzieren
            If Not oMandant Is Nothing Then
                oMandant = oMandant
            Else : oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)
            End If

            'Lizenzobjekt instanzieren
            If Not oLizenz Is Nothing Then
                oLizenz = oLizenz
            Else : oLizenz = New cLizenz(oMandant.Mandant)
            End If

            'Lizenz prüfen
            If oLizenz.LizenzService = True Then
                If oLizenz.LizenzLagerbestand = False Then
                    oMandant.InsertLog("Lizenz", "Keine Lizenz für Lagerbestände vorhanden")
                    Exit Try
                End If
            Else
                oMandant.InsertLog("Lizenz", "Keine Lizenz für Service vorhanden")
                Exit Try
            End If

            oMandant.InsertLog("Lagerbestand", "Start")

            '1. Status des Service abrufen
            sSql = "SELECT * FROM jaldetoWebshopService WHERE Funktion='Lagerbestände'"

            oRecord = New GenericRecordset(oMandant.Mandant.MainDevice)
            oRecord.Open(sSql, False)

            If Not oRecord.EOF Then
                '2. Update durchführen
                If ConversionHelper.ToBoolean(oRecord("Aktiv")) = True Then
                    ' The window includes both ends. With "06:00" to "22:00", a tick at 22:30 only
                    ' logs that it is outside the window. The check does not wrap around midnight,
                    ' so a ZeitVon later than ZeitBis never matches.
                    If TimeSpan.Parse(Left(ConversionHelper.ToString(oRecord("ZeitVon")), 5)) <= System.DateTime.Now.TimeOfDay And _
                    TimeSpan.Parse(Left(ConversionHelper.ToString(oRecord("ZeitBis")), 5)) >= System.DateTime.Now.TimeOfDay Then
                        Select Case ConversionHelper.ToInt32(oRecord("Ruhemodus"))
                            Case 0 'Aktiv
                            Case 1 'Wochenende
                                If System.DateTime.Now.DayOfWeek = DayOfWeek.Saturday Then
                                    ' A rest day skips the update but still reaches the re-arm
                                    ' below.
                                    GoTo Ruhemodus
                                End If
                            Case 2 'Sonntag
                                If System.DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                                    GoTo Ruhemodus
                                End If
                            Case 3 'Feiertage
                                If System.DateTime.Now.DayOfWeek = DayOfWeek.Saturday Or System.DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                                    GoTo Ruhemodus
                                End If
                        End Select

                        '2.1 Update durchführen

                        'Lagerbestand instanzieren
                        oLagerbestand = New cLagerbestand(oMandant.Mandant)
                        'Lagerbestand abfragen
                        oLagerbestand.UpdateLagerbestaende()
                    Else
                        oMandant.InsertLog("Lagerbestand", "Ruhemodus außerhalb " & ConversionHelper.ToString(oRecord("ZeitVon")) & " - " & ConversionHelper.ToString(oRecord("ZeitBis")))
                    End If
                End If
Ruhemodus:

                'Programmdurchlaufzeit festlegen
                iTimer = ConversionHelper.ToDecimal(oRecord("TimerMinuten")) * 60 * 1000
                TimeLager = iTimer

                TimerLager.Change(iTimer, iTimer)

            End If

            'Recordset schließen
            oRecord.Close()
            oRecord = Nothing

        Catch ex As Exception
            ' After a failure the next attempt comes in 60 s, whatever TimerMinuten holds.
            TimerLager.Change(60000, 60000)
            Try
                oMandant.InsertLog("Lagerbestand", ex.Message)
            Catch exLog As Exception
            End Try
        End Try

        'Instanzen leeren
        oLagerbestand = Nothing
        ' Reached after every exit, including a missing license and exceptions. This tells the
        ' watchdog the stock job is still completing runs.
        iCountLager = 0
        bLagerIsRunning = False


        If bStart = False Then
            oLogin = Nothing
            If bBereitsGelaufen = False Then
            End If
            oLizenz = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Same shape as Lagerbestaende but for the Bestellungen row. It fetches orders and then runs
    ''' the order update step, re-arms TimerBestellungen from TimerMinuten, and resets the order
    ''' counter and running flag for the watchdog.
    ''' </summary>
    Private Shared Sub ImportBestellungen(Optional ByVal bStart As Boolean = False)
        Dim bBereitsGelaufen As Boolean = False
        Dim oRecord As IGenericRecordset
        Dim sSql As String
        Dim iTimer As Integer

        Try

            TimerBestellungen.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            ' Polled by the hourly rebuild before it disposes the timers.
            bBestellungenIsRunning = True

            'Logindaten des Mandanten zuweisen
            If Not oLogin Is Nothing Then
                oLogin = oLogin
            Else : oLogin = New cLogin
            End If

            'Mandantenobjekt instanzieren
            If Not oMandant Is Nothing Then
                oMandant = oMandant
            Else : oMandant = New cMandant(oLogin.Datenbank, oLogin.Benutzer, oLogin.Passwort, oLogin.Mandant)
            End If

            'Lizenzobjekt instanzieren
            If Not oLizenz Is Nothing Then
                oLizenz = oLizenz
            Else : oLizenz = New cLizenz(oMandant.Mandant)
            End If

            'Lizenz prüfen
            If oLizenz.LizenzService = True Then
                If oLizenz.LizenzBestellungen = False Then
                    oMandant.InsertLog("Lizenz", "Keine Lizenz für Bestellungen vorhanden")
                    Exit Try
                End If
            Else
                oMandant.InsertLog("Lizenz", "Keine Lizenz für Service vorhanden")
                Exit Try
            End If

            oMandant.InsertLog("Bestellungen", "Start")

            '1. Status des Service abrufen
            sSql = "SELECT * FROM jaldetoWebshopService WHERE Funktion='Bestellungen'"

            oRecord = New GenericRecordset(oMandant.Mandant.MainDevice)
            oRecord.Open(sSql, False)

            If Not oRecord.EOF Then
                '2. Update durchführen
                If ConversionHelper.ToBoolean(oRecord("Aktiv")) = True Then
                    ' Same inclusive ZeitVon–ZeitBis window as the stock job, without wrapping
                    ' around midnight.
                    If TimeSpan.Parse(Left(ConversionHelper.ToString(oRecord("ZeitVon")), 5)) <= System.DateTime.Now.TimeOfDay And _
                    TimeSpan.Parse(Left(ConversionHelper.ToString(oRecord("ZeitBis")), 5)) >= System.DateTime.Now.TimeOfDay Then
                        Select Case ConversionHelper.ToInt32(oRecord("Ruhemodus"))
                            Case 0 'Aktiv
                            Case 1 'Wochenende
                                If System.DateTime.Now.DayOfWeek = DayOfWeek.Saturday Then
                                    GoTo Ruhemodus
                                End If
                            Case 2 'Sonntag
                                If System.DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                                    GoTo Ruhemodus
                                End If
                            Case 3 'Feiertage
                                If System.DateTime.Now.DayOfWeek = DayOfWeek.Saturday Or System.DateTime.Now.DayOfWeek = DayOfWeek.Sunday Then
                                    GoTo Ruhemodus
                                End If
                        End Select

                        '2.1 Update durchführen
                        'Bestellungen instanzieren
                        oBestellungen = New cBestellungen(oMandant.Mandant)

                        'Bestellungen abfragen
                        oBestellungen.BestellungenAbrufen()
                        ' Runs after the fetch on the same Mandant, so the update step sees the
                        ' orders just fetched. An exception in either call skips the re-arm below
                        ' and leads to the 60 s retry in the Catch.
                        Call New cUpdateBestellungen(oMandant.Mandant).UpdateBestellungen()
                    Else
                        oMandant.InsertLog("Bestellungen", "Ruhemodus außerhalb " & ConversionHelper.ToString(oRecord("ZeitVon")) & " - " & ConversionHelper.ToString(oRecord("ZeitBis")))
                    End If
                End If
Ruhemodus:

                'Programmdurchlaufzeit festlegen
                iTimer = ConversionHelper.ToDecimal(oRecord("TimerMinuten")) * 60 * 1000
                TimeBestellungen = iTimer

                TimerBestellungen.Change(iTimer, iTimer)

            End If

            'Recordset schließen
            oRecord.Close()
            oRecord = Nothing

        Catch ex As Exception
            ' After a failure the next attempt comes in 60 s, whatever the configured interval.
            TimerBestellungen.Change(60000, 60000)
            Try
                oMandant.InsertLog("Bestellungen", ex.Message)
            Catch exLog As Exception
            End Try
        End Try

        'Instanzen leeren
        oBestellungen = Nothing
        ' Reset after every exit, so any finished run, even a failed one, keeps the watchdog from
        ' rebuilding for orders.
        iCountBestellungen = 0
        bBestellungenIsRunning = False

        If bStart = False Then
            oLogin = Nothing
            If bBereitsGelaufen = False Then
            End If
            oLizenz = Nothing
        End If

    End Sub
End Class
