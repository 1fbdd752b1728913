' Stand-in for Office Line (host program, not here) around its DCM callbacks: the callback interface
' and the contexts the host hands an add-in after it saved a purchase or sales document or a stock
' posting; the document members the callback reads (KHKEK*/KHKVK* tables), the stock posting
' (KHKLagerplatzbuchungen), tax codes (KHKSteuertabelle), accounts and the Rewe booking automat
' (sessions in KHKBuchungssitzungen, bookings in KHKBuchungsjournal).
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Shared.Customizing

Namespace Sagede.OfficeLine.Shared.Customizing
    Public Interface IDcmContext
        ReadOnly Property ListId As DcmDefinitionManager.DcmListId
    End Interface

    Public Interface IDcmCallback
        Function Entry(context As IDcmContext) As Boolean
    End Interface

    Public NotInheritable Class DcmDefinitionManager
        Public Enum DcmListId
            EKBelegSave
            VKBelegSave
            LagerbuchungSaveDirect
        End Enum
    End Class
End Namespace

Namespace Sagede.OfficeLine.Engine
    Public Class DcmContextEngine
        Implements IDcmContext
        Public ReadOnly Property Mandant As Mandant
        Public ReadOnly Property ListId As DcmDefinitionManager.DcmListId Implements IDcmContext.ListId

        Public Sub New(mandant As Mandant, listId As DcmDefinitionManager.DcmListId)
            Me.Mandant = mandant
            Me.ListId = listId
        End Sub
    End Class

    Friend Module DcmData
        ''' <summary>The rows of a query whose values go as parameters @p0, @p1, ...</summary>
        Function Rows(m As Mandant, sql As String, ParamArray values As Object()) As List(Of Dictionary(Of String, Object))
            Dim result As New List(Of Dictionary(Of String, Object))
            Using cmd = DirectCast(m.MainDevice.GenericConnection, GenericConnection).Command(sql)
                For i = 0 To values.Length - 1
                    cmd.Parameters.Add(SqlDialect.Parameter("p" & i, values(i)))
                Next
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i = 0 To r.FieldCount - 1
                            row(r.GetName(i)) = If(r.IsDBNull(i), Nothing, r.GetValue(i))
                        Next
                        result.Add(row)
                    End While
                End Using
            End Using
            Return result
        End Function
    End Module

    Partial Public Class Mandant
        Public ReadOnly Property KontenManager As New KontenManager(Me)
        Public ReadOnly Property UmsatzsteuerManager As New UmsatzsteuerManager(Me)
        Public ReadOnly Property ApplicationStateInfo As New ApplicationStateInfo
    End Class

    Public Class ApplicationStateInfo
        Friend Description As String = ""

        Public Function GetDescriptionSummary() As String
            Return Description
        End Function
    End Class

    Public Class Konto
        Public Property Kto As String
        Public Property Adresse As Integer
    End Class

    ''' <summary>Accounts: a personal account (art 1) carries its address from KHKKontokorrent,
    ''' other accounts only their number.</summary>
    Public Class KontenManager
        Private ReadOnly _mandant As Mandant

        Friend Sub New(mandant As Mandant)
            _mandant = mandant
        End Sub

        Public Function GetKonto(kto As String, art As Integer) As Konto
            Dim row = If(art = 1, Rows(_mandant, "SELECT Adresse FROM khkkontokorrent WHERE Mandant=@p0 AND Kto=@p1", _mandant.Id, kto).FirstOrDefault(), Nothing)
            Return New Konto With {.Kto = kto, .Adresse = If(row Is Nothing, 0, ConversionHelper.ToInt32(row("Adresse")))}
        End Function
    End Class

    Public Class UmsatzsteuerManager
        Private ReadOnly _mandant As Mandant

        Friend Sub New(mandant As Mandant)
            _mandant = mandant
        End Sub

        Public Function GetUmsatzsteuer(steuercode As Integer, wkz As String, fremdwaehrung As Boolean) As Umsatzsteuer
            Return New Umsatzsteuer(_mandant, steuercode)
        End Function
    End Class

    ''' <summary>A tax code with its rate from KHKSteuertabelle.</summary>
    Public Class Umsatzsteuer
        Private ReadOnly _mandant As Mandant
        Private ReadOnly _steuercode As Integer

        Friend Sub New(mandant As Mandant, steuercode As Integer)
            _mandant = mandant
            _steuercode = steuercode
        End Sub

        Public Function GetSteuersatz(periode As Integer) As Decimal
            Dim row = Rows(_mandant, "SELECT Steuersatz FROM khksteuertabelle WHERE Steuercode=@p0", _steuercode).FirstOrDefault()
            Return If(row Is Nothing, 0D, ConversionHelper.ToDecimal(row("Steuersatz")))
        End Function

        ''' <summary>The tax on a net amount.</summary>
        Public Function GetSteuerNetto(betrag As Decimal, periode As Integer) As Decimal
            Return Math.Round(betrag * GetSteuersatz(periode) / 100, 2)
        End Function
    End Class
End Namespace

Namespace Sagede.OfficeLine.Wawi.BelegEngine
    Public Class DcmContextBeleg
        Inherits DcmContextEngine
        Public ReadOnly Property Beleg As Beleg

        Public Sub New(mandant As Mandant, listId As DcmDefinitionManager.DcmListId, beleg As Beleg)
            MyBase.New(mandant, listId)
            Me.Beleg = beleg
        End Sub
    End Class

    Partial Public Class Belegart
        Public Property GleichgewichtsStatistikBestellt As Boolean
        Public Property GleichgewichtsStatistikBerechnet As Boolean
        Public Property GleichgewichtsStatistikBerechnetWirkung As Integer
        Public Property Disposition As Boolean
        Public Property FibuUebergabe As Boolean

        ''' <summary>The document type of that code from KHKVKBelegarten or KHKEKBelegarten.</summary>
        Friend Shared Function Read(m As Mandant, bereich As String, kennzeichen As String) As Belegart
            Dim r = Rows(m, "SELECT * FROM khk" & bereich & "belegarten WHERE Kennzeichen=@p0", kennzeichen).FirstOrDefault()
            If r Is Nothing Then Return New Belegart
            Return New Belegart With {.GleichgewichtsStatistikBestellt = ConversionHelper.ToBoolean(r("GGBestellt")), .GleichgewichtsStatistikGeliefert = ConversionHelper.ToBoolean(r("GGGeliefert")),
                .GleichgewichtsStatistikBerechnet = ConversionHelper.ToBoolean(r("GGBerechnet")), .GleichgewichtsStatistikBerechnetWirkung = ConversionHelper.ToInt32(r("GGBerechnetWirkung")),
                .Disposition = ConversionHelper.ToBoolean(r("Disposition")), .FibuUebergabe = ConversionHelper.ToBoolean(r("FibuUebergabe"))}
        End Function
    End Class

    Public Class BelegSteuer
        Public Property Steuercode As Integer
        Public Property Umsatzsteuer As Umsatzsteuer
    End Class

    Public Class BelegZKD
        Public Property Zkd As String
        Public Property Inkassoart As Integer
    End Class

    ''' <summary>What Load reads besides number, account and positions: header values and user
    ''' fields, one tax entry per tax code of the positions, the payment terms of the header.</summary>
    Partial Public Class Beleg
        ''' <summary>A purchase document (KHKEK* tables) instead of a sales document.</summary>
        Public Property Einkauf As Boolean
        Public Property Bruttobetrag As Decimal
        Public ReadOnly Property Steuern As New List(Of BelegSteuer)
        Public ReadOnly Property ZKDs As New List(Of BelegZKD)

        Public ReadOnly Property VKRechnungsempfaenger As String
            Get
                Return Kto
            End Get
        End Property

        Private ReadOnly Property Bereich As String
            Get
                Return If(Einkauf, "EK", "VK")
            End Get
        End Property

        Private Sub LoadRest()
            Dim h = Rows(Mandant, "SELECT * FROM khk" & Bereich & "belege WHERE Mandant=@p0 AND BelID=@p1", Mandant.Id, BelID)(0)
            Belegdatum = ConversionHelper.ToDateTime(h("Belegdatum"))
            Periode = ConversionHelper.ToInt16(h("Periode"))
            Wkz = ConversionHelper.ToString(h("Wkz"))
            Bruttobetrag = ConversionHelper.ToDecimal(h("Bruttobetrag"))
            For Each f In h.Where(Function(x) x.Key.StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                _user(f.Key) = f.Value
            Next
            ZKDs.Clear()
            ZKDs.Add(New BelegZKD With {.Zkd = ConversionHelper.ToString(h("Zahlungskond")), .Inkassoart = ConversionHelper.ToInt32(h("Inkassoart"))})
            Steuern.Clear()
            For Each r In Rows(Mandant, "SELECT DISTINCT Steuercode FROM khk" & Bereich & "belegepositionen WHERE Mandant=@p0 AND BelID=@p1 AND Steuercode IS NOT NULL", Mandant.Id, BelID)
                Steuern.Add(New BelegSteuer With {.Steuercode = CInt(r("Steuercode")), .Umsatzsteuer = Mandant.UmsatzsteuerManager.GetUmsatzsteuer(CInt(r("Steuercode")), Wkz, False)})
            Next
        End Sub
    End Class
End Namespace

Namespace Sagede.OfficeLine.Wawi.BelegProxyEngine
    Public Class DcmContextBelegProxyAfterSave
        Inherits DcmContextEngine
        Public ReadOnly Property Beleg As Wawi.BelegEngine.Beleg

        Public Sub New(mandant As Mandant, listId As DcmDefinitionManager.DcmListId, beleg As Wawi.BelegEngine.Beleg)
            MyBase.New(mandant, listId)
            Me.Beleg = beleg
        End Sub
    End Class
End Namespace

Namespace Sagede.OfficeLine.Wawi.LagerEngine
    ''' <summary>A saved stock posting (KHKLagerplatzbuchungen).</summary>
    Public Class Lagerplatzbuchung
        Public Property BuchungsHandle As Integer
        Public Property Artikelnummer As String
        Public Property AuspraegungsHandle As Integer

        Public Sub New(mandant As Mandant, handle As Integer)
            Dim r = Rows(mandant, "SELECT * FROM khklagerplatzbuchungen WHERE Mandant=@p0 AND BuchungsHandle=@p1", mandant.Id, handle).FirstOrDefault()
            If r Is Nothing Then Throw New InvalidOperationException("Lagerplatzbuchung " & handle & " nicht vorhanden")
            BuchungsHandle = handle
            Artikelnummer = ConversionHelper.ToString(r("Artikelnummer"))
            AuspraegungsHandle = ConversionHelper.ToInt32(r("AuspraegungID"))
        End Sub
    End Class

    Public Class DcmContextLagerbuchung
        Inherits DcmContextEngine
        Public ReadOnly Property LagerplatzBuchung As Lagerplatzbuchung

        Public Sub New(mandant As Mandant, listId As DcmDefinitionManager.DcmListId, buchung As Lagerplatzbuchung)
            MyBase.New(mandant, listId)
            LagerplatzBuchung = buchung
        End Sub
    End Class
End Namespace

Namespace Sagede.OfficeLine.Rewe.Buchungsautomat
    ''' <summary>Booking sessions (KHKBuchungssitzungen).</summary>
    Public Class Sitzung
        Implements IDisposable
        Private ReadOnly _mandant As Mandant

        Public Sub New(mandant As Mandant)
            _mandant = mandant
        End Sub

        ''' <summary>The session with these values, 0 when there is none.</summary>
        Public Function GetCurrentHandle(periode As Integer, bezeichnung As String, datum As Date, journal As Integer, status As Integer, benutzer As String) As Integer
            Dim r = Rows(_mandant, "SELECT SitzungsHandle FROM khkbuchungssitzungen WHERE Mandant=@p0 AND Periode=@p1 AND Bezeichnung=@p2 AND Datum=@p3 AND Journal=@p4 AND Status=@p5 AND Benutzer=@p6", _mandant.Id, periode, bezeichnung, datum, journal, status, benutzer).FirstOrDefault()
            Return If(r Is Nothing, 0, CInt(r("SitzungsHandle")))
        End Function

        Public Function GetNewHandle(periode As Integer, bezeichnung As String, datum As Date, journal As Integer, status As Integer, benutzer As String) As Integer
            Return CInt(Rows(_mandant, "INSERT INTO khkbuchungssitzungen (Mandant, Periode, Bezeichnung, Datum, Journal, Status, Benutzer) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6) RETURNING SitzungsHandle", _mandant.Id, periode, bezeichnung, datum, journal, status, benutzer)(0)("SitzungsHandle"))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Zahlungskondition
        Public Property Inkassoart As Integer
        Public Property Schluessel As String
    End Class

    Public Class OPPosition
        Public Property Faelligkeit As Date
        Public Property OPDatum As Date
        Public Property OPNummer As String
        Public Property Betrag As Decimal
        Public Property KontokorrentNummer As String
        Public Property SteuerCode As Integer
        Public ReadOnly Property Zahlungskondition As New Zahlungskondition
    End Class

    Public Class OPPositionen
        Inherits List(Of OPPosition)

        Public Overloads Function Add() As OPPosition
            Dim op As New OPPosition
            Add(op)
            Return op
        End Function
    End Class

    Public Class Buchung
        Public Property Journal As Integer
        Public Property Periode As Integer
        Public Property SitzungsHandle As Integer
        Public Property KontoSoll As Konto
        Public Property KontoHaben As Konto
        Public Property AdressHandle As Integer
        Public Property BuchungsDatum As Date
        Public Property BelegDatum As Date
        Public Property BelegNummer As String
        Public Property BuchungsText As String
        Public Property BuchungsBetrag As Decimal
        Public Property Wkz As String
        Public Property SteuerCode As Integer
        Public Property SteuerBerechnung As Integer
        Public Property SteuerBetrag As Decimal
        Public Property Attribut As Integer
        Public ReadOnly Property OPPositionen As New OPPositionen
    End Class

    ''' <summary>Update writes the booking begun by AddNew to KHKBuchungsjournal and gives its ID, or
    ''' 0 with the reason in the Mandant's ApplicationStateInfo.</summary>
    Public Class Transaktion
        Private ReadOnly _mandant As Mandant
        Public Property Buchung As Buchung

        Public Sub New(mandant As Mandant)
            _mandant = mandant
        End Sub

        Public Sub AddNew()
            Buchung = New Buchung
        End Sub

        Public Function Update(pruefen As Boolean) As Integer
            Try
                With Buchung
                    Return CInt(Rows(_mandant, "INSERT INTO khkbuchungsjournal (Mandant, Journal, Periode, SitzungsHandle, KontoSoll, KontoHaben, AdressHandle, BuchungsBetrag, Wkz, SteuerCode, SteuerBetrag, BelegNummer, BuchungsText, BelegDatum, BuchungsDatum, Attribut) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15) RETURNING ID",
                        _mandant.Id, .Journal, .Periode, .SitzungsHandle, .KontoSoll.Kto, .KontoHaben.Kto, .AdressHandle, .BuchungsBetrag, .Wkz, .SteuerCode, .SteuerBetrag, .BelegNummer, .BuchungsText, .BelegDatum, .BuchungsDatum, .Attribut)(0)("ID"))
                End With
            Catch ex As Exception
                _mandant.ApplicationStateInfo.Description = ex.Message
                Return 0
            End Try
        End Function
    End Class
End Namespace
