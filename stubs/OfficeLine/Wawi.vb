' Stand-in for Office Line's merchandise management (host program, not here) as the connector (Meltedor.ShopwareConnector)
' and the order updater (Meltedor.ShopwareServiceOrders) call it: sales documents (Beleg/BelegPosition, saved to and loaded
' from KHKVKBelege/KHKVKBelegePositionen, process quantities from KHKVKVorgaengePositionen),
' stock forecast (GetLagerMengen from KHKDispoArtikel), currencies (KHKWaehrungen), week numbers
' and the two-argument conversions.
Imports Sagede.Core.Tools
Imports Sagede.OfficeLine.Data
Imports Sagede.OfficeLine.Engine
Imports Sagede.OfficeLine.Wawi.Tools

Namespace Sagede.OfficeLine.Wawi.Tools
    Public Enum Erfassungsart
        ID_Auftrag = 4000
        fWDisposition = 4001
        NormaleVerkaufsabrechnung = 4100
    End Enum

    Public Enum Positionstyp
        Artikel = 1
        Artikelposition = 1
    End Enum
End Namespace

Namespace Sagede.OfficeLine.Wawi.BelegEngine
    Public Class BelegError
        Public Property Description As String
    End Class

    ''' <summary>The document type (KHKVKBelegarten) of a document.</summary>
    Public Class Belegart
        Public Property GleichgewichtsStatistikGeliefert As Boolean
    End Class

    ''' <summary>A sales document: what is set is kept and Save writes it to KHKVKBelege (header,
    ''' user fields as columns) and KHKVKBelegePositionen.</summary>
    Public Class Beleg
        Private Const Columns As String = "Belegkennzeichen Belegdatum Periode Kto Bearbeiter Wkz Fremdwaehrungskurs A0Anrede A0Name1 A0Name2 A0Strasse A0Postleitzahl A0Ort A0Zusatz A1Anrede A1Name1 A1Name2 A1Strasse A1Postleitzahl A1Ort A1Zusatz A1Land"
        Friend ReadOnly Mandant As Mandant
        Private ReadOnly _user As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Errors As New List(Of BelegError)
        Public ReadOnly Property Positionen As New List(Of BelegPosition)
        Public Property BelID As Integer
        Public Property Belegkennzeichen As String
        Public Property Belegdatum As Date
        Public Property Periode As Short
        Public Property Kto As String
        Public Property Bearbeiter As String
        Public Property Wkz As String
        Public Property Fremdwaehrungskurs As Decimal = 1
        Public Property A0Anrede As String
        Public Property A0Name1 As String
        Public Property A0Name2 As String
        Public Property A0Strasse As String
        Public Property A0Postleitzahl As String
        Public Property A0Ort As String
        Public Property A0Zusatz As String
        Public Property A1Anrede As String
        Public Property A1Name1 As String
        Public Property A1Name2 As String
        Public Property A1Strasse As String
        Public Property A1Postleitzahl As String
        Public Property A1Ort As String
        Public Property A1Zusatz As String
        Public Property A1Land As String

        Public Sub New(mandant As Mandant, art As Erfassungsart)
            Me.Mandant = mandant
        End Sub

        Public Sub Initialize(kennzeichen As String, datum As Date, periode As Short)
            Belegkennzeichen = kennzeichen
            Belegdatum = datum
            Me.Periode = periode
            Wkz = If(ConversionHelper.ToString(Mandant.PropertyManager.GetValue(21)), "")
            If Wkz = "" Then Wkz = "EUR"
        End Sub

        Public Sub SetKonto(konto As String, refresh As Boolean)
            Kto = konto
        End Sub

        Public Property UserProperty(name As String) As Object
            Get
                Return If(_user.ContainsKey(name), _user(name), Nothing)
            End Get
            Set(value As Object)
                _user(name) = value
            End Set
        End Property

        Public ReadOnly Property Belegart As Belegart
            Get
                Return BelegEngine.Belegart.Read(Mandant, Bereich, Belegkennzeichen)
            End Get
        End Property

        Public ReadOnly Property Handle As Integer
            Get
                Return BelID
            End Get
        End Property

        Public ReadOnly Property Kennzeichen As String
            Get
                Return Belegkennzeichen
            End Get
        End Property

        Public Property HandleReferenzbeleg As Integer

        Public ReadOnly Property BelegnummerFormatiert As String
            Get
                Return Belegkennzeichen & "-" & BelID.ToString("000000")
            End Get
        End Property

        Public Sub Renumber()
            For i = 0 To Positionen.Count - 1
                Positionen(i).Position = i + 1
            Next
        End Sub

        Public Function Validate() As Boolean
            Errors.Clear()
            If String.IsNullOrEmpty(Kto) OrElse Rows(Mandant, "SELECT Kto FROM KHKKontokorrent WHERE Mandant=@p0 AND Kto=@p1", Mandant.Id, Kto).Count = 0 Then Errors.Add(New BelegError With {.Description = "Konto '" & Kto & "' ist nicht vorhanden"})
            For Each p In Positionen.Where(Function(x) Rows(Mandant, "SELECT Artikelnummer FROM KHKArtikel WHERE Mandant=@p0 AND Artikelnummer=@p1", Mandant.Id, x.Artikelnummer).Count = 0)
                Errors.Add(New BelegError With {.Description = "Artikel '" & p.Artikelnummer & "' ist nicht vorhanden"})
            Next
            Return Errors.Count = 0
        End Function

        Public Function Save(Optional validate As Boolean = True) As Boolean
            If validate AndAlso Not Me.Validate() Then Return False
            Dim fields As New Dictionary(Of String, Object)(_user, StringComparer.OrdinalIgnoreCase) From {{"Mandant", Mandant.Id}}
            For Each name In Columns.Split(" "c)
                fields(name) = CallByName(Me, name, CallType.Get)
            Next
            BelID = Insert("KHKVKBelege", fields, "BelID")
            For Each p In Positionen
                Insert("KHKVKBelegePositionen", New Dictionary(Of String, Object)(p.UserFields, StringComparer.OrdinalIgnoreCase) From {
                    {"Mandant", Mandant.Id}, {"BelID", BelID}, {"Position", p.Position}, {"Positionstyp", CInt(p.Positionstyp)}, {"Artikelnummer", p.Artikelnummer}, {"AuspraegungID", p.AuspraegungID},
                    {"Menge", p.Menge}, {"MengeBasis", p.MengeBasis}, {"Einzelpreis", p.Einzelpreis}, {"Rabatt", p.Rabatt}, {"RabattBetrag", p.RabattBetrag}}, "BelPosID")
            Next
            Return True
        End Function

        Private Function Insert(table As String, fields As Dictionary(Of String, Object), key As String) As Integer
            Using cmd = DirectCast(Mandant.MainDevice.GenericConnection, GenericConnection).Command("INSERT INTO " & table & "(" & String.Join(",", fields.Keys) & ") VALUES (" & String.Join(",", fields.Keys.Select(Function(k) "@" & k)) & ") RETURNING " & key)
                For Each f In fields
                    cmd.Parameters.Add(SqlDialect.Parameter(f.Key, f.Value))
                Next
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Function

        Public Sub Load(belId As Integer)
            Dim head = Rows(Mandant, "SELECT * FROM KHK" & Bereich & "Belege WHERE Mandant=@p0 AND BelID=@p1", Mandant.Id, belId).FirstOrDefault()
            If head Is Nothing Then Throw New InvalidOperationException("Beleg " & belId & " nicht vorhanden")
            Me.BelID = belId
            Belegkennzeichen = ConversionHelper.ToString(head("Belegkennzeichen"))
            Kto = ConversionHelper.ToString(head("Kto"))
            HandleReferenzbeleg = ConversionHelper.ToInt32(head("ReferenzBelID"))
            Positionen.Clear()
            For Each r In Rows(Mandant, "SELECT P.*, V.GGBestellt, V.GGGeliefert FROM KHK" & Bereich & "BelegePositionen P LEFT JOIN KHKVKVorgaengePositionen V ON V.VorPosID=P.VorPosID WHERE P.Mandant=@p0 AND P.BelID=@p1 ORDER BY P.Position", Mandant.Id, belId)
                Positionen.Add(New BelegPosition(Me) With {.Handle = ConversionHelper.ToInt32(r("BelPosID")), .VorgangspositionsHandle = ConversionHelper.ToInt32(r("VorPosID")), .Position = ConversionHelper.ToInt32(r("Position")),
                    .Positionstyp = ConversionHelper.ToInt32(r("Positionstyp")), .Artikelnummer = ConversionHelper.ToString(r("Artikelnummer")), .AuspraegungID = ConversionHelper.ToInt32(r("AuspraegungID")), .Menge = ConversionHelper.ToDecimal(r("Menge")),
                    .GleichgewichtsstatistikBestellt = ConversionHelper.ToDecimal(r("GGBestellt")), .GleichgewichtsstatistikGeliefert = ConversionHelper.ToDecimal(r("GGGeliefert"))})
            Next
            LoadRest()
        End Sub

        Public Function Delete() As Boolean
            Errors.Clear()
            If Rows(Mandant, "SELECT BelID FROM KHKVKBelege WHERE Mandant=@p0 AND ReferenzBelID=@p1", Mandant.Id, BelID).Count > 0 Then
                Errors.Add(New BelegError With {.Description = "Beleg " & BelegnummerFormatiert & " hat Folgebelege"})
                Return False
            End If
            Rows(Mandant, "DELETE FROM KHKVKBelegePositionen WHERE Mandant=@p0 AND BelID=@p1", Mandant.Id, BelID)
            Rows(Mandant, "DELETE FROM KHKVKBelege WHERE Mandant=@p0 AND BelID=@p1", Mandant.Id, BelID)
            Return True
        End Function
    End Class

    ''' <summary>A document position; SetArtikel/RefreshArtikelpreis take the price of the
    ''' account's price list (KHKKontokorrent.Preisliste, KHKPreislistenArtikel AbMenge 0).</summary>
    Public Class BelegPosition
        Private ReadOnly _beleg As Beleg
        Friend ReadOnly UserFields As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Property Position As Integer
        Public Property Positionstyp As Positionstyp
        Public Property Artikelnummer As String
        Public Property AuspraegungID As Integer
        Public Property Menge As Decimal
        Public Property MengeBasis As Decimal
        Public Property Einzelpreis As Decimal
        Public Property Rabatt As Decimal
        Public Property RabattBetrag As Decimal
        Public Property Handle As Integer
        Public Property VorgangspositionsHandle As Integer
        Public Property GleichgewichtsstatistikBestellt As Decimal
        Public Property GleichgewichtsstatistikGeliefert As Decimal

        Public ReadOnly Property AuspraegungsHandle As Integer
            Get
                Return AuspraegungID
            End Get
        End Property

        Public Sub New(beleg As Beleg)
            _beleg = beleg
        End Sub

        Public Sub Initialize(typ As Positionstyp)
            Positionstyp = typ
        End Sub

        Public WriteOnly Property UserDefinedProperty(name As String) As Object
            Set(value As Object)
                UserFields(name) = value
            End Set
        End Property

        Public Sub SetArtikel(artikelnummer As String, auspraegungId As Integer)
            Me.Artikelnummer = artikelnummer
            Me.AuspraegungID = auspraegungId
            RefreshArtikelpreis()
        End Sub

        Public Sub RefreshArtikelpreis()
            Dim m = _beleg.Mandant
            Dim konto = Rows(m, "SELECT Preisliste, Rabattsatz FROM KHKKontokorrent WHERE Mandant=@p0 AND Kto=@p1", m.Id, _beleg.Kto).FirstOrDefault()
            Dim preis = Rows(m, "SELECT Einzelpreis FROM KHKPreislistenArtikel WHERE Mandant=@p0 AND ListeID=@p1 AND AbMenge=0 AND AuspraegungID=@p2 AND Artikelnummer=@p3", m.Id, ConversionHelper.ToInt32(konto?("Preisliste")), AuspraegungID, Artikelnummer).FirstOrDefault()
            Einzelpreis = ConversionHelper.ToDecimal(preis?("Einzelpreis"))
            Rabatt = ConversionHelper.ToDecimal(konto?("Rabattsatz"))
        End Sub
    End Class
End Namespace

Namespace Sagede.OfficeLine.Wawi.LagerEngine.BasicFunctions
    Public Module Lagermengen
        ''' <summary>Stock at a date: the given stock plus the planned movements (KHKDispoArtikel)
        ''' due by then.</summary>
        Public Function GetLagerMengen(mandant As Mandant, artikelnummer As String, auspraegungId As Integer, kw As Integer, datum As Date, mitBestellungen As Boolean, mitAuftraegen As Boolean, mitProduktion As Boolean, menge1 As Decimal, menge2 As Decimal, lagerbestand As Decimal) As Decimal
            Return lagerbestand + ConversionHelper.ToDecimal(Rows(mandant, "SELECT SUM(Menge) AS Menge FROM KHKDispoArtikel WHERE Mandant=@p0 AND AuspraegungID=@p1 AND Artikelnummer=@p2 AND Liefertermin<=@p3", mandant.Id, auspraegungId, artikelnummer, datum.Date)(0)("Menge"))
        End Function
    End Module
End Namespace

Namespace OLSysTool81
    Public Class BasicFunctions
    End Class

    Public Class DateFunctions
        Public Function glDate2Week(datum As Date) As Integer
            Return Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(datum, Globalization.CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
        End Function
    End Class
End Namespace

Namespace Sagede.OfficeLine.Engine
    Partial Public Class Mandant
        Private _waehrungen As WaehrungsManager
        Public ReadOnly Property WaehrungsManager As WaehrungsManager
            Get
                If _waehrungen Is Nothing Then _waehrungen = New WaehrungsManager(Me)
                Return _waehrungen
            End Get
        End Property
    End Class

    Public Enum WaehrungEnums
        olCurrTageskurs = 1
    End Enum

    ''' <summary>Currencies of the Mandant: the base currency is property 21, the rates of the
    ''' others (units per base unit) are in KHKWaehrungen (Mandant, Wkz, Kurs).</summary>
    Public Class WaehrungsManager
        Private ReadOnly _mandant As Mandant

        Friend Sub New(mandant As Mandant)
            _mandant = mandant
        End Sub

        Public Function IsFremdwaehrung(wkz As String, periode As Integer) As Boolean
            Return Not String.Equals(wkz, ConversionHelper.ToString(_mandant.PropertyManager.GetValue(21)), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function GetWaehrung(wkz As String) As _Waehrung
            Return New _Waehrung With {.Wkz = wkz, .Mandant = _mandant}
        End Function

        Public Function CreateUmrechnung(von As String, nach As String, periode As Integer) As WaehrungUmrechnung
            Return New WaehrungUmrechnung With {.Faktor = GetWaehrung(nach).Kurs(_mandant.Id, periode, WaehrungEnums.olCurrTageskurs) / GetWaehrung(von).Kurs(_mandant.Id, periode, WaehrungEnums.olCurrTageskurs)}
        End Function
    End Class

    Public Class _Waehrung
        Friend Mandant As Mandant
        Public Property Wkz As String

        Public Function Kurs(mandantId As Short, periode As Integer, art As WaehrungEnums) As Decimal
            If Not Mandant.WaehrungsManager.IsFremdwaehrung(Wkz, periode) Then Return 1D
            Dim value = ConversionHelper.ToDecimal(Rows(Mandant, "SELECT Kurs FROM KHKWaehrungen WHERE Mandant=@p0 AND Wkz=@p1", mandantId, Wkz).FirstOrDefault()?("Kurs"))
            If value = 0 Then Throw New InvalidOperationException("Kein Kurs für " & Wkz)
            Return value
        End Function
    End Class

    Public Class WaehrungUmrechnung
        Public Property Faktor As Decimal

        Public Function Calculate(betrag As Decimal) As Decimal
            Return Math.Round(betrag * Faktor, 2)
        End Function
    End Class
End Namespace

Namespace Sagede.OfficeLine.Data.Enumerations
    Public Enum ParameterTyp
        ByItem = 1
        ByItem2 = 3
    End Enum
End Namespace

Namespace Sagede.Core.Tools
    Partial Public Class ConversionHelper
        ''' <summary>Values as the shop sends them: with invariant = True a point is the decimal sign.</summary>
        Public Shared Function ToDouble(value As Object, invariant As Boolean) As Double
            If Not invariant OrElse TypeOf value IsNot String Then Return ToDouble(value)
            Return If(String.IsNullOrWhiteSpace(CStr(value)), 0.0, Double.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture))
        End Function

        Public Shared Shadows Function ToString(value As Object, invariant As Boolean) As String
            Return If(invariant, System.Convert.ToString(If(value Is DBNull.Value, Nothing, value), Globalization.CultureInfo.InvariantCulture), ToString(value))
        End Function
    End Class
End Namespace
