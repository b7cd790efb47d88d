' Builds a runnable T-SQL script from a statement and its parameters by turning each parameter
' into a DECLARE line placed ahead of the statement, so that the query can be run by hand. Each
' overload converts its input to SqlParameter objects and hands them to the IEnumerable overload.
' That overload builds the text and also writes it to the debug output.
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class FMDebug

    Public Shared Function GetSQLString(sql As String, params As IEnumerable(Of SqlParameter)) As String

        Dim pDeclaration = params.Select(Function(p)
                                             Dim sqlType = p.SqlDbType.ToString()
                                             ' A null or DBNull value becomes the bare literal
                                             ' NULL and is never quoted.
                                             Dim value = If(FMCommon.IsDBNullOrNothing(p.Value), "NULL", p.Value)
                                             Dim quoteWhenNotNull As Boolean = False
                                             Select Case p.SqlDbType
                                                 Case SqlDbType.NVarChar
                                                     ' Strings are declared as nvarchar(max), so a value
                                                     ' of any length fits the declaration.
                                                     sqlType = $"{SqlDbType.NVarChar}(max) /* je nach Abfrage müssen Leerstrings manuell durch NULL ersetzt werden */"
                                                     quoteWhenNotNull = True
                                                 Case SqlDbType.DateTime, SqlDbType.SmallDateTime, SqlDbType.Date, SqlDbType.DateTime2
                                                     ' Dates are written as text in the yyyyMMdd HH:mm:ss
                                                     ' form and then quoted below.
                                                     value = CDate(p.Value).ToString("yyyyMMdd HH:mm:ss")
                                                     quoteWhenNotNull = True
                                                 Case SqlDbType.UniqueIdentifier
                                                     quoteWhenNotNull = True
                                                 ' Other types, such as numbers, keep their value
                                                 ' unquoted; an Int parameter @id with value 5 gives
                                                 ' "DECLARE @id Int = 5".
                                                 Case Else
                                             End Select
                                             If Not FMCommon.IsDBNullOrNothing(p.Value) AndAlso quoteWhenNotNull Then
                                                 value = $"'{value}'"
                                             End If
                                             ' Leading and trailing @ are trimmed, so names given
                                             ' as "id" or "@id" both end up as exactly one @id.
                                             Dim name = p.ParameterName.Trim("@"c)
                                             Return $"DECLARE @{name} {sqlType} = {value}"
                                         End Function)

        ' The declarations are joined with a semicolon and line break, and the statement follows
        ' on its own line; for @a=1 and @b=2 this gives "DECLARE @a Int = 1;", then "DECLARE @b
        ' Int = 2", then the SQL.
        Dim result = String.Join($";{vbCrLf}", pDeclaration)
        result &= $"{vbCrLf}{sql}"

        Debug.WriteLine(result)
        Return result
    End Function


    Public Shared Function GetSQLString(sql As String, ParamArray params() As DbParameter) As String
        ' The SqlParameter(name, value) constructor infers SqlDbType from the value's type, so a
        ' String maps to NVarChar and a DateTime maps to DateTime, which selects the quoting
        ' above.
        Dim sqlparams = params.Select(Function(p) New SqlParameter(p.ParameterName, p.Value))
        Return GetSQLString(sql, sqlparams)
    End Function

    Public Shared Function GetSQLString(sql As String, timeout As Integer, ParamArray params() As DbParameter) As String
        Dim sqlparams = params.Select(Function(p) New SqlParameter(p.ParameterName, p.Value))
        Return GetSQLString(sql, sqlparams)
    End Function

    Public Shared Function GetSQLString(sql As String, timeout As Integer, params As IEnumerable(Of SqlParameter())) As String
        ' The arrays of parameters are flattened into one list so that every parameter gets its
        ' own DECLARE line.
        Dim flatSqlParams As List(Of SqlParameter) = params.SelectMany(Function(p) p).ToList()
        Return GetSQLString(sql, flatSqlParams)
    End Function

End Class
