' Stand-in for SQL Server: data reader over the result sets of a command, already read from
' SQLite and typed by the declared T-SQL column types.

Public Class SqlStandInDataReader
    Inherits DbDataReader

    Private ReadOnly _sets As List(Of ResultSet)
    Private ReadOnly _affected As Integer
    Private ReadOnly _closeConn As SqlStandInConnection
    Private _set As Integer
    Private _row As Integer = -1
    Private _closed As Boolean

    Friend Sub New(sets As List(Of ResultSet), affected As Integer, closeConn As SqlStandInConnection)
        _sets = sets : _affected = affected : _closeConn = closeConn
    End Sub

    Private ReadOnly Property Cur As ResultSet
        Get
            Return If(_set < _sets.Count, _sets(_set), Nothing)
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return If(Cur Is Nothing, 0, Cur.Names.Length)
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return Cur IsNot Nothing AndAlso Cur.Rows.Count > 0
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return _closed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return _affected
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides Sub Close()
        _closed = True
        If _closeConn IsNot Nothing Then _closeConn.Close()
    End Sub

    Public Overrides Function NextResult() As Boolean
        _set += 1
        _row = -1
        Return _set < _sets.Count
    End Function

    Public Overrides Function Read() As Boolean
        If Cur Is Nothing OrElse _row + 1 >= Cur.Rows.Count Then
            If Cur IsNot Nothing Then _row = Cur.Rows.Count
            Return False
        End If
        _row += 1
        Return True
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return Cur.Names(ordinal)
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Dim i = Array.FindIndex(Cur.Names, Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        If i < 0 Then Throw New IndexOutOfRangeException(name)
        Return i
    End Function

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return Cur.Types(ordinal)
    End Function

    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return BaseType(Cur.Decl(ordinal)).ToLowerInvariant()
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        If _row < 0 OrElse _row >= Cur.Rows.Count Then Throw New InvalidOperationException("Invalid attempt to read when no data is present.")
        Return Cur.Rows(_row)(ordinal)
    End Function

    Public Overrides Function GetValues(values As Object()) As Integer
        Dim n = Math.Min(values.Length, FieldCount)
        For i = 0 To n - 1
            values(i) = GetValue(i)
        Next
        Return n
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return GetValue(ordinal) Is DBNull.Value
    End Function

    ''' <summary>
    ''' This and the other typed getters convert the stored value with CBool, CStr, Convert and the
    ''' like, so reading a Long with GetString gives its text; SqlDataReader performs no conversion
    ''' and throws InvalidCastException on a type mismatch.
    ''' </summary>
    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return CBool(GetValue(ordinal))
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return CByte(GetValue(ordinal))
    End Function

    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
        Dim b = CType(GetValue(ordinal), Byte())
        If buffer Is Nothing Then Return b.Length
        Dim n = CInt(Math.Max(0, Math.Min(length, b.Length - dataOffset)))
        Array.Copy(b, dataOffset, buffer, bufferOffset, n)
        Return n
    End Function

    ''' <summary>
    ''' Returns the first character of the string value, and an empty string throws; SqlDataReader
    ''' does not support GetChar and throws NotSupportedException.
    ''' </summary>
    Public Overrides Function GetChar(ordinal As Integer) As Char
        Return CStr(GetValue(ordinal))(0)
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
        Dim s = CStr(GetValue(ordinal))
        If buffer Is Nothing Then Return s.Length
        Dim n = CInt(Math.Max(0, Math.Min(length, s.Length - dataOffset)))
        s.CopyTo(CInt(dataOffset), buffer, bufferOffset, n)
        Return n
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As Date
        Return CDate(GetValue(ordinal))
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return Convert.ToDecimal(GetValue(ordinal), Inv)
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return Convert.ToDouble(GetValue(ordinal), Inv)
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return Convert.ToSingle(GetValue(ordinal), Inv)
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Dim v = GetValue(ordinal)
        Return If(TypeOf v Is Guid, CType(v, Guid), New Guid(CStr(v)))
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return Convert.ToInt16(GetValue(ordinal), Inv)
    End Function

    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return Convert.ToInt32(GetValue(ordinal), Inv)
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return Convert.ToInt64(GetValue(ordinal), Inv)
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        Return CStr(GetValue(ordinal))
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me, False)
    End Function

    Public Overrides Function GetSchemaTable() As DataTable
        If Cur Is Nothing Then Return Nothing
        Dim t As New DataTable("SchemaTable")
        t.Columns.Add("ColumnName", GetType(String))
        t.Columns.Add("ColumnOrdinal", GetType(Integer))
        t.Columns.Add("ColumnSize", GetType(Integer))
        t.Columns.Add("NumericPrecision", GetType(Short))
        t.Columns.Add("NumericScale", GetType(Short))
        t.Columns.Add("DataType", GetType(Type))
        t.Columns.Add("ProviderType", GetType(Integer))
        t.Columns.Add("IsLong", GetType(Boolean))
        t.Columns.Add("AllowDBNull", GetType(Boolean))
        t.Columns.Add("IsReadOnly", GetType(Boolean))
        t.Columns.Add("IsUnique", GetType(Boolean))
        t.Columns.Add("IsKey", GetType(Boolean))
        t.Columns.Add("IsAutoIncrement", GetType(Boolean))
        t.Columns.Add("BaseSchemaName", GetType(String))
        t.Columns.Add("BaseCatalogName", GetType(String))
        t.Columns.Add("BaseTableName", GetType(String))
        t.Columns.Add("BaseColumnName", GetType(String))
        t.Columns.Add("DataTypeName", GetType(String))
        For i = 0 To FieldCount - 1
            ' Each column gets fixed metadata (size -1, nullable, not read-only, unique, key or
            ' auto-increment, and no base table), and fewer schema columns than SqlDataReader,
            ' which reports the real values from the server.
            t.Rows.Add(GetName(i), i, -1, DBNull.Value, DBNull.Value, GetFieldType(i), DBNull.Value, False, True, False, False, False, False,
                       DBNull.Value, DBNull.Value, DBNull.Value, GetName(i), GetDataTypeName(i))
        Next
        Return t
    End Function
End Class
