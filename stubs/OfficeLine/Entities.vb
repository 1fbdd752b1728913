' Stand-in for Office Line (host program, not here): the business entities Adressen, Kontokorrent and
' Ansprechpartner (Sagede.OfficeLine.Data.Entities.Main) behind MainDevice.Entities, and
' MainDevice.GetTan. An item's fields are the columns of its KHK table, its user-defined fields
' the USER_ columns; GetItem reads the row, Save writes it back (INSERT or UPDATE with parameters).
Imports System.Reflection
Imports Npgsql
Imports Sagede.OfficeLine.Data.Entities
Imports Sagede.OfficeLine.Data.Entities.Main

Namespace Sagede.OfficeLine.Data.Entities
    Public Interface IEntityAdapter
    End Interface

    Public Class UserDefinedField
        Public Property Value As Object
    End Class

    Public MustInherit Class EntityItem
        Private _connection As GenericConnection
        Private _isNew As Boolean = True
        Private ReadOnly _table As String, _key As String
        Public ReadOnly Property UserDefinedFields As New Dictionary(Of String, UserDefinedField)(StringComparer.OrdinalIgnoreCase)

        Protected Sub New(table As String, key As String)
            _table = table
            _key = key
        End Sub

        Private Function Command(sql As String, ParamArray values As Object()) As NpgsqlCommand
            Dim cmd = _connection.Command(sql)
            For i = 0 To values.Length - 1
                cmd.Parameters.Add(SqlDialect.Parameter("p" & i, values(i)))
            Next
            Return cmd
        End Function

        Private Function Prop(name As String) As FieldInfo
            Return Me.GetType().GetField(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase Or BindingFlags.DeclaredOnly)
        End Function

        ''' <summary>Reads the row (Mandant, key), or with key Nothing only the table's columns for a new
        ''' item; False when there is no such row.</summary>
        Friend Function Load(device As IGenericDevice, key As Object, mandant As Short) As Boolean
            _connection = DirectCast(device.GenericConnection, GenericConnection)
            Using cmd = Command("SELECT * FROM " & _table & If(key Is Nothing, " WHERE 1=2", " WHERE Mandant=@p0 AND " & _key & "=@p1"), mandant, key), reader = cmd.ExecuteReader()
                Dim found = reader.Read()
                For i = 0 To reader.FieldCount - 1
                    Dim value = If(found AndAlso Not reader.IsDBNull(i), reader.GetValue(i), Nothing)
                    Dim p = Prop(reader.GetName(i))
                    If reader.GetName(i).StartsWith("user_", StringComparison.OrdinalIgnoreCase) Then
                        UserDefinedFields(reader.GetName(i)) = New UserDefinedField With {.Value = value}
                    ElseIf p IsNot Nothing AndAlso value IsNot Nothing Then
                        p.SetValue(Me, CTypeDynamic(value, p.FieldType))
                    End If
                Next
                _isNew = Not found
                Return found
            End Using
        End Function

        Public Sub Save()
            Dim mandant = Prop("Mandant").GetValue(Me), key = Prop(_key)
            If _isNew AndAlso key.FieldType Is GetType(Integer) AndAlso CInt(key.GetValue(Me)) = 0 Then
                Using cmd = Command("SELECT COALESCE(MAX(" & _key & "),0)+1 FROM " & _table & " WHERE Mandant=@p0", mandant)
                    key.SetValue(Me, CInt(cmd.ExecuteScalar()))
                End Using
            End If
            ' A new row leaves out what is unset, so the table's defaults apply.
            Dim columns = Me.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Select(Function(f) (Name:=f.Name, Value:=f.GetValue(Me))).
                Concat(UserDefinedFields.Select(Function(u) (Name:=u.Key, Value:=u.Value.Value))).
                Select(Function(c) (c.Name, Value:=If(TypeOf c.Value Is Date AndAlso CDate(c.Value) = Date.MinValue, Nothing, c.Value))).
                Where(Function(c) Not _isNew OrElse c.Value IsNot Nothing).ToList()
            Dim names = columns.Select(Function(c) c.Name).ToList()
            Dim sql = If(_isNew,
                "INSERT INTO " & _table & "(" & String.Join(",", names) & ") VALUES (" & String.Join(",", names.Select(Function(n, i) "@p" & (i + 2))) & ")",
                "UPDATE " & _table & " SET " & String.Join(",", names.Select(Function(n, i) n & "=@p" & (i + 2))) & " WHERE Mandant=@p0 AND " & _key & "=@p1")
            Using cmd = Command(sql, {mandant, key.GetValue(Me)}.Concat(columns.Select(Function(c) c.Value)).ToArray())
                cmd.ExecuteNonQuery()
            End Using
            _isNew = False
        End Sub

        Public Sub Delete()
            Using cmd = Command("DELETE FROM " & _table & " WHERE Mandant=@p0 AND " & _key & "=@p1", Prop("Mandant").GetValue(Me), Prop(_key).GetValue(Me))
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class EntitySet(Of T As {EntityItem, New})
        Private ReadOnly _device As IGenericDevice

        Friend Sub New(device As IGenericDevice)
            _device = device
        End Sub

        ''' <summary>The item of that key in the Mandant, Nothing when there is none.</summary>
        Public Function GetItem(key As Object, mandant As Short) As T
            Dim item As New T
            Return If(item.Load(_device, key, mandant), item, Nothing)
        End Function

        Public Function CreateItem() As T
            Dim item As New T
            item.Load(_device, Nothing, 0)
            Return item
        End Function
    End Class
End Namespace

Namespace Sagede.OfficeLine.Data.Entities.Main
    Partial Public Class MainEntities
        Implements IEntityAdapter
        Public ReadOnly Adressen As EntitySet(Of AdressenItem)
        Public ReadOnly Kontokorrent As EntitySet(Of KontokorrentItem)
        Public ReadOnly Ansprechpartner As EntitySet(Of AnsprechpartnerItem)

        Friend Sub New(device As IGenericDevice)
            Adressen = New EntitySet(Of AdressenItem)(device)
            Kontokorrent = New EntitySet(Of KontokorrentItem)(device)
            Ansprechpartner = New EntitySet(Of AnsprechpartnerItem)(device)
            Adressenverweise = New AdressenverweiseAdapter(device)
        End Sub

        Public ReadOnly Property Adapter As IEntityAdapter
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class AdressenItem
        Inherits EntityItem
        Public Sub New()
            MyBase.New("KHKAdressen", "Adresse")
        End Sub
        Public Mandant As Short
        Public Adresse As Integer
        Public A1Besteuerung, Aktiv As Short
        Public Erstkontakt As Date
        Public Abladestelle, Anrede, Ansprache, Auswertungskennzeichen, EMail, Gruppe, Homepage, Kategorie, LieferLand, LieferOrt, LieferPLZ, LieferStrasse, LieferZusatz, Matchcode, Memo, Mobilfunk, Name1, Name2, PostLand, PostOrt, PostPLZ, PostStrasse, PostZusatz, Referenz, Sprache, Telefax, Telefon, Werkschluessel As String
    End Class

    Public Class KontokorrentItem
        Inherits EntityItem
        Public Sub New()
            MyBase.New("KHKKontokorrent", "Kto")
        End Sub
        Public Mandant As Short
        Public Kto As String
        Public Adresse, Preisliste, Rabattliste, TransferSchemaID As Integer
        Public Aktiv, Bebuchbarkeit, Besteuerung, EUDreiecksgeschaeft, Inkassoart, IstGesperrt, Liefermoral, Mahnwesen, Nettobedingung, Preiskennzeichen, Provisionsfaehig, Skontobedingung1, Skontobedingung2, Teillieferungen, Zahlungsavis, Zahlungsmoral, Zahlungsverkehr As Short
        Public Kreditlimit, Rabattsatz, Skontoprozent1, Skontoprozent2 As Decimal
        Public LetzteMahnung, LetzterUmsatz As Date
        Public ABCKlasse, Auswertungskennzeichen, DataNormLiefKuerzel, Erloescode, EULand, EUUStID, Formularvariante, GegenKto, Geschaeftsart, Gruppe, Kostenstelle, Kostentraeger, KtoArt, KtoTyp, KundenSteuerNr, Lieferbedingung, Matchcode, Rabattgruppe, Rechnungsempfaenger, Rechnungskreis, Referenznummer, Sammelkto, Tour, Verkehrszweig, Versand, Vertreter, WKz, Zahlungskond As String
    End Class

    Public Class AnsprechpartnerItem
        Inherits EntityItem
        Public Sub New()
            MyBase.New("KHKAnsprechpartner", "Nummer")
        End Sub
        Public Mandant As Short
        Public Nummer, Adresse As Integer
        Public Ansprechpartner, Anrede, Vorname, Nachname, Telefon, Telefax, EMail As String
    End Class
End Namespace

Namespace Sagede.OfficeLine.Data.Devices.Main
    Partial Public Class MainDevice
        Public ReadOnly Property Entities As New MainEntities(Me)

        ''' <summary>The next number of the table's counter in KHKTan (Mandant, Tabelle, Tan), from 1.</summary>
        Public Function GetTan(table As String, mandant As Short) As Integer
            Dim connection = DirectCast(GenericConnection, GenericConnection)
            For Each statement As String In {"UPDATE KHKTan SET Tan=Tan+1 WHERE Mandant=@m AND Tabelle=@t RETURNING Tan", "INSERT INTO KHKTan(Mandant,Tabelle,Tan) VALUES (@m,@t,1) RETURNING Tan"}
                Using cmd = connection.Command(statement)
                    cmd.Parameters.Add(SqlDialect.Parameter("m", mandant))
                    cmd.Parameters.Add(SqlDialect.Parameter("t", table))
                    Dim tan = cmd.ExecuteScalar()
                    If tan IsNot Nothing Then Return CInt(tan)
                End Using
            Next
        End Function
    End Class
End Namespace
