' Static helpers of FMAuftragsverwaltung that read and write order data through a
' TORTERIODataSource. They cover status lookups per Bereich, effort sums and sub-order ID lists
' gathered recursively over the ParentID tree, category creation, person pick lists built from
' past orders, duplicate checks and HID assignments. Every method takes the data source as its
' first argument and builds its SQL itself, either with parameters or with literals inlined after
' doubling single quotes. The methods share no state beyond the database. Callers combine the
' results, for example GetSummen accumulating into a dictionary the caller owns.
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports TORTERIO.XMLStructure.Webservice
Imports RKVView_BLL.WebApiBase
Imports TORTERIO.Shared
Imports System.Dynamic
Imports ImageMagick
Imports Xceed.Words.NET
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Imports System.Text.RegularExpressions
Imports TORTERIO.Shared.Interfaces
Imports TORTERIO.ExcelExport
Imports LLMConnector

Partial Public Class FMAuftragsverwaltung

    ''' <summary>
    ''' Resolves the closed status of a Bereich in three steps, each used only when the previous one
    ''' returned -1: the assigned key for the requested key type, then the assigned key for
    ''' "StatusNum", then the lowest StatusNum among the Bereich's assigned statuses that is closed
    ''' but neither closed technically, closed for business nor a template. Returns -1 when every
    ''' step finds nothing.
    ''' </summary>
    Public Shared Function GetBereichClosedState(ByVal ds As TORTERIODataSource, bereichId As Integer, Optional ByVal bereichAssignKeyType As String = "StatusNum") As Integer
        Dim state As Integer = -1
        state = GetBereichAssignedKey(ds, "ClosedStatus", bereichAssignKeyType, bereichId)
        If state = -1 Then
            ' The second lookup repeats the first when the key type is already "StatusNum", so it
            ' runs only for other key types.
            If Not bereichAssignKeyType = "StatusNum" Then
                state = GetBereichAssignedKey(ds, "ClosedStatus", "StatusNum", bereichId)
            End If
            If state = -1 Then
                Dim sql As String = "
														select top 1 StatusNum
														from ATV_Bereich_Assign ba
														inner join ATV_Status astat on ba.AssignedKey = lower(astat.StatusNum)
														where ba.BereichId = @berid and ba.TypeName = @type
														and (astat.ClosedState = 1 and astat.IsClosedTechnically = 0 and astat.IsClosedBusiness = 0 and astat.IsTemplate = 0) 
														order by astat.StatusNum"
                Dim obj As Object = ds.GetValue(sql, ds.GetNewParameter("@berid", bereichId), ds.GetNewParameter("@type", "Status"))
                ' Without a matching row GetValue yields Nothing or DBNull, and state stays -1.
                If Not obj Is Nothing AndAlso Not IsDBNull(obj) Then
                    state = CInt(obj)
                End If
            End If
        End If
        Return state
    End Function

    <WebFunction("auftrag")>
    Public Shared Function GetStatus(ByVal ds As TORTERIODataSource, bereichId As Integer, Optional ByVal orderByText As Boolean = False) As DataTable
        ' A Bereich of 0 means no area filter and is delegated to the overload without a Bereich.
        If bereichId = 0 Then
            Return GetStatus(ds)
        End If
        Dim sql As String = ""
        sql &= "SELECT s.* FROM ATV_Status as s" & vbNewLine
        ' Only statuses linked to the Bereich through ATV_Bereich_Assign rows of type 'Status' are
        ' returned.
        sql &= "inner join ATV_Bereich_Assign as a on s.StatusNum = a.AssignedKey and a.TypeName='Status'" & vbNewLine
        sql &= "WHERE a.BereichId=@bereichid" & vbNewLine
        If orderByText Then
            sql &= "ORDER BY s.StatusText" & vbNewLine
        Else
            sql &= "ORDER BY s.StatusNum" & vbNewLine
        End If

        Return ds.RunQuery(sql, ds.GetNewParameter("@bereichid", bereichId))
    End Function

    <WebFunction("auftrag")>
    Public Shared Function GetBASpezialStatusse(ByVal ds As TORTERIODataSource, bereichId As Integer, Optional ByVal orderByText As Boolean = False) As Dictionary(Of String, Object)
        ' A Bereich of 0 has no special statuses, so the caller gets Nothing rather than an empty
        ' dictionary.
        If bereichId = 0 Then
            Return Nothing
        End If
        ' Each type name is a separate assignment type in ATV_Bereich_Assign and becomes one key
        ' of the result dictionary.
        Dim typeNames As New List(Of String) From {
            "Status_SUB_ANGEBOT",
            "Status_SUB_ANGEBOT_POS",
            "Status_SUB_AUSF",
            "Status_SUB_AUSF_POS",
            "Status_SUB_GEN",
            "Status_SUB_GEN_POS",
            "Status_SUB_FRG"
            }
        Dim resDicr As New Dictionary(Of String, Object)

        For Each typename As String In typeNames
            Dim sql As String = ""
            sql &= "SELECT s.* FROM ATV_Status as s" & vbNewLine
            ' The type name is inlined because it comes from the fixed list above; only the
            ' Bereich is a parameter.
            sql &= $"inner join ATV_Bereich_Assign as a on s.StatusNum = a.AssignedKey and a.TypeName='{typename}'" & vbNewLine
            sql &= "WHERE a.BereichId=@bereichid" & vbNewLine
            If orderByText Then
                sql &= "ORDER BY s.StatusText" & vbNewLine
            Else
                sql &= "ORDER BY s.StatusNum" & vbNewLine
            End If

            ' One query per type name. Each table passes through FMWebLayer.PrepareDataTable
            ' before being stored under its type name.
            resDicr.Add(typename, FMWebLayer.PrepareDataTable(ds.RunQuery(sql, ds.GetNewParameter("@bereichid", bereichId))))
        Next

        Return resDicr
    End Function

    Public Shared Function GetStatusByNum(ByVal ds As TORTERIODataSource, StatusNum As Integer) As String
        Return CType(ds.GetValue("SELECT StatusText FROM ATV_Status WHERE StatusNum=" & StatusNum), String)
    End Function

    Public Shared Function GetStatusColorByNum(ByVal ds As TORTERIODataSource, StatusNum As Integer) As String
        Dim obj As Object = ds.GetValue("SELECT Color FROM ATV_Status WHERE StatusNum=" & StatusNum)
        ' A DBNull or empty Color falls back to white.
        If Not IsDBNull(obj) AndAlso obj <> String.Empty Then
            Return obj.ToString()
        End If
        Return "#FFFFFF"
    End Function

    ''' <summary>
    ''' Adds up effort values (ATV_Aufwand.Wert) per unit name for the positions (IsPos&lt;&gt;0)
    ''' directly under the given comma-separated parent IDs, merging them into Summen. With
    ''' SubAuftraege it also walks down through child orders, so the totals cover the whole subtree.
    ''' </summary>
    Public Shared Sub GetSummen(ByVal ds As TORTERIODataSource, ByVal ParentIDs As String, ByRef Summen As Dictionary(Of String, Double), Optional ByVal SubAuftraege As Boolean = False)
        ' An empty ID list ends the recursion.
        If ParentIDs = String.Empty Then Exit Sub

        Dim Sql As String = "declare @ids nvarchar(max)" & vbNewLine
        ' The ID list is copied into a local nvarchar(max) variable and split server-side with
        ' spSplitString, so any number of IDs travels as a single parameter.
        Sql &= "select @ids = @parentids" & vbNewLine
        Sql &= "select eh.Einheit, ISNULL(SUM(aw.Wert),0) as Summe from ATV_Auftrag as at" & vbNewLine
        Sql &= "right join ATV_Aufwand as aw on aw.AuftragID=at.id" & vbNewLine
        Sql &= "right join ATV_Einheit as eh on eh.ID=aw.EinheitID" & vbNewLine
        Sql &= "where ParentID in ( select PNR from dbo.spSplitString(@ids,',') ) and IsPos<>0" & vbNewLine
        Sql &= "group by eh.Einheit"
        Dim dt As DataTable = ds.RunQueryTimeOut(Sql, 180, ds.GetNewParameter("@parentids", ParentIDs))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ' Existing units are added to rather than replaced, so repeated calls and
                ' recursion levels accumulate. Example: positions under 5 with 2 "h" and under 7
                ' with 3 "h", with ParentIDs "5,7", add 5 to Summen("h").
                If Not Summen.ContainsKey(dr("Einheit")) Then
                    Summen.Add(dr("Einheit"), dr("Summe"))
                Else
                    Summen.Item(dr("Einheit")) += dr("Summe")
                End If
            Next
        End If
        If SubAuftraege Then
            Sql = "declare @ids nvarchar(max)" & vbNewLine
            Sql &= "select @ids = @parentids" & vbNewLine
            Sql &= "SELECT ID FROM ATV_Auftrag where ParentID in ( select PNR from dbo.spSplitString(@ids,',') ) and IsPos=0"
            dt = ds.RunQueryTimeOut(Sql, 180, ds.GetNewParameter("@parentids", ParentIDs))
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' The indexer read needs an "Aufträge" entry already in Summen; the count of
                ' direct child orders found at this level is added to it.
                Summen("Aufträge") += dt.Rows.Count
                Dim ids As String = ""
                For Each dr As DataRow In dt.Rows
                    ids &= dr("ID") & ","
                Next
                ids = ids.TrimEnd(","c)
                ' Recursion uses the child order IDs as the next parent list and always passes
                ' True, so it descends until a level has no child orders.
                GetSummen(ds, ids, Summen, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the IDs of all descendant non-position orders (IsPos=0) of the given parents,
    ''' comma-joined, by recursing level by level. Example: if 1 has children 2 and 3 and 2 has
    ''' child 4, then "1" yields "2,3" plus "," plus GetSubIDs("2,3")="4", giving "2,3,4".
    ''' </summary>
    Public Shared Function GetSubIDs(ByVal ds As TORTERIODataSource, ByVal ParentIDs As String) As String
        Dim Result As String = ""
        If ParentIDs = String.Empty Then Return Result
        Dim Sql As String = "SELECT ID FROM ATV_Auftrag where ParentID in ( select PNR from dbo.spSplitString(@ids,',') ) and IsPos=0"
        Dim dt As DataTable = ds.RunQuery(Sql, ds.GetNewParameter("@ids", ParentIDs))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Dim sb As New Text.StringBuilder
            For Each dr As DataRow In dt.Rows
                sb.Append(dr("ID").ToString & ",")
            Next
            ' Trailing commas are removed before the list is used as the next parameter. When the
            ' deeper call returns empty, the appended "," is trimmed off in the final result.
            sb = New Text.StringBuilder(sb.ToString.Trim(","c))
            sb.Append("," & GetSubIDs(ds, sb.ToString))
            Result = sb.ToString.Trim(","c)
        End If

        Return Result
    End Function
    Public Shared Sub CreateNewKategorie(ByVal ds As TORTERIODataSource, Kategorie As String, bereichId As Integer)
        ' Inserts the category, then looks up its new ID as the highest ID with that name, and
        ' links it to the Bereich as a 'Kategorie' assignment keyed by ID. The two inserts must
        ' run in this order because the assignment needs the ID.
        Dim manager As New InsertUpateManager(ds, "ATV_Kategorie")
        manager.AddDataParameter("Kategorie", Kategorie)
        manager.AddDataParameter("IsPos", False)
        manager.PerformInsert()
        Dim id As Integer = ds.GetValue("SELECT MAX(ID) FROM ATV_Kategorie WHERE Kategorie=@kategorie", ds.GetNewParameter("@kategorie", Kategorie))
        manager = New InsertUpateManager(ds, "ATV_Bereich_Assign")
        manager.AddDataParameter("TypeName", "Kategorie")
        manager.AddDataParameter("AssignedKeyType", "ID")
        manager.AddDataParameter("AssignedKey", id)
        manager.AddDataParameter("BereichId", bereichId)
        manager.PerformInsert()
    End Sub

    Public Shared Function SaveKategorie(ByVal ds As TORTERIODataSource, id As Integer, ByVal kategorie As String) As Integer
        Dim Sql As String = ""
        ' A positive id updates the existing category; anything else inserts a new non-position
        ' category. The text is inlined with single quotes doubled.
        If id > 0 Then
            'UPDATE
            Sql = "UPDATE ATV_Kategorie set Kategorie = '" & Replace(kategorie, "'", "''") & "' WHERE ID = " & id
        Else
            'INSERT
            Sql = "INSERT INTO ATV_Kategorie (Kategorie, IsPos) VALUES ('" & Replace(kategorie, "'", "''") & "',0)"
            id = ds.GetValue("SELECT max(ID) from ATV_Kategorie")
        End If
        ds.ExcecuteNonQuery(Sql)
        Return id
    End Function

    Public Shared Function SelectAuftraggeberHistory(ByVal ds As TORTERIODataSource, UID As Integer) As DataTable
        Dim sql As New Text.StringBuilder
        ' Collects the clients of orders the user created or last changed, with semicolons turned
        ' into spaces and outer blanks trimmed. The list is ordered by how often each value
        ' occurs, most frequent first.
        sql.Append("select rtrim(ltrim(REPLACE(Auftraggeber,';',' '))) as PNR from ATV_Auftrag where CRUID=" & UID & " OR CHUID=" & UID & vbNewLine)
        sql.Append("group by REPLACE(Auftraggeber,';',' ')" & vbNewLine)
        sql.Append("order by COUNT(ID) desc" & vbNewLine)
        Return ds.RunQuery(sql.ToString)
    End Function

    Public Shared Function SelectPersonHistory(ByVal ds As TORTERIODataSource, fieldName As String, liegId As String, bereichId As Integer) As DataTable
        Dim sql As New Text.StringBuilder
        ' Builds the distinct person numbers ever entered as Bearbeiter, filtered by location
        ' prefix and Bereich when given. Multi-person entries are split on ';', and the numbers
        ' are mapped to names from t_fms_person with DVERNR '1'. Numbers without a person row are
        ' dropped by the IDENT null check, and the result is sorted by name.
        sql.Append($"select ipa.PNR, ipa.IDENT as Name from " & vbNewLine)
        sql.Append($"(" & vbNewLine)
        sql.Append($"	select ss.pnr from " & vbNewLine)
        sql.Append($"	(" & vbNewLine)
        sql.Append($"		select Bearbeiter from ATV_Auftrag" & vbNewLine)
        sql.Append($"		where isnull(Bearbeiter,'') <> '' " & vbNewLine)
        If Not String.IsNullOrEmpty(liegId) Then
            sql.Append($" AND Standort like @liegid " & vbNewLine)
        End If
        If bereichId > 0 Then
            sql.Append($" AND bereich = @bereich " & vbNewLine)
        End If
        sql.Append($"		group by Bearbeiter" & vbNewLine)
        sql.Append($"	) as ATV" & vbNewLine)
        sql.Append($"	cross apply dbo.spSplitString(Bearbeiter,';') as ss" & vbNewLine)
        sql.Append($"	group by ss.PNR" & vbNewLine)
        sql.Append($") as xx" & vbNewLine)
        sql.Append($"left join t_fms_person as ipa on rtrim(ltrim(xx.pnr)) = ipa.PNR and '1' = ipa.DVERNR" & vbNewLine)
        sql.Append($"where  not ipa.IDENT is null " & vbNewLine)
        sql.Append($"order by ipa.IDENT" & vbNewLine)


        ' Both parameters are always supplied, even when the optional filters are not in the SQL.
        ' liegId gets a trailing % so Standort is matched by prefix.
        Return ds.RunQuery(sql.ToString, ds.GetNewParameter("@liegid", $"{liegId}%"), ds.GetNewParameter("@bereich", bereichId))
    End Function

    ''' <summary>
    ''' Returns a DataSet with three tables (auftraggeber, bearbeiter, ausfuehrende) listing each
    ''' distinct person number found in that column of the filtered orders. Each row carries its
    ''' name, an IsChecked flag defaulting to False, and persons whose leaving or pension date has
    ''' passed are removed.
    ''' </summary>
    Public Shared Function SelectPersonHistory_New(ByVal ds As TORTERIODataSource, liegId As String, bereichId As Integer) As DataSet


        Dim sqlSelect As String = $"select auftraggeber,bearbeiter,ausfuehrende from atv_auftrag where 1=1 "
        If Not String.IsNullOrEmpty(liegId) Then
            sqlSelect = sqlSelect & $" AND Standort like @liegid "
        End If
        If bereichId > 0 Then
            sqlSelect = sqlSelect & $" AND bereich = @bereich "
        End If

        Dim dt As DataTable = ds.RunQuery(sqlSelect, ds.GetNewParameter("@liegid", $"{liegId}%"), ds.GetNewParameter("@bereich", bereichId))

        ' The three sets are indexed 0 to 2 in the same order as the result tables, which the
        ' later loops rely on.
        Dim pnList As New List(Of HashSet(Of String))
        pnList.Add(New HashSet(Of String)) 'auftraggeber
        pnList.Add(New HashSet(Of String)) 'bearbeiter
        pnList.Add(New HashSet(Of String)) 'ausfuehrende

        Dim splitchars As Char() = ";".ToCharArray
        Dim sbAllIn As New Text.StringBuilder
        For Each dr As DataRow In dt.Rows
            For idx As Integer = 0 To 2
                Dim pnSet = pnList(idx)
                Dim ColName As String = Nothing
                Select Case idx
                    Case 0
                        ColName = "auftraggeber"
                    Case 1
                        ColName = "bearbeiter"
                    Case 2
                        ColName = "ausfuehrende"
                End Select
                Dim PnrString = dr(ColName).ToString

                If Not PnrString = String.Empty Then
                    Dim splitted As String() = PnrString.Split(splitchars, StringSplitOptions.RemoveEmptyEntries)

                    ' Spaces are stripped inside each number, so "12; 34" yields "12" and "34".
                    ' Duplicates are suppressed per column only, so a number in several columns is
                    ' appended to sbAllIn more than once.
                    For Each pn In splitted
                        pn = pn.Replace(" ", "")
                        If Not pnSet.Contains(pn) Then
                            pnSet.Add(pn)
                            sbAllIn.Append($"'{pn.Replace("'", "''")}',")
                        End If
                    Next
                End If
            Next
        Next

        Dim result As New DataSet
        result.Tables.Add(New DataTable("auftraggeber"))
        result.Tables.Add(New DataTable("bearbeiter"))
        result.Tables.Add(New DataTable("ausfuehrende"))
        For idx As Integer = 0 To 2
            result.Tables(idx).Columns.Add("PNR")
            result.Tables(idx).Columns.Add("Name")
            result.Tables(idx).Columns.Add("IsChecked", GetType(Boolean))
            result.Tables(idx).Columns("IsChecked").DefaultValue = False
        Next


        Dim allPNRs As String = sbAllIn.ToString.TrimEnd(",")
        ' When no order contains any person, the three tables are returned with columns but
        ' without rows.
        If Not allPNRs = String.Empty Then
            sqlSelect = $"select pnr,ident,ausdat,pensdt from t_fms_person where dvernr='1' and pnr in ({allPNRs})"
            Dim personen As DataTable = ds.RunQuery(sqlSelect)

            Dim ValidPnrs As New Dictionary(Of String, String)
            Dim parsedDate As Date

            For Each dr In personen.Rows
                Dim ausdate As Date? = Nothing
                Dim pensdate As Date? = Nothing

                If Date.TryParse(dr("AUSDAT").ToString.Trim, parsedDate) Then
                    ausdate = parsedDate
                End If
                If Date.TryParse(dr("PENSDT").ToString.Trim, parsedDate) Then
                    pensdate = parsedDate
                End If
                ' A date that cannot be parsed, blank included, counts as absent and keeps the
                ' person. A parsed date that is not later than now excludes them.
                Dim IsOk As Boolean = Not ausdate.HasValue OrElse ausdate.Value > Now

                If IsOk Then
                    IsOk = Not pensdate.HasValue OrElse pensdate.Value > Now
                End If

                If IsOk Then
                    If Not ValidPnrs.ContainsKey(dr("PNR").ToString) Then
                        ValidPnrs.Add(dr("PNR").ToString, dr("IDENT").ToString)
                    End If
                Else
                    'ungültige personen entfernen
                    For idx As Integer = 0 To 2
                        ' An excluded person is removed from all three sets, so they appear in no
                        ' table.
                        pnList(idx).Remove(dr("PNR"))
                    Next
                End If

            Next

            For idx As Integer = 0 To 2
                Dim pnSet As HashSet(Of String) = pnList(idx)
                Dim dt1 = result.Tables(idx)
                For Each pnr As String In pnSet
                    If ValidPnrs.ContainsKey(pnr) Then
                        dt1.Rows.Add(pnr, ValidPnrs(pnr))
                    Else
                        ' Numbers without a matching person row stay in the list, with a
                        ' placeholder name showing the number.
                        dt1.Rows.Add(pnr, $"Person nicht gefunden ({pnr})")
                    End If
                Next
            Next

        End If


        Return result
    End Function


    ''' <summary>
    ''' Lists the persons named in the given column of orders changed within the last
    ''' HistoryTimeSpanInMonth months, together with the six-character location they were used at,
    ''' and drops persons who have left or retired. With isPos, position rows are read, but their
    ''' location and Bereich are taken from the parent order.
    ''' </summary>
    Public Shared Function SelectPersonHistoryWithTimeSpan(ByVal ds As TORTERIODataSource, liegIds As List(Of String), bereichId As Integer, ColumnName As String, HistoryTimeSpanInMonth As Integer, isPos As Boolean) As DataTable

        Dim tAlias As String = If(isPos, "apar", "a")


        Dim sql = $""
        ' [month] and [column] are placeholders replaced after the SQL is assembled. For example,
        ' 6 months turns this into dateadd(month,-6,getdate()).
        sql = sql & $"declare @datemax datetime = dateadd(month,-[month],getdate())" & vbNewLine
        sql = sql & $"declare @tabpnr table(pnrall nvarchar(200),liegId nvarchar(6))" & vbNewLine
        sql = sql & $"" & vbNewLine
        sql = sql & $"insert into @tabpnr" & vbNewLine
        sql = sql & $"select a.[column],left({tAlias}.Standort,6) from ATV_Auftrag a " & vbNewLine

        If isPos Then
            sql = sql & $"inner join atv_auftrag apar on a.parentid = apar.id" & vbNewLine
            sql = sql & $"where a.IsPos = 1" & vbNewLine
        Else
            sql = sql & $"where a.IsPos = 0" & vbNewLine
        End If

        If liegIds?.Count > 0 Then
            ' Locations are compared by the first six characters of Standort against the
            ' ';'-separated list. Including EMPTY_LIEG also admits orders with no Standort.
            sql = sql & $"AND ((left({tAlias}.Standort,6) in (select * from dbo.spSplitString(@liegids,';')))" & vbNewLine
            If liegIds.Contains(EMPTY_LIEG) Then
                sql = sql & $"OR ISNULL({tAlias}.Standort,'') = ''" & vbNewLine
            End If
            sql = sql & $")" & vbNewLine
        End If


        If bereichId > 0 Then
            sql = sql & $"AND {tAlias}.bereich = @bereich" & vbNewLine
        End If
        sql = sql & $"And isnull(a.[column],'') <> ''" & vbNewLine
        sql = sql & $"and a.CHDAT > @datemax" & vbNewLine
        sql = sql & $"group by a.[column], left({tAlias}.Standort,6)" & vbNewLine
        sql = sql & $"" & vbNewLine
        ' Column values holding several ';'-separated numbers are split and joined to
        ' T_FMS_Person. distinct keeps one row per person and location, so a person used at two
        ' locations appears twice.
        sql = sql & $"select distinct fms.pnr,IDENT as Name,ausdat,pensdt, convert(bit,0) as IsChecked, pnr.liegId  from T_FMS_Person fms" & vbNewLine
        sql = sql & $"inner join (select * from @tabpnr" & vbNewLine
        sql = sql & $"cross apply dbo.spSplitString(pnrall,';')) pnr on fms.PNR = pnr.PNR" & vbNewLine
        sql = sql & $"where fms.dvernr='1' " & vbNewLine
        sql = sql & $"" & vbNewLine
        ' The column name is bracketed with any ']' doubled, so it is always treated as one
        ' identifier.
        sql = sql.Replace("[column]", $"[{Replace(ColumnName, "]", "]]")}]")
        sql = sql.Replace("[month]", HistoryTimeSpanInMonth)

        Dim personen As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@bereich", bereichId), ds.GetNewParameter("@liegids", String.Join(";", liegIds)))

        For Each dr As DataRow In personen.Rows
            Dim ausdate As Date? = Nothing
            Dim pensdate As Date? = Nothing
            Dim parsedDate As Date

            If Date.TryParse(dr("AUSDAT").ToString.Trim, parsedDate) Then
                ausdate = parsedDate
            End If
            If Date.TryParse(dr("PENSDT").ToString.Trim, parsedDate) Then
                pensdate = parsedDate
            End If
            Dim IsOk As Boolean = Not ausdate.HasValue OrElse ausdate.Value > Now

            If IsOk Then
                IsOk = Not pensdate.HasValue OrElse pensdate.Value > Now
            End If

            ' Same validity rule as in SelectPersonHistory_New: unparseable dates count as absent,
            ' and past dates exclude the person.
            If IsOk Then
                'ok
            Else
                'ungültige personen entfernen
                dr.Delete()
            End If

        Next
        ' Delete only marks rows of the loaded table, which keeps the For Each valid;
        ' AcceptChanges then actually removes them before returning.
        personen.AcceptChanges()
        Return personen
    End Function

    Public Shared Function SelectAllPersonsWithNames(ByVal ds As TORTERIODataSource) As DataTable
        ' Only persons without a leaving or pension date and with one of the listed PersType codes
        ' are returned. IDENT is formatted as "Name (DSTNRZK)", with NULL parts turned into empty
        ' text.
        Dim sql As String = "select PNR,Case when IDENT is NULL then '' else ltrim(RTrim(convert(nvarchar(1000),IDENT))) end + ' (' + case when DSTNRZK is NULL then '' else RTrim(convert(nvarchar(1000),DSTNRZK)) end + ')' as IDENT FROM T_FMS_Person where AUSDAT is NULL and PENSDT is NULL and PersType in (10,10005,10010,11000,11500)"
        Dim result As DataTable = ds.RunQuery(sql)
        Return result
    End Function

    Public Shared Function SelectAllIxUser(ByVal ds As TORTERIODataSource) As DataTable
        Dim sql As String = "select ID,PNR FROM ixUser"
        Dim result As DataTable = ds.RunQuery(sql)
        Return result
    End Function

#Region "Validation"

#Region "General"

    ''' <summary>
    ''' Returns True when another non-position order in the same Bereich already uses this
    ''' NummerIntern. Excluding atvId keeps an order from colliding with itself when it is saved
    ''' again.
    ''' </summary>
    Public Shared Function CheckNummerIntern(ByVal ds As TORTERIODataSource, ByVal nummerIntern As String, ByVal atvId As Integer, ByVal bereich As Integer) As Boolean
        Dim params(2) As DbParameter
        params(0) = ds.GetNewParameter("@numint", nummerIntern)
        params(1) = ds.GetNewParameter("@id", atvId)
        params(2) = ds.GetNewParameter("@bereich", bereich)
        Dim result As DataTable = ds.RunQuery("SELECT ID FROM ATV_Auftrag WHERE ID <> @id and IsPos=0 and Bereich=@bereich and NummerIntern=@numint", params)
        Return result.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Returns True when another non-position order in the same Bereich has the same category and
    ''' Standort. NOLOCK lets the check read without waiting for locks held by other transactions.
    ''' </summary>
    Public Shared Function CheckDuplicatedAuftrag(ByVal ds As TORTERIODataSource, ByVal standort As String, ByVal katId As Integer, ByVal atvId As Integer, ByVal bereich As Integer) As Boolean
        Dim params(3) As DbParameter
        params(0) = ds.GetNewParameter("@katid", katId)
        params(1) = ds.GetNewParameter("@rkvid", standort)
        params(2) = ds.GetNewParameter("@id", atvId)
        params(3) = ds.GetNewParameter("@bereich", bereich)
        Dim result As DataTable = ds.RunQuery("SELECT ID FROM ATV_Auftrag WITH (NOLOCK) WHERE ID <> @id and IsPos=0 and Bereich=@bereich and Kategorie=@katid AND Standort=@rkvid", params)
        Return result.Rows.Count > 0
    End Function

#End Region

#End Region


    <WebFunction("auftrag")>
    Public Shared Function GetTypen(ByVal ds As TORTERIODataSource) As DataTable
        Dim sql As String = "select autoid as ID,typbezeichnung as Typ from atv_aufwand_typ order by autoid"
        Dim resTable = ds.RunQuery(sql)
        Return resTable
    End Function

    ''' <summary>
    ''' Any exception while reading or converting the current status, such as a DBNull value, yields
    ''' 0.
    ''' </summary>
    Public Shared Function GetOldStatusNum(ByVal ds As TORTERIODataSource, ID As Object) As Integer
        Try
            Dim sql = "SELECT StatusNum from ATV_Auftrag where ID=@id"
            Dim result As Integer = CInt(ds.GetValue(sql, ds.GetNewParameter("@id", ID)))
            Return result
        Catch
            Return 0
        End Try
    End Function

    Public Shared Function GetDienststellen(ByVal ds As TORTERIODataSource) As DataTable
        ' Lists the distinct service units of PersType 10 persons with both code and short name
        ' set. The union adds one row with DSTNRZ '0' and an empty short name, which the ORDER BY
        ' on dstnrzk places first. The union also removes duplicate rows.
        Dim sql As String = "select DSTNRZ, RTRIM(DSTNRZK) as DSTNRZK, RTRIM(DSTNRZK) + ' (' + RTRIM(ORGBEZ) + ')' as bez" & vbNewLine
        sql &= "from" & vbNewLine
        sql &= "(" & vbNewLine
        sql &= "select distinct DSTNRZ, DSTNRZK, ORGBEZ" & vbNewLine
        sql &= "from T_FMS_PERSON" & vbNewLine
        sql &= "where PersType = 10 and ISNULL(DSTNRZ,'')<>'' and ISNULL(DSTNRZK,'')<>''" & vbNewLine
        sql &= "union" & vbNewLine
        sql &= "select '0','',''" & vbNewLine
        sql &= ") as xx" & vbNewLine
        sql &= "order by dstnrzk" & vbNewLine
        Return ds.RunQuery(sql)
    End Function

    Public Shared Sub AssignHID(ByVal ds As TORTERIODataSource, ByVal ID As Integer, ByVal HID As String, Optional ByVal Key As String = "", Optional Value As String = "")
        ' Inserts the HID link only when the order has no row with this HID yet, so repeated calls
        ' do not duplicate it. RKV_ID is left empty, and Key and Value are inlined with single
        ' quotes doubled.
        Dim sqlCheck As String = "SELECT ID FROM ATV_Auftrag_Zuw WHERE AuftragID = " & ID & " AND HID = @hid"
        Dim dtCheck As DataTable = ds.RunQuery(sqlCheck, ds.GetNewParameter("@hid", HID))
        If dtCheck Is Nothing Or dtCheck.Rows.Count = 0 Then ds.ExcecuteNonQuery("INSERT INTO ATV_Auftrag_Zuw (AuftragID,RKV_ID,HID,[KEY],VALUE) VALUES (" & ID & ",'','" & Replace(HID, "'", "''") & "','" & Replace(Key, "'", "''") & "','" & Replace(Value, "'", "''") & "')")
    End Sub

End Class
