' Order-management queries: listing orders with their positions for selection, reading template
' orders and per-area column and default settings, summing costs per top-level order, building
' date-range filter text, counting documents, and copying a template order together with
' everything under it. CreateAuftragFromTemplate opens one transaction around a recursive helper
' that saves the copied order first, then its positions, then its sub-orders, so an exception at
' any depth rolls back the whole tree. Most queries pass values through ds.GetNewParameter, while
' the selection list and the date filter put their values directly into the SQL text.
Imports System.Data.Common
Imports TORTERIO.BLL.LocalExtensions
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json
Imports RalraBex_BLL.WebApiBase

Partial Public Class FMAuftragsverwaltung

#Region "Auftragsverwaltung"

    ''' <summary>
    ''' Unions top-level orders with their direct children; both branches filter on the parent's
    ''' IsTemplate, not the child's. Every row carries the parent's Auftragsnummer as Sort, so
    ''' ordering by Sort, then ParentID (NULL first in ascending SQL Server order), then
    ''' Auftragsnummer puts each parent directly above its children, whose titles are indented with
    ''' an arrow.
    ''' </summary>
    Public Shared Function GetAuftragAndPositionsForSelection(ds As TORTERIODataSource, ByVal getTemplates As Boolean) As DataTable
        Dim sql As String = ""
        sql &= "select * from " & vbNewLine
        sql &= vbTab & "(" & vbNewLine
        sql &= vbTab & "select distinct auftrag.ID,auftrag.Auftragsnummer, auftrag.Kurztitel, auftrag.Beginndatum, auftrag.Endedatum,auftrag.NummerIntern" & vbNewLine
        ' Top-level rows get IsPos 0 and a NULL ParentID so their columns line up with the child
        ' branch of the union.
        sql &= vbTab & ", 0 as IsPos, null as ParentID,auftrag.Auftragsnummer as Sort" & vbNewLine
        sql &= vbTab & "from  ATV_Auftrag auftrag" & vbNewLine
        sql &= vbTab & "inner join ATV_Status astat on auftrag.StatusNum = astat.StatusNum" & vbNewLine
        ' Only the Boolean picks the literal 1 or 0 here; no caller text reaches the SQL.
        sql &= vbTab & "where  auftrag.ParentID is null and astat.IsTemplate = " & If(getTemplates, "1", "0") & vbNewLine
        sql &= vbTab & "union" & vbNewLine
        sql &= vbTab & "select distinct pos.ID,pos.Auftragsnummer, '   ->' + pos.Kurztitel, pos.Beginndatum, pos.Endedatum, pos.NummerIntern," & vbNewLine
        sql &= vbTab & " pos.IsPos, pos.ParentID, auftrag.Auftragsnummer as Sort" & vbNewLine
        sql &= vbTab & "from  ATV_Auftrag auftrag" & vbNewLine
        sql &= vbTab & "inner join ATV_Status astat on auftrag.StatusNum = astat.StatusNum" & vbNewLine
        sql &= vbTab & "inner join ATV_Auftrag pos on auftrag.ID = pos.ParentID" & vbNewLine
        sql &= vbTab & "where  auftrag.ParentID is null and astat.IsTemplate = " & If(getTemplates, "1", "0") & vbNewLine
        sql &= vbTab & ") as x" & vbNewLine
        sql &= vbTab & " order by Sort,ParentID, Auftragsnummer" & vbNewLine

        Dim dt = ds.RunQuery(sql)
        Return dt
    End Function

    Public Shared Function GetTemplateAuftraege(ds As TORTERIODataSource,
                                                bereich As Integer) As DataTable
        ' The join keeps only rows whose status is marked as a template, limited to one Bereich;
        ' select * returns the columns of both tables.
        Dim sql = "select * from ATV_Auftrag as atv
			inner join ATV_Status stat on stat.StatusNum = atv.StatusNum
			where atv.Bereich = @bereich and stat.IsTemplate = 1"
        Dim listParams = New List(Of DbParameter) From {
            ds.GetNewParameter("@bereich", bereich)
        }

        Return ds.RunQuery(sql, listParams.ToArray)
    End Function

    ''' <summary>
    ''' Returns the ID of the new top-level copy. newStatusNum, if given, is applied to every copied
    ''' order in the tree.
    ''' </summary>
    Public Shared Function CreateAuftragFromTemplate(ds As TORTERIODataSource, templateAtvId As Integer, newStatusNum As Integer?, userId As Integer) As Integer
        ds.BeginTransaction()
        Try
            Dim newAtvId As Integer = CreateAuftragFromTemplateCopyAtv(ds, templateAtvId, newStatusNum, Nothing, userId)
            ds.CommitTransaction()
            Return newAtvId

        Catch ex As Exception
            ds.RollbackTransaction()
            ' The original exception stays attached as InnerException after the rollback.
            Throw New Exception("Fehler beim erstellen des Auftrags aus einem Template", ex)

        End Try

    End Function

    ''' <summary>
    ''' Copies one order and, through recursion, its subtree. The copy is saved before its children
    ''' because positions and sub-orders need newAtvId as their ParentID.
    ''' </summary>
    Private Shared Function CreateAuftragFromTemplateCopyAtv(ds As TORTERIODataSource, sourceId As Integer, newStatusNum As Integer?, newParentId As Integer?, userId As Integer) As Integer
        Dim atv As DataRowView = GetAuftragFromID(ds, sourceId)
        atv("ID") = DBNull.Value
        ' The new number comes from NextAuftragsNr for the target parent, so copies are numbered
        ' in their new place and never reuse the template's number.
        atv("Auftragsnummer") = NextAuftragsNr(ds, newParentId)
        ' On the top-level call newParentId is Nothing, so the copy keeps the ParentID held by the
        ' source row.
        If newParentId IsNot Nothing Then atv("ParentID") = newParentId.Value
        If newStatusNum IsNot Nothing Then atv("StatusNum") = newStatusNum.Value

        Dim newAtvId = SaveAuftrag(ds, atv.Row, userId)

        ' Positions of the source order, with no Bereich restriction, are re-pointed to the new
        ' order and saved one by one.
        Dim tblPos As DataTable = GetAuftraege(ds, sourceId.ToString(), True, String.Empty, String.Empty, True, 0)
        If tblPos IsNot Nothing AndAlso tblPos.Rows.Count > 0 Then
            For Each drPos As DataRow In tblPos.Rows
                drPos("ID") = DBNull.Value
                drPos("ParentID") = newAtvId
                Dim newPosId = SaveAuftrag(ds, drPos, userId)
            Next
        End If

        ' Sub-orders of the source are limited to the Bereich of the copied row, which still holds
        ' the source's Bereich value.
        Dim tblSub = GetAuftraege(ds, sourceId.ToString(),
                                  False, String.Empty, String.Empty, True, CInt(atv("Bereich")))
        If tblSub IsNot Nothing AndAlso tblSub.Rows.Count > 0 Then
            ' Sorting by Auftragsnummer makes sub-orders get copied, and numbered by
            ' NextAuftragsNr, in the source's number order.
            Dim dvSub As New DataView(tblSub, "", "Auftragsnummer", DataViewRowState.CurrentRows)
            For Each atvSub As DataRowView In dvSub
                CreateAuftragFromTemplateCopyAtv(ds, CInt(atvSub("ID")), newStatusNum, newAtvId, userId)
            Next
        End If

        Return newAtvId
    End Function

	Public Shared Function GetPositionColumnToHide(ds As TORTERIODataSource, Typename As String, bereichid As Integer) As DataTable
		' A non-numeric Sort becomes NULL, and a missing Sort becomes 0. The left join keeps
		' assignments that have no matching column, with a NULL ColumnName.
		Dim sql = "select col.ColumnName, CASE WHEN ISNUMERIC(isnull(assign.Sort,0)) = 1 then convert(int, isnull(assign.Sort,0)) end as Sort, assign.Displayname from ATV_Bereich_Assign assign" & vbNewLine
		sql &= "left join ATV_Columns col on assign.AssignedKey = col.ID" & vbNewLine
		sql &= "where assign.TypeName=@Typename and assign.BereichId = @BereichId" & vbNewLine
		sql &= "order by assign.Sort" & vbNewLine
		Dim listParams = New List(Of DbParameter) From {
			ds.GetNewParameter("@Typename", Typename.ToString()),
			ds.GetNewParameter("@BereichId", bereichid.ToString())
		}
		Return ds.RunQuery(sql, listParams.ToArray)

	End Function

	''' <summary>
	''' Returns the raw assignment rows for one type name and Bereich with no further filtering.
	''' </summary>
	Public Shared Function DefaultValuePosition(ds As TORTERIODataSource, Typename As String, bereichid As Integer) As DataTable
		Dim sql = "Select * from ATV_Bereich_Assign where TypeName=@Typename and BereichID=@BereichID"
		Dim listParams = New List(Of DbParameter) From {
			ds.GetNewParameter("@Typename", Typename),
			ds.GetNewParameter("@BereichID", bereichid)
		}

		Return ds.RunQuery(sql, listParams.ToArray)
	End Function

	Public Shared Function GetAuftragskostensummen(ds As TORTERIODataSource) As Dictionary(Of Integer, Decimal)
		' Kosten is text: commas become dots and TRY_CAST turns unparseable values into NULL,
		' which SUM skips. coalesce(parentid, id) adds a child's costs to its parent. For example,
		' "12,50" on an order and "3" on its position give 15.5 under the order's ID. Rows with
		' StatusNum 70 or 700 are left out.
		Dim dtKos As DataTable = ds.RunQuery("select id, sum(tRY_CAST(isnull(replace(kosten,',','.'),0) as float)) kosten from
					(select coalesce(auft.parentid,auft.id) id, aufw.kosten from
					ATV_Aufwand aufw
					inner join ATV_Auftrag auft on auft.id = aufw.AuftragID
					WHERE NOT auft.StatusNum IN (70,700)
					) a
					group by id
				")
		' A group whose values all failed conversion sums to NULL and is stored as 0.
		Dim rtn As Dictionary(Of Integer, Decimal) = dtKos.AsEnumerable.ToDictionary(Function(r As DataRow) CInt(r("id")), Function(r As DataRow) CDec(If(IsDBNull(r("kosten")), 0, r("kosten"))))
		Return rtn
	End Function

    ''' <summary>
    ''' Builds a SQL condition text. Each of the three date columns gets its own range, and the
    ''' ranges are joined with OR, so a row matches when any of its dates falls inside. With no
    ''' bounds the result is an empty string.
    ''' </summary>
    Public Shared Function GetDateFilter(dateFrom As Date?, dateTo As Date?) As String
        Dim rtn As String = String.Empty
        Dim filterBeg As String = String.Empty
        Dim filterEnd As String = String.Empty
        Dim filterErl As String = String.Empty

        If dateFrom IsNot Nothing Then
            ' yyyyMMdd is read the same way by SQL Server whatever its language setting; the time
            ' part is dropped, so the lower bound starts at midnight.
            filterBeg = "Beginndatum >= CAST('" & dateFrom.Value.Date.ToString("yyyyMMdd") & "' as datetime) "
            filterEnd = "Endedatum >= CAST('" & dateFrom.Value.Date.ToString("yyyyMMdd") & "' as datetime) "
            filterErl = "Erledigungsdatum >= CAST('" & dateFrom.Value.Date.ToString("yyyyMMdd") & "' as datetime) "
        End If
        ' The AND separator is added only when both bounds exist; with one bound each range stays
        ' a single comparison.
        If dateFrom IsNot Nothing And dateTo IsNot Nothing Then
            filterBeg &= " AND "
            filterEnd &= " AND "
            filterErl &= " AND "
        End If
        If dateTo IsNot Nothing Then
            ' The upper bound is "less than midnight of the next day", so a time on the dateTo day
            ' still matches.
            filterBeg &= "Beginndatum < CAST('" & dateTo.Value.Date.AddDays(1).ToString("yyyyMMdd") & "' as datetime) "
            filterEnd &= "Endedatum < CAST('" & dateTo.Value.Date.AddDays(1).ToString("yyyyMMdd") & "' as datetime) "
            filterErl &= "Erledigungsdatum < CAST('" & dateTo.Value.Date.AddDays(1).ToString("yyyyMMdd") & "' as datetime) "
        End If
        If filterBeg <> String.Empty Then
            rtn &= "( " & filterBeg & " )"
        End If
        If filterEnd <> String.Empty Then
            If rtn <> String.Empty Then rtn &= " OR "
            rtn &= "( " & filterEnd & " )"
        End If
        If filterErl <> String.Empty Then
            If rtn <> String.Empty Then rtn &= " OR "
            rtn &= "( " & filterErl & " )"
        End If
        Return rtn
    End Function

    Public Shared Function GetDocumentCount(ds As TORTERIODataSource, id As String) As Integer
        ' With a single ID the same value is used as the extra ID.
        Return GetDocumentCount(ds, id, id)
    End Function

    Public Shared Function GetDocumentCount(ds As TORTERIODataSource, id As String, extraId As String) As Integer
        ' Both IDs are passed together, with the class-wide extra category and word ID lists, to
        ' the shared document counter.
        Return FMDocuments.GetDocumentCount(ds, id, New String() {extraId, id}, DocumentsExtraCatIds, DocumentsExtraWordIds)
    End Function

    ''' <summary>
    ''' Reads the follow-up order whose ID is stored in dr's Schlagwoerter column and writes its
    ''' number and status text into dr. dr must have the FolgeAuftragNummer and FolgeAuftragStatus
    ''' columns, and it is left unchanged when it is Nothing or no order matches.
    ''' </summary>
    Public Shared Function GetFolgeauftragSFK(ds As TORTERIODataSource, ByRef dr As DataRow) As Object
        Dim sql As String = ""
        If dr IsNot Nothing Then
            sql &= "select auftrag.Auftragsnummer, status.StatusText from ATV_Auftrag auftrag" & vbTab & vbNewLine
            sql &= "left join ATV_Status status on auftrag.StatusNum = status.StatusNum" & vbNewLine
            sql &= "where auftrag.ID = @ID"
            Dim listParams = New List(Of DbParameter) From {
                ds.GetNewParameter("@ID", dr("Schlagwoerter").ToString())
            }
            Dim dt As DataTable = ds.RunQuery(sql, listParams.ToArray)
            ' If dt is Nothing the null-conditional comparison yields Nothing, which If treats as
            ' False.
            If dt?.Rows.Count > 0 Then
                dr("FolgeAuftragNummer") = dt.AsEnumerable.ElementAtOrDefault(0)("Auftragsnummer")
                dr("FolgeAuftragStatus") = dt.AsEnumerable.ElementAtOrDefault(0)("StatusText")
            End If
        End If
    End Function

    Public Shared Function GetAuftraegeStartPage(ds As TORTERIODataSource, Optional ParentIDs As String = "0", Optional GetPositions As Boolean = False, Optional AssignID As String = "", Optional AssignIDType As String = "", Optional SelectAll As Boolean = False, Optional BereichID As Integer = 0, Optional IncludeSubAuftraege As Boolean = False, Optional SQLFilter As String = "", Optional Count As Boolean = False, Optional GroupLvl As Integer = -1) As DataTable
        ' Matches the GetAuftraege call except for the fixed trailing arguments True, False and 0.
        Return GetAuftraege(ds, ParentIDs, GetPositions, AssignID, AssignIDType, SelectAll, BereichID, IncludeSubAuftraege, SQLFilter, Count, GroupLvl, True, False, 0)
    End Function

#End Region

End Class
