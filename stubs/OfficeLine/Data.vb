' Stand-in for the Office Line data layer (Sagede.OfficeLine.Data): the add-on's SQL runs for real
' on PostgreSQL through Npgsql. Only what SQL cannot absorb is rewritten (SqlDialect); the rest is
' done by the compat objects in sql/compat.sql.
Imports Npgsql

Namespace Sagede.OfficeLine.Data

    Public Interface IGenericDevice
        ReadOnly Property GenericConnection As IGenericConnection
    End Interface

    Public Class GenericDevice
        Implements IGenericDevice
        Private ReadOnly _connection As GenericConnection

        Public Sub New(connectionString As String)
            _connection = New GenericConnection(connectionString)
        End Sub

        Public ReadOnly Property GenericConnection As IGenericConnection Implements IGenericDevice.GenericConnection
            Get
                Return _connection
            End Get
        End Property
    End Class

    Public Interface IGenericConnection
        Function ExecuteNonQuery(sql As String) As Integer
        Function ExecuteReader(sql As String) As IGenericReader
        Function OpenRecordset(sql As String, Optional editable As Boolean = False) As IGenericRecordset
        Function CreateSqlStringCommand(sql As String) As IGenericCommand
        ReadOnly Property Lookup As GenericDataLookup
        ReadOnly Property Connection As NpgsqlConnection
    End Interface

    ''' <summary>A connection of its own for each thread that uses it: Npgsql runs one command at a
    ''' time on a connection, and a service's timers run their commands from several threads at once.</summary>
    Public Class GenericConnection
        Implements IGenericConnection
        Private ReadOnly _connection As Threading.ThreadLocal(Of NpgsqlConnection)

        Public Sub New(connectionString As String)
            _connection = New Threading.ThreadLocal(Of NpgsqlConnection)(
                Function()
                    Dim connection As New NpgsqlConnection(connectionString)
                    connection.Open()
                    Using cmd As New NpgsqlCommand("SET DateStyle='German, DMY'", connection)
                        cmd.ExecuteNonQuery()
                    End Using
                    Return connection
                End Function)
            ' This thread's connection opens now, so that a wrong database or login fails here.
            Dim opened = _connection.Value
        End Sub

        Public ReadOnly Property Connection As NpgsqlConnection Implements IGenericConnection.Connection
            Get
                Return _connection.Value
            End Get
        End Property

        Friend Function Command(sql As String) As NpgsqlCommand
            Return New NpgsqlCommand(SqlDialect.Rewrite(sql), Connection)
        End Function

        Public Function ExecuteNonQuery(sql As String) As Integer Implements IGenericConnection.ExecuteNonQuery
            Using cmd = Command(sql)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader(sql As String) As IGenericReader Implements IGenericConnection.ExecuteReader
            Return New GenericReader(Command(sql).ExecuteReader())
        End Function

        Public Function OpenRecordset(sql As String, Optional editable As Boolean = False) As IGenericRecordset Implements IGenericConnection.OpenRecordset
            Dim rs As New GenericRecordset(Me)
            rs.Open(sql, editable)
            Return rs
        End Function

        Public Function CreateSqlStringCommand(sql As String) As IGenericCommand Implements IGenericConnection.CreateSqlStringCommand
            Return New GenericCommand(Me, sql)
        End Function

        Public ReadOnly Property Lookup As GenericDataLookup Implements IGenericConnection.Lookup
            Get
                Return New GenericDataLookup(Me)
            End Get
        End Property
    End Class

    Public Interface IGenericCommand
        Sub AppendInParameter(name As String, type As Type, value As Object)
        Function ExecuteNonQuery() As Integer
        Function ExecuteReader() As IGenericReader
    End Interface

    Friend Class GenericCommand
        Implements IGenericCommand
        Private ReadOnly _cmd As NpgsqlCommand

        Public Sub New(connection As GenericConnection, sql As String)
            _cmd = connection.Command(sql)
        End Sub

        Public Sub AppendInParameter(name As String, type As Type, value As Object) Implements IGenericCommand.AppendInParameter
            _cmd.Parameters.Add(SqlDialect.Parameter(name, value))
        End Sub

        Public Function ExecuteNonQuery() As Integer Implements IGenericCommand.ExecuteNonQuery
            Return _cmd.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As IGenericReader Implements IGenericCommand.ExecuteReader
            Return New GenericReader(_cmd.ExecuteReader())
        End Function
    End Class

    Public Interface IGenericReader
        Inherits IDisposable
        Function Read() As Boolean
        Function GetValue(name As String) As Object
        Function GetInt32(name As String) As Integer
        Function GetString(name As String) As String
        Function GetBoolean(name As String) As Boolean
        Function GetDecimal(name As String) As Decimal
    End Interface

    ''' <summary>The rows are read at once, so the add-on's lookups can run on the connection while
    ''' it walks them.</summary>
    Friend Class GenericReader
        Implements IGenericReader
        Private ReadOnly _names As New List(Of String)
        Private ReadOnly _rows As New List(Of Object())
        Private _position As Integer = -1

        Public Sub New(reader As NpgsqlDataReader)
            Using reader
                For i = 0 To reader.FieldCount - 1
                    _names.Add(reader.GetName(i))
                Next
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    _rows.Add(values)
                End While
            End Using
        End Sub

        Public Function Read() As Boolean Implements IGenericReader.Read
            _position += 1
            Return _position < _rows.Count
        End Function

        Public Function GetValue(name As String) As Object Implements IGenericReader.GetValue
            Return _rows(_position)(SqlDialect.Ordinal(_names, name))
        End Function

        Public Function GetInt32(name As String) As Integer Implements IGenericReader.GetInt32
            Return Convert.ToInt32(GetValue(name))
        End Function

        Public Function GetString(name As String) As String Implements IGenericReader.GetString
            Return Convert.ToString(GetValue(name))
        End Function

        Public Function GetBoolean(name As String) As Boolean Implements IGenericReader.GetBoolean
            Return Convert.ToBoolean(GetValue(name))
        End Function

        Public Function GetDecimal(name As String) As Decimal Implements IGenericReader.GetDecimal
            Return Convert.ToDecimal(GetValue(name))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum GenericRecordsetState
        Closed = 0
        Opened = 1
    End Enum

    Public Interface IGenericRecordset
        Inherits IDisposable
        Sub Open(sql As String, Optional editable As Boolean = False)
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        ReadOnly Property RecordCount As Integer
        ReadOnly Property State As GenericRecordsetState
        Default Property Item(name As String) As Object
        Sub MoveNext()
        Sub MoveFirst()
        Sub AddNew()
        Sub Update()
        Sub Close()
    End Interface

    ''' <summary>The whole result is read on Open; AddNew/Update write the current row back to the
    ''' single table of the query (INSERT, or UPDATE by the row's ctid).</summary>
    Public Class GenericRecordset
        Implements IGenericRecordset
        Private ReadOnly _connection As GenericConnection
        Private _names As New List(Of String)
        Private _rows As New List(Of Object())
        Private _position As Integer
        Private _table As String
        Private _changed As New HashSet(Of Integer)
        Private _isNew As Boolean
        Private _state As GenericRecordsetState = GenericRecordsetState.Closed
        Private Const RowIdName As String = "olstub_ctid"

        Public Sub New(device As IGenericDevice)
            Me.New(DirectCast(device.GenericConnection, GenericConnection))
        End Sub

        Friend Sub New(connection As GenericConnection)
            _connection = connection
        End Sub

        Public Sub Open(sql As String, Optional editable As Boolean = False) Implements IGenericRecordset.Open
            _table = SqlDialect.SingleTable(sql)
            If _table IsNot Nothing Then sql = Regex.Replace(sql, "^\s*SELECT\s", "SELECT ctid::text AS " & RowIdName & ", ", RegexOptions.IgnoreCase)
            _names.Clear() : _rows.Clear() : _changed.Clear()
            Using cmd = _connection.Command(sql), reader = cmd.ExecuteReader()
                For i = 0 To reader.FieldCount - 1
                    _names.Add(reader.GetName(i))
                Next
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    _rows.Add(values)
                End While
            End Using
            _position = 0
            _isNew = False
            _state = GenericRecordsetState.Opened
        End Sub

        Public ReadOnly Property EOF As Boolean Implements IGenericRecordset.EOF
            Get
                Return _position >= _rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements IGenericRecordset.BOF
            Get
                Return _rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer Implements IGenericRecordset.RecordCount
            Get
                Return _rows.Count
            End Get
        End Property

        Public ReadOnly Property State As GenericRecordsetState Implements IGenericRecordset.State
            Get
                Return _state
            End Get
        End Property

        Default Public Property Item(name As String) As Object Implements IGenericRecordset.Item
            Get
                If EOF Then Throw New InvalidOperationException("Kein aktueller Datensatz: " & name)
                Return _rows(_position)(SqlDialect.Ordinal(_names, name))
            End Get
            Set(value As Object)
                If EOF Then Throw New InvalidOperationException("Kein aktueller Datensatz: " & name)
                Dim i = SqlDialect.Ordinal(_names, name)
                _rows(_position)(i) = If(value Is Nothing, DBNull.Value, value)
                _changed.Add(i)
            End Set
        End Property

        Public Sub MoveNext() Implements IGenericRecordset.MoveNext
            _position += 1
        End Sub

        Public Sub MoveFirst() Implements IGenericRecordset.MoveFirst
            _position = 0
        End Sub

        Public Sub AddNew() Implements IGenericRecordset.AddNew
            If _table Is Nothing Then Throw New NotSupportedException("AddNew braucht eine Abfrage auf genau eine Tabelle")
            Dim values(_names.Count - 1) As Object
            For i = 0 To values.Length - 1
                values(i) = DBNull.Value
            Next
            _rows.Add(values)
            _position = _rows.Count - 1
            _changed.Clear()
            _isNew = True
        End Sub

        Public Sub Update() Implements IGenericRecordset.Update
            If _table Is Nothing Then Throw New NotSupportedException("Update braucht eine Abfrage auf genau eine Tabelle")
            Dim columns = _changed.Where(Function(i) _names(i) <> RowIdName).ToList()
            Dim row = _rows(_position)
            Using cmd As New NpgsqlCommand() With {.Connection = _connection.Connection}
                For Each i In columns
                    cmd.Parameters.Add(SqlDialect.Parameter("p" & i, row(i)))
                Next
                If _isNew Then
                    cmd.CommandText = "INSERT INTO " & _table & If(columns.Count = 0, " DEFAULT VALUES", "(" & String.Join(",", columns.Select(Function(i) _names(i))) & ") VALUES (" & String.Join(",", columns.Select(Function(i) "@p" & i)) & ")") & " RETURNING ctid::text AS " & RowIdName & ", *"
                Else
                    If columns.Count = 0 Then Return
                    cmd.CommandText = "UPDATE " & _table & " SET " & String.Join(",", columns.Select(Function(i) _names(i) & "=@p" & i)) & " WHERE ctid=@rowid::tid RETURNING ctid::text AS " & RowIdName & ", *"
                    cmd.Parameters.AddWithValue("rowid", row(_names.IndexOf(RowIdName)))
                End If
                Using reader = cmd.ExecuteReader()
                    If reader.Read() Then
                        For i = 0 To reader.FieldCount - 1
                            Dim target = _names.FindIndex(Function(n) String.Equals(n, reader.GetName(i), StringComparison.OrdinalIgnoreCase))
                            If target >= 0 Then row(target) = reader.GetValue(i)
                        Next
                    End If
                End Using
            End Using
            _changed.Clear()
            _isNew = False
        End Sub

        Public Sub Close() Implements IGenericRecordset.Close
            _rows.Clear()
            _state = GenericRecordsetState.Closed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Interface IGenericDataLookup
        Function GetString(field As String, table As String, Optional where As String = "") As String
        Function GetInt32(field As String, table As String, Optional where As String = "") As Integer
        Function Sum(field As String, table As String, Optional where As String = "", Optional ignoreNull As Boolean = False) As Decimal
    End Interface

    ''' <summary>Single values: SELECT field FROM table WHERE where; no row gives the type's empty value.</summary>
    Public Class GenericDataLookup
        Implements IGenericDataLookup
        Private ReadOnly _connection As GenericConnection

        Public Sub New(connection As IGenericConnection)
            _connection = DirectCast(connection, GenericConnection)
        End Sub

        Public Sub New(device As IGenericDevice)
            Me.New(device.GenericConnection)
        End Sub

        Private Function Value(field As String, table As String, where As String) As Object
            Using cmd = _connection.Command("SELECT " & field & " FROM " & table & If(String.IsNullOrWhiteSpace(where), "", " WHERE " & where))
                Dim result = cmd.ExecuteScalar()
                Return If(result Is DBNull.Value, Nothing, result)
            End Using
        End Function

        Public Function GetString(field As String, table As String, Optional where As String = "") As String Implements IGenericDataLookup.GetString
            Return Convert.ToString(Value(field, table, where))
        End Function

        Public Function GetInt32(field As String, table As String, Optional where As String = "") As Integer Implements IGenericDataLookup.GetInt32
            Return Convert.ToInt32(Value(field, table, where))
        End Function

        Public Function GetInt16(field As String, table As String, Optional where As String = "") As Short
            Return Convert.ToInt16(Value(field, table, where))
        End Function

        Public Function GetDecimal(field As String, table As String, Optional where As String = "") As Decimal
            Return Convert.ToDecimal(Value(field, table, where))
        End Function

        Public Function GetBoolean(field As String, table As String, Optional where As String = "") As Boolean
            Dim result = Value(field, table, where)
            If TypeOf result Is String Then Return result.ToString() <> "" AndAlso result.ToString() <> "0"
            Return Convert.ToDecimal(result) <> 0
        End Function

        Public Function GetDateTime(field As String, table As String, Optional where As String = "") As Date
            Return Convert.ToDateTime(Value(field, table, where))
        End Function

        Public Function Sum(field As String, table As String, Optional where As String = "", Optional ignoreNull As Boolean = False) As Decimal Implements IGenericDataLookup.Sum
            Return Convert.ToDecimal(Value("SUM(" & field & ")", table, where))
        End Function

        Public Function RowCount(table As String, Optional where As String = "") As Integer
            Return Convert.ToInt32(Value("COUNT(*)", table, where))
        End Function
    End Class

    ''' <summary>The T-SQL the add-on writes, turned into PostgreSQL where SQL itself can't absorb it.</summary>
    Friend Module SqlDialect
        Private ReadOnly Rules As (Pattern As Regex, Replacement As String)() = {
            (New Regex("\[dbo\]\.|\bdbo\.", RegexOptions.IgnoreCase), ""),
            (New Regex("\[([^\]]*)\]"), "$1"),
            (New Regex("\bN'", RegexOptions.None), "'"),
            (New Regex("\bINFORMATION_SCHEMA\.TABLES\b", RegexOptions.IgnoreCase), "sys.information_schema_tables"),
            (New Regex("\b(DATEDIFF|DATEADD)\s*\(\s*(\w+)\s*,", RegexOptions.IgnoreCase), "$1('$2',"),
            (New Regex("\bCONVERT\s*\(\s*(\w+)\s*,\s*('[^']*'|[^,()]+)(\s*,\s*\d+)?\s*\)", RegexOptions.IgnoreCase), "CAST($2 AS $1)"),
            (New Regex("STUFF\s*\(\s*\(\s*SELECT\s+'([^']*)'\s*\+\s*(.+?)\s+FROM\s+(.+?)\s+FOR\s+XML\s+PATH\s*\(\s*''\s*\)\s*\)\s*,\s*1\s*,\s*1\s*,\s*''\s*\)", RegexOptions.IgnoreCase Or RegexOptions.Singleline), "(SELECT string_agg($2, '$1') FROM $3)"),
            (New Regex("(?<=[=<>\s(,])(-?\d+)(?=(AND|OR|GROUP|ORDER|WHERE|HAVING)\b)", RegexOptions.IgnoreCase), "$1 "),
            (New Regex("^\s*EXEC(?:UTE)?\s+(\w+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline), "SELECT $1($2)"),
            (New Regex("(?<=^SELECT \w+\(.*)@(\w+)\s*=", RegexOptions.IgnoreCase Or RegexOptions.Singleline), "$1=>")
        }
        Private ReadOnly TopRule As New Regex("^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private ReadOnly SingleTableRule As New Regex("^\s*SELECT\s+(?!DISTINCT\b)([^()]*?)\s+FROM\s+(\w+)(\s*$|\s+(WHERE|ORDER)\b(?!.*\b(JOIN|GROUP|UNION)\b))", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Public Function Rewrite(sql As String) As String
            For Each rule In Rules
                sql = rule.Pattern.Replace(sql, rule.Replacement)
            Next
            Dim top = TopRule.Match(sql)
            If top.Success Then sql = top.Groups(1).Value & top.Groups(3).Value.TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(2).Value
            Return sql
        End Function

        ''' <summary>The table of a plain SELECT on one table (no join, grouping or function in the
        ''' select list), which a recordset can write back to; Nothing otherwise.</summary>
        Public Function SingleTable(sql As String) As String
            Dim m = SingleTableRule.Match(Rewrite(sql))
            Return If(m.Success, m.Groups(2).Value, Nothing)
        End Function

        ''' <summary>First column of that name, case-insensitive, with ß read as ss.</summary>
        Public Function Ordinal(names As IList(Of String), name As String) As Integer
            Dim wanted = name.Replace("ß", "ss")
            For i = 0 To names.Count - 1
                If String.Equals(names(i).Replace("ß", "ss"), wanted, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException("Feld nicht gefunden: " & name)
        End Function

        ''' <summary>Values go as untyped text, so PostgreSQL reads them as the column's type;
        ''' True/False become the ERP's -1/0.</summary>
        Public Function Parameter(name As String, value As Object) As NpgsqlParameter
            Dim text As Object
            If value Is Nothing OrElse value Is DBNull.Value Then
                text = DBNull.Value
            ElseIf TypeOf value Is Boolean Then
                text = If(CBool(value), "-1", "0")
            ElseIf TypeOf value Is Date Then
                text = CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
            Else
                text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End If
            Return New NpgsqlParameter(name, NpgsqlTypes.NpgsqlDbType.Unknown) With {.Value = text}
        End Function
    End Module

End Namespace
