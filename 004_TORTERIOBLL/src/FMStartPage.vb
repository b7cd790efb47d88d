' Builds and runs SQL Server queries for start-page data searches (filters). They read filters
' with their values, or with creator and mode names, list the groups a filter can be assigned to,
' check and delete modes and filters, and load a user's saved view. Every query goes through
' TORTERIODataSource.RunQuery or GetFirstRow, and string inputs pass through EscapeSql before they
' are spliced into the SQL text. Dox group IDs are negated both in the Groups column of
' GetStartPageFilterWithValues and in SelectStartPageGroups, so a Groups string can be handed to
' GetGroupes to mark the matching rows as selected.
Imports TORTERIO.XMLStructure
Imports TORTERIO.PlugInLib


Public Class FMStartPage
    Public Const GroupPraefix As String = "KG Startseite"
    ''' <summary>
    ''' Returns one row per filter value because of the left join, so a filter without values still
    ''' yields one row with empty value columns. The Groups column concatenates the filter's
    ''' T_STP_ASSIGNS groups with FOR XML PATH, and STUFF removes the leading comma. For example, an
    ''' assignment to group 5 and one to dox group 3 give "5,-3".
    ''' </summary>
    Public Shared Function GetStartPageFilterWithValues(ds As TORTERIODataSource, userId As Integer, Optional provider As String = Nothing, Optional uid As String = Nothing, Optional groupLvl As Integer = 9999) As DataTable

        Dim sql As String = "SELECT f.*,fv.UID as ValueUID, fv.Name as ValueName, fv.Value, fv.Inverted,fv.OrConnected,STUFF((" & vbCrLf
        sql &= "SELECT ',' + convert(nvarchar,case when IsDoxGroup = 1 then [group] * -1 else [group] end)" & vbCrLf
        sql &= "FROM T_STP_ASSIGNS" & vbCrLf
        sql &= "where DataSearchId = f.UID" & vbCrLf
        sql &= " FOR XML PATH(''), TYPE).value('.', 'NVARCHAR(MAX)'), 1, 1, '') Groups" & vbCrLf
        sql &= " FROM T_FM_DataSearchQuery as f" & vbCrLf
        sql &= "left join [dbo].[T_FM_DataSearchQueryValues] as fv on f.UID = fv.FilterUID" & vbCrLf
        ' where 1=1 lets each optional condition below start with " and", whichever of them are
        ' added.
        sql &= "where 1=1" & vbCrLf
        ' provider may hold several comma-separated names, quoted or bare, and QuoteSqlList turns
        ' them into an IN list.
        If provider IsNot Nothing Then sql &= " and Provider in (" & QuoteSqlList(provider) & ")" & vbCrLf
        If uid IsNot Nothing Then
            sql &= " and f.UID = '" & EscapeSql(uid) & "'" & vbCrLf
        Else
            ' Without a uid and with groupLvl above 100, which includes the default 9999, only two
            ' kinds of filter are returned: those the user created and those assigned to a group
            ' the user belongs to, in ixGroup or in the dox GROUPS table. With groupLvl 100 or
            ' lower, no such restriction is added.
            If groupLvl > 100 Then
                sql &= " and (f.CRUID = " & userId & vbCrLf
                sql &= "or f.UID in (" & vbCrLf
                sql &= "select a.DataSearchId from [dbo].[ixGroup] as g" & vbCrLf
                sql &= "inner join [dbo].[ixXTab] as t on g.Id = t.Id2 and XId = 1 and id1 =" & userId & vbCrLf
                sql &= "inner join T_STP_ASSIGNS as a on a.[Group] = g.Id and isDoxGroup = 0" & vbCrLf
                sql &= "union all" & vbCrLf
                sql &= "select a.DataSearchId from [TORTERIO_dox].[GROUPS] as g" & vbCrLf
                sql &= "inner join [TORTERIO_dox].[SEC_ASSIGN] as t on g.Id = t.Id2 and XId = 1 and id1 =" & userId & vbCrLf
                sql &= "inner join T_STP_ASSIGNS as a on a.[Group] = g.Id and isDoxGroup = 1" & vbCrLf
                sql &= "))" & vbCrLf
            End If
        End If
        sql &= "order by DisplayName" & vbCrLf
        Dim result As DataTable = ds.RunQuery(sql)
        Return result
    End Function

    ''' <summary>
    ''' Filters like GetStartPageFilterWithValues but returns one row per filter with the creator
    ''' and mode names, and compares provider as a single value rather than a list.
    ''' </summary>
    Public Shared Function GetStartPageFilter(ds As TORTERIODataSource, userId As Integer, Optional provider As String = Nothing, Optional uid As String = Nothing, Optional groupLvl As Integer = 9999) As DataTable

        Dim sql As String = "SELECT f.*, u.Name as Ersteller,md.Name as Modus FROM T_FM_DataSearchQuery as f" & vbCrLf
        sql &= "left join ixUser as u on f.CRUID = u.Id" & vbCrLf
        sql &= "left join T_FM_DataSearchModi as md on md.UID = f.ModiUid" & vbCrLf
        sql &= "where 1=1" & vbCrLf
        If provider IsNot Nothing Then sql &= " and Provider = '" & EscapeSql(provider) & "'" & vbCrLf
        If uid IsNot Nothing Then
            sql &= " and f.UID = '" & EscapeSql(uid) & "'" & vbCrLf
        Else
            If groupLvl > 100 Then
                sql &= " and (f.CRUID = " & userId & vbCrLf
                sql &= "or f.UID in (" & vbCrLf
                sql &= "select a.DataSearchId from [dbo].[ixGroup] as g" & vbCrLf
                sql &= "inner join [dbo].[ixXTab] as t on g.Id = t.Id2 and XId = 1 and id1 =" & userId & vbCrLf
                sql &= "inner join T_STP_ASSIGNS as a on a.[Group] = g.Id and isDoxGroup = 0" & vbCrLf
                sql &= "union all" & vbCrLf
                sql &= "select a.DataSearchId from [TORTERIO_dox].[GROUPS] as g" & vbCrLf
                sql &= "inner join [TORTERIO_dox].[SEC_ASSIGN] as t on g.Id = t.Id2 and XId = 1 and id1 =" & userId & vbCrLf
                sql &= "inner join T_STP_ASSIGNS as a on a.[Group] = g.Id and isDoxGroup = 1" & vbCrLf
                sql &= "))" & vbCrLf
            End If
        End If
        sql &= "order by DisplayName" & vbCrLf
        Dim result As DataTable = ds.RunQuery(sql)
        Return result
    End Function
    ''' <summary>
    ''' True when at least one filter with this display name has a mode assigned; filters with a
    ''' null ModiUid do not count.
    ''' </summary>
    Public Shared Function ExistsModusFilter(ds As TORTERIODataSource, filterName As String) As Boolean
        Dim sql As String = "select * from T_FM_DataSearchQuery where DisplayName ='" & EscapeSql(filterName) & "' and ModiUid is not null" & vbCrLf
        Dim result As DataTable = ds.RunQuery(sql)
        If result IsNot Nothing AndAlso result.Rows.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Merges ordinary and dox groups into one name-sorted list. Dox ids are negated so they do not
    ''' clash with ixGroup ids, and ordinary groups get GroupType 0.
    ''' </summary>
    Public Shared Function SelectStartPageGroups(ds As TORTERIODataSource) As DataTable
        Dim sql As String = "select * from (" & vbCrLf
        sql &= "select id,[Name],Remark,0 GroupType,0 IsDoxGroup from ixGroup" & vbCrLf
        sql &= "union all" & vbCrLf
        sql &= "select id * -1,[Name],[description],grouptype,1 IsDoxGroup from TORTERIO_dox.GROUPS" & vbCrLf
        sql &= ") x " & vbCrLf
        sql &= "order by [Name]" & vbCrLf
        Dim result As DataTable = ds.RunQuery(sql)
        Return result

    End Function

    Public Shared Function GetStartPageModi(ds As TORTERIODataSource) As DataTable
        Dim sql As String
        sql = "SELECT * from T_FM_DataSearchModi order by Name"
        Dim result As DataTable = ds.RunQuery(sql)
        Return result
    End Function
    ''' <summary>
    ''' Counts as used unless the query returns a table with zero rows, so a Nothing result also
    ''' gives True.
    ''' </summary>
    Public Shared Function IsModusUsed(ds As TORTERIODataSource, modusUid As String) As Boolean
        Dim sql As String
        sql = "select * from [dbo].[T_FM_DataSearchQuery] where ModiUid = '" & EscapeSql(modusUid) & "'"
        Dim result As DataTable = ds.RunQuery(sql)
        If result IsNot Nothing AndAlso result.Rows.Count = 0 Then
            Return False
        End If
        Return True
    End Function
    Public Shared Sub DeleteModus(ds As TORTERIODataSource, modusUid As String)
        Dim sql As String
        sql = "delete T_FM_DataSearchModi where UID = '" & EscapeSql(modusUid) & "'"
        ds.RunQuery(sql)
    End Sub
    ''' <summary>
    ''' Deletes the filter row, then its values, then its group assignments, each as a separate
    ''' statement.
    ''' </summary>
    Public Shared Sub DeleteFilter(ds As TORTERIODataSource, filterUid As String)
        Dim sql As String
        sql = "delete T_FM_DataSearchQuery where UID = '" & EscapeSql(filterUid) & "'"
        ds.RunQuery(sql)
        sql = "delete T_FM_DataSearchQueryValues where FilterUID = '" & EscapeSql(filterUid) & "'"
        ds.RunQuery(sql)
        sql = "delete T_STP_ASSIGNS where DataSearchId = '" & EscapeSql(filterUid) & "'"
        ds.RunQuery(sql)
    End Sub

    ''' <summary>
    ''' Providers are sorted by DisplayName before the search. If several share a Name ignoring
    ''' case, the one with the lowest DisplayName wins. Returns Nothing when there is no plug-in
    ''' manager or no match.
    ''' </summary>
    Public Shared Function GetProviderByName(providerName As String) As TORTERIO.Search.ISearchProvider
        Dim result As TORTERIO.Search.ISearchProvider = Nothing

        Dim sortedList As List(Of TORTERIO.Search.ISearchProvider) = Nothing
        If PlugInManager.Instance IsNot Nothing Then
            sortedList = (From provider In PlugInManager.Instance.SearchProviders.Values
                          Select provider
                          Order By provider.DisplayName).ToList
        End If

        If sortedList IsNot Nothing Then
            For Each p As TORTERIO.Search.ISearchProvider In sortedList
                If p IsNot Nothing AndAlso p.Name.ToLower = providerName.ToLower Then
                    result = p
                    Exit For
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Parses a comma-separated id string such as a Groups value ("5,-3"). An empty string selects
    ''' nothing, and a non-numeric entry makes Integer.Parse throw.
    ''' </summary>
    Public Shared Function GetGroupes(ds As TORTERIODataSource, selectedGroups As String) As DataTable
        Dim groupList As New List(Of Integer)
        If Not selectedGroups = String.Empty Then
            Dim gr As String() = selectedGroups.Split(","c)
            groupList = gr.Select(Function(x) Integer.Parse(x)).ToList
        End If
        Return GetGroupes(ds, groupList)
    End Function


    ''' <summary>
    ''' Adds a Selected column that defaults to False and sets it for each row whose ID is in the
    ''' list; a Nothing or empty list leaves every row unselected.
    ''' </summary>
    Public Shared Function GetGroupes(ds As TORTERIODataSource, selectedGroups As List(Of Integer)) As DataTable
        Dim dt As DataTable = SelectStartPageGroups(ds)
        Dim col As New DataColumn("Selected", GetType(Boolean))
        col.DefaultValue = False
        dt.Columns.Add(col)
        If selectedGroups?.Count > 0 AndAlso dt?.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                If selectedGroups.Contains(CInt(row("ID"))) Then
                    row("Selected") = True
                End If
            Next
        End If
        Return dt
    End Function


    ''' <summary>
    ''' Returns the first T_FM_Startseite_Filter row for the given user id, as GetFirstRow yields
    ''' it.
    ''' </summary>
    Public Shared Function GetSavedViewFromDB(ds As TORTERIODataSource, UserID As String) As DataRow
        Dim sql As String = "Select * from T_FM_Startseite_Filter where UserID='" & EscapeSql(UserID) & "'"
        Dim row As DataRow = ds.GetFirstRow(sql)

        Return row
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal; Nothing stays
    ''' Nothing.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Example: "a, 'b''c'" becomes "'a','b''c'". Each item is trimmed, and its outer quotes and
    ''' doubled inner quotes are undone before it is escaped and quoted again, so quoted and bare
    ''' items come out alike.
    ''' </summary>
    Private Shared Function QuoteSqlList(values As String) As String
        Dim items As New List(Of String)
        For Each item As String In values.Split(","c)
            Dim v As String = item.Trim()
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            items.Add("'" & EscapeSql(v) & "'")
        Next
        Return String.Join(",", items)
    End Function

End Class
