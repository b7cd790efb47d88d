' Builds parameterized UPDATE and INSERT statements for one table of a TORTERIODataSource and runs
' them through that source. Callers first fill two dictionaries keyed by parameter name: data
' parameters become SET assignments or inserted columns, and where parameters become equality
' tests joined by AND. PerformUpdate, PerformInsert or PerformMode then turn the collected entries
' into SQL text plus DbParameter objects and pass both to ExcecuteNonQuery. The dictionaries are
' never cleared, so entries persist across calls on the same instance, and adding the same
' parameter name twice throws.
#Region " Class InsertUpateManager"

Public Class InsertUpateManager
    Private m_ds As XMLStructure.TORTERIODataSource
    Private m_TableName As String

#Region " Nested Classes: ParamaterWrapper, Enum Mode"

    ''' <summary>
    ''' Holds one column and parameter pair; DbType stays -1 unless a caller supplies one, and only
    ''' then is it copied onto the created parameter.
    ''' </summary>
    Public Class ParamaterWrapper
        Public FieldName As String
        Public ParamName As String
        Public Value As Object
        Public DbType As DbType = -1
    End Class

    Public Enum Mode
        Update
        Insert
    End Enum

#End Region

#Region " Variables and Properties"

    ''' <summary>
    ''' Keyed by parameter name, so each name may be added once; Dictionary.Add throws
    ''' ArgumentException on a repeat.
    ''' </summary>
    Private m_DataParameters As New Dictionary(Of String, ParamaterWrapper)
    Private m_WhereParameters As New Dictionary(Of String, ParamaterWrapper)

    Public ReadOnly Property DataParameters() As Dictionary(Of String, ParamaterWrapper)
        Get
            Return m_DataParameters
        End Get
    End Property

    Public ReadOnly Property WhereParameters() As Dictionary(Of String, ParamaterWrapper)
        Get
            Return m_WhereParameters
        End Get
    End Property

#End Region

#Region " Constructors"

    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource, ByVal TableName As String)
        m_ds = ds
        m_TableName = TableName
    End Sub

#End Region

#Region " Methods"

    Public Sub AddDataParameter(ByVal Field As String, ByVal Value As Object)
        ' The parameter name is the lowercased field name, e.g. field "CHUID" becomes the
        ' placeholder @chuid.
        AddDataParameter(Field, Field.ToLower, Value)
    End Sub

    Public Sub AddDataParameter(ByVal Field As String, ByVal Value As Object, ByVal DbType As DbType)
        AddDataParameter(Field, Field.ToLower, Value, DbType)
    End Sub

    Public Sub AddDataParameter(ByVal Field As String, ByVal Param As String, ByVal Value As Object)
        ' Nothing is stored as DBNull.Value so that the value written is a database NULL.
        If Value Is Nothing Then Value = DBNull.Value
        m_DataParameters.Add(Param, New ParamaterWrapper() With {.FieldName = Field, .ParamName = Param, .Value = Value})
    End Sub

    Public Sub AddDataParameter(ByVal Field As String, ByVal Param As String, ByVal Value As Object, ByVal DbType As DbType)
        If Value Is Nothing Then Value = DBNull.Value
        m_DataParameters.Add(Param, New ParamaterWrapper() With {.FieldName = Field, .ParamName = Param, .Value = Value, .DbType = DbType})
    End Sub

    Public Sub AddWhereParameter(ByVal Field As String, ByVal Value As Object)
        AddWhereParameter(Field, Field.ToLower, Value)
    End Sub

    Public Sub AddWhereParameter(ByVal Field As String, ByVal Param As String, ByVal Value As Object)
        ' Where values must be supplied; to match NULL a caller passes DBNull.Value explicitly,
        ' which PerformUpdate turns into IS NULL.
        If Value Is Nothing Then
            Throw New InvalidOperationException("Where parameter cannot be null")
        End If
        m_WhereParameters.Add(Param, New ParamaterWrapper() With {.FieldName = Field, .ParamName = Param, .Value = Value})
    End Sub

    Public Sub AddCHParameters()
        AddCHParameters(0)
    End Sub

    Public Sub AddCHParameters(ByVal chuid As Integer)
        AddDataParameter("CHUID", chuid)
        AddDataParameter("CHDAT", Now)
    End Sub

    Public Sub AddCRParameters()
        AddCRParameters(0)
    End Sub

    ''' <summary>
    ''' Also adds the CH pair with the same id, so a later AddCHParameters call on the same instance
    ''' throws on the duplicate chuid key.
    ''' </summary>
    Public Sub AddCRParameters(ByVal chuid As Integer)
        AddDataParameter("CRUID", chuid)
        AddDataParameter("CRDAT", Now)
        AddCHParameters(chuid)
    End Sub

    ''' <summary>
    ''' In insert mode the value becomes a column to write; in update mode it identifies the row to
    ''' change.
    ''' </summary>
    Public Sub AddConditionalParameter(ByVal Field As String, ByVal Value As Object, ByVal mode As Mode)
        Select Case mode
            Case Mode.Insert
                AddDataParameter(Field, Value)
            Case Mode.Update
                AddWhereParameter(Field, Value)
        End Select
    End Sub

    Public Function PerformUpdate() As Boolean
        Dim params As New List(Of Data.Common.DbParameter)
        Dim sql As String
        ' For other sources each dot-separated part is bracketed, e.g. "dbo.Orders" becomes
        ' [dbo].[Orders]; for the SQL CE source the name is used as given.
        If TypeOf m_ds Is XMLStructure.TORTERIOSqlCEServerDS Then
            sql = "UPDATE " & m_TableName & " SET "
        Else
            sql = "UPDATE [" & Join(m_TableName.Split("."), "].[") & "] SET "
        End If
        For Each p As ParamaterWrapper In m_DataParameters.Values
            sql &= "[" & p.FieldName & "]=@" & p.ParamName & ", "
            params.Add(m_ds.GetNewParameter(p.ParamName, p.Value))
            If p.DbType > -1 Then params.Last.DbType = p.DbType
        Next
        ' TrimEnd removes every trailing comma and space, which drops the last ", " separator.
        sql = sql.TrimEnd(", ".ToCharArray)
        sql &= vbCrLf & "WHERE "
        For Each p As ParamaterWrapper In m_WhereParameters.Values
            ' A DBNull where value is compared with IS NULL because = NULL never matches; its
            ' parameter is still added but is not referenced in the text.
            If p.Value Is DBNull.Value Then
                sql &= "[" & p.FieldName & "] IS NULL AND "
            Else
                sql &= "[" & p.FieldName & "]=@" & p.ParamName & " AND "
            End If
            params.Add(m_ds.GetNewParameter(p.ParamName, p.Value))
        Next
        ' Drops the final " AND ", whose five characters match the length cut.
        If sql.EndsWith(" AND ") Then sql = sql.Substring(0, sql.Length - 5)
        Return m_ds.ExcecuteNonQuery(sql, params.ToArray)
    End Function

    Public Function PerformInsert() As Boolean
        Dim params As New List(Of Data.Common.DbParameter)
        Dim sql As String
        If TypeOf m_ds Is XMLStructure.TORTERIOSqlCEServerDS Then
            sql = "INSERT INTO " & m_TableName & "  ("
        Else
            sql = "INSERT INTO [" & Join(m_TableName.Split("."), "].[") & "]  ("
        End If
        Dim values As String = " VALUES ("
        For Each p As ParamaterWrapper In m_DataParameters.Values
            sql &= "[" & p.FieldName & "], "
            values &= "@" & p.ParamName & ", "
            params.Add(m_ds.GetNewParameter(p.ParamName, p.Value))
            If p.DbType > -1 Then params.Last.DbType = p.DbType
        Next
        sql = sql.TrimEnd(", ".ToCharArray)
        values = values.TrimEnd(", ".ToCharArray)
        sql &= ")" & values & ")"
        Return m_ds.ExcecuteNonQuery(sql, params.ToArray)
    End Function

    ''' <summary>
    ''' Returns the Boolean from the chosen Perform method boxed as Object, or False for a value
    ''' outside the two modes. With AddCHCRParams set, an insert stamps both the creation and change
    ''' fields, while an update stamps only the change fields.
    ''' </summary>
    Public Function PerformMode(ByVal mode As Mode, Optional ByVal AddCHCRParams As Boolean = False, Optional ByVal CHUID As Integer = 0) As Object
        Select Case mode
            Case Mode.Insert
                If AddCHCRParams Then AddCRParameters(CHUID)
                Return PerformInsert()
            Case Mode.Update
                If AddCHCRParams Then AddCHParameters(CHUID)
                Return PerformUpdate()
        End Select
        Return False
    End Function

    Public Function PerformInsertIncrementIntPrimary(ByVal idColumnName As String) As Integer
        ' The next id is read before inserting, e.g. a current maximum of 41 gives 42, which is
        ' written as a data parameter and returned; the Boolean from PerformInsert is discarded.
        Dim id As Object = m_ds.GetValue("SELECT max(isnull(" & idColumnName & ",0))+1 from " & m_TableName)
        AddDataParameter(idColumnName, id)
        PerformInsert()
        Return CInt(id)
    End Function

    Public Function SelectMaxId(ByVal idColumnName As String) As Object
        Return m_ds.GetValue("SELECT max(" & idColumnName & ") from " & m_TableName)
    End Function

    Public Function NullIfNothing(ByVal value As String) As Object
        ' In VB a string compared with Nothing counts as equal when it is empty, so both Nothing
        ' and "" yield DBNull.Value; any other text is returned as is.
        If Not value = Nothing Then
            Return value
        Else
            Return DBNull.Value
        End If
    End Function

#End Region

End Class

#End Region
