' Shared data-access helpers for orders in ATV_Auftrag, their status flags in ATV_Status,
' categories, areas (Bereich) and area assignments in ATV_Bereich_Assign, all run through the
' TORTERIODataSource passed in. Status changes write the order row first and then raise or abort
' process events through PMClient, so the event payload can be built from the row. Number
' generation for orders, sub-orders and positions reads the current maximum and adds one, taking
' HOLDLOCK only when the caller already holds a transaction. Area settings are cached in the
' shared dictionary BereichAssignSettingsCach for the life of the process.
Imports System.Data.Common
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure

Partial Public Class FMAuftragsverwaltung

	Public Shared Sub UpdateAuftragStatus(ds As TORTERIODataSource, id As Integer, newStatus As Integer, userId As Integer)
		Dim auftrag As DataRowView = GetAuftragFromID(ds, id)
		' Nothing happens when the new status equals the stored one or when the stored status is
		' 0.
		Dim oldStatus As Integer = auftrag("StatusNum")
		If oldStatus <> newStatus AndAlso oldStatus <> 0 Then

			Try
				' The UPDATE and the PMClient calls run in one transaction on ds, so a failure in
				' any event call also rolls back the status change.
				ds.BeginTransaction()
				ds.ExcecuteNonQuery("UPDATE ATV_AUFTRAG SET STATUSNUM=@status, CHUID=@userid, CHDAT=GETDATE() WHERE id=@id", _
									ds.GetNewParameter("@status", newStatus), _
									ds.GetNewParameter("@id", id), _
									ds.GetNewParameter("@userid", userId)
									)
				' DBNull dates become Nothing so the Auftrag snapshot receives empty nullable
				' dates instead of failing on the conversion.
				Dim start As DateTime? = If(IsDBNull(auftrag("Beginndatum")), Nothing, auftrag("Beginndatum"))
				Dim ende As DateTime? = If(IsDBNull(auftrag("Endedatum")), Nothing, auftrag("Endedatum"))
				' The event provider is specific to the order's area, e.g. Bereich 3 gives
				' "Auftragsverwaltung_3".
				Dim bereichProviderName As String = "Auftragsverwaltung_" & auftrag("Bereich")
				' The closed check is looked up for oldStatus, the status the order is leaving.
				Dim isClosed As Boolean = IsClosedState(ds, oldStatus)
				' The snapshot passed with the events carries oldStatus, read before the UPDATE
				' above.
				Dim tmpAuftrag As New Auftrag(id, auftrag("Auftragsnummer").ToString(), auftrag("Kurztitel").ToString(), auftrag("Auftraggeber").ToString(), auftrag("Bearbeiter").ToString(), start, ende, oldStatus, auftrag("Bemerkung").ToString())
				PMClient.CreateEventAbortExsisting(ds, bereichProviderName, "StatusChanged", id.ToString(), tmpAuftrag, userId)


				' In the closed branch a Closed event is raised and the WiederDat and
				' AusfuehrendeChanged events are aborted; otherwise any pending Closed event is
				' aborted.
				If isClosed Then
					PMClient.CreateEventAbortExsisting(ds, bereichProviderName, "Closed", id, tmpAuftrag, id)
					' WiederDat is aborted under ProvidedName, not under the area-specific
					' provider used by the other calls.
					PMClient.AbortEvent(ds, ProvidedName, "WiederDat", id)
					PMClient.AbortEvent(ds, bereichProviderName, "AusfuehrendeChanged", id)
				Else
					PMClient.AbortEvent(ds, bereichProviderName, "Closed", id)
				End If

				ds.CommitTransaction()
			Catch ex As Exception
				ds.RollbackTransaction()
				Throw ex
			End Try
		End If
	End Sub

	Public Shared Function AuftragHasAufwand(ds As TORTERIODataSource, ID As Integer) As Boolean

		' Counts effort rows for the order; any row makes the result True.
		Dim sqlString As String = "SELECT ISNULL(COUNT(*),0) FROM ATV_Aufwand WHERE AuftragID = " & ID

		Dim res As Integer = ds.GetValue(sqlString)

		Return res > 0

	End Function

	''' <summary>
	''' Walks up the ParentID chain and counts the steps. Example: C has parent B, B has parent A, A
	''' has parent 0; for C the first lookup gives B (level 1), then A (level 2), then 0, so 2 is
	''' returned.
	''' </summary>
	Public Shared Function GetLevelFromSubAuftrag(ds As TORTERIODataSource, auftragId As Integer) As Integer
		Dim level As Integer = 0
		Dim sql As String = "select isnull(parentId,0) from atv_auftrag where id = @id"
		Dim res As Integer? = ds.GetValue(sql, ds.GetNewParameter("@id", auftragId))

		' The loop ends when the parent lookup yields no value or a value of 0 or less.
		While res.HasValue AndAlso res.Value > 0
			level += 1
			res = ds.GetValue(sql, ds.GetNewParameter("@id", res.Value))
		End While


		Return level
	End Function

	''' <summary>
	''' Shift selects status 700, otherwise 70; the row itself and its direct children (ParentID =
	''' ID) get the same status and the remark "Deleted".
	''' </summary>
	Public Shared Sub MarkDeleted(ds As TORTERIODataSource, ID As Integer, UID As Integer, Optional ShiftPressed As Boolean = False)
		Dim newState As Integer
		If ShiftPressed Then
			newState = 700
		Else
			newState = 70
		End If
		Dim deleteString As String = "UPDATE ATV_Auftrag SET StatusNum=@statusnum, StatusBem=@statusbem, CHUID=@chuid, CHDAT=GETDATE() where ID=@id OR ParentID=@id"

		Dim oleParams As List(Of Data.Common.DbParameter) = New List(Of DbParameter)
		oleParams.Add(ds.GetNewParameter("@id", ID))
		oleParams.Add(ds.GetNewParameter("@statusnum", newState))
		oleParams.Add(ds.GetNewParameter("@statusbem", "Deleted"))
		oleParams.Add(ds.GetNewParameter("@chuid", UID))

		ds.ExcecuteNonQuery(deleteString, oleParams.ToArray)
		' Only one StatusChanged event is raised, for ID itself; the children changed by the
		' UPDATE get none. newState is passed in rather than read back from the row.
		CreateStateChangedEvent(ds, ID, UID, newState)
	End Sub

	''' <summary>
	''' Re-reads the order, builds an Auftrag snapshot carrying the given state and raises
	''' StatusChanged for the area provider. It opens no transaction of its own, so it joins
	''' whatever transaction ds holds.
	''' </summary>
	Public Shared Sub CreateStateChangedEvent(ds As TORTERIODataSource, auftragID As Integer, userID As Integer, state As Integer)

		Dim auftrag As DataRowView = GetAuftragFromID(ds, auftragID)

		Dim start As DateTime? = If(IsDBNull(auftrag("Beginndatum")), Nothing, auftrag("Beginndatum"))
		Dim ende As DateTime? = If(IsDBNull(auftrag("Endedatum")), Nothing, auftrag("Endedatum"))
		Dim bereichProviderName As String = "Auftragsverwaltung_" & auftrag("Bereich")
		Dim tmpAuftrag As New Auftrag(auftrag("ID"), auftrag("Auftragsnummer").ToString(), auftrag("Kurztitel").ToString(), auftrag("Auftraggeber").ToString(), auftrag("Bearbeiter").ToString(), start, ende, state, auftrag("Bemerkung").ToString())
		PMClient.CreateEventAbortExsisting(ds, bereichProviderName, "StatusChanged", auftrag("ID"), tmpAuftrag, userID)
	End Sub

	''' <summary>
	''' Removes only the row with this ID; unlike MarkDeleted, child rows are not touched.
	''' </summary>
	Public Shared Sub DeleteAuftrag(ds As TORTERIODataSource, ID As Integer)
		Dim deleteString As String = "DELETE FROM ATV_Auftrag WHERE ID=@id"

		ds.ExcecuteNonQuery(deleteString, ds.GetNewParameter("@id", ID))
	End Sub

	''' <summary>
	''' The flag column returned by GetValue is converted implicitly to Boolean.
	''' </summary>
	Public Shared Function IsClosedState(ds As TORTERIODataSource, State As Integer) As Boolean
		Return ds.GetValue("SELECT ClosedState FROM ATV_Status WHERE StatusNum=" & State)
	End Function

	Public Shared Function IsTechnicallyClosedState(ds As TORTERIODataSource, State As Integer) As Boolean
		Return ds.GetValue("SELECT IsClosedTechnically FROM ATV_Status WHERE StatusNum=" & State)
	End Function

	Public Shared Function IsBusinessClosedState(ds As TORTERIODataSource, State As Integer) As Boolean
		Return ds.GetValue("SELECT IsClosedBusiness FROM ATV_Status WHERE StatusNum=" & State)
	End Function

	''' <summary>
	''' Looks the flag up by status text; a Nothing text is sent as an empty string.
	''' </summary>
	Public Shared Function IsClosedState(ds As TORTERIODataSource, State As String) As Boolean
		Return ds.GetValue("SELECT ClosedState FROM ATV_Status WHERE StatusText=@statustext", ds.GetNewParameter("@statustext", If(State, String.Empty)))
	End Function

	Public Shared Function IsTemplateState(ds As TORTERIODataSource, statusNum As Integer) As Boolean
		Return ds.GetValue("SELECT IsTemplate FROM ATV_Status WHERE StatusNum=@statusnum", New System.Data.Common.DbParameter() {ds.GetNewParameter("@statusnum", statusNum)})
	End Function

	Public Shared Function IsPrinted(ds As TORTERIODataSource, ATID As Integer) As Boolean
		Return ds.GetValue("SELECT IsPrinted FROM ATV_Auftrag WHERE ID=" & ATID)
	End Function

	Public Shared Sub SetPrinted(ds As TORTERIODataSource, ATID As Integer)
		ds.ExcecuteNonQuery("UPDATE ATV_Auftrag SET IsPrinted=1 WHERE ID=" & ATID)
	End Sub

	''' <summary>
	''' Returns the StatusNum of the first status with a nonzero PrintedState, or 0 when there is
	''' none. The query has no ORDER BY, so with several such rows the choice is up to the database.
	''' </summary>
	Public Shared Function GetPrintedState(ds As TORTERIODataSource) As Integer
		Dim tbl As DataTable = ds.RunQuery("SELECT * FROM ATV_Status WHERE PrintedState<>0")
		If tbl.Rows.Count > 0 Then
			Return tbl.Rows(0)("StatusNum")
		Else
			Return 0
		End If
	End Function

	''' <summary>
	''' Without a parent the top-level numbering branch is always taken.
	''' </summary>
	Public Shared Function NextAuftragsNr(ds As TORTERIODataSource) As String
		Return NextAuftragsNr(ds, Nothing)
	End Function


	Public Shared Function NextAuftragsNr(ds As TORTERIODataSource, parentID As Integer?) As String
		' The HOLDLOCK hint is applied only inside an open transaction, so concurrent callers that
		' each hold a transaction keep their reads of the current maximum locked until commit.
		Dim sLock As String = If(ds.HasTransaction, " WITH (HOLDLOCK) ", "")
		' Sub-order numbers are the parent number plus "." plus one more than the highest numeric
		' suffix among non-position children. Example: parent "A-7" with children "A-7.1" and
		' "A-7.3" gives "A-7.4"; with no children it gives "A-7.1".
		If parentId.HasValue AndAlso parentId.Value > 0 Then
			' find pending sub-count
			Try
				Dim parentNr As String = ds.GetValue(String.Format("SELECT Auftragsnummer FROM ATV_Auftrag {0} WHERE ID=@parentID", sLock),
													 ds.GetNewParameter("@parentID", parentId.Value))
				Dim tb As DataTable = ds.RunQuery(String.Format("SELECT Auftragsnummer FROM ATV_Auftrag {0} WHERE ParentID=@parentID and ispos=0", sLock),
												  ds.GetNewParameter("@parentID", parentId.Value))
				Dim maxCounter As Integer = 0
				For Each row As DataRow In tb.Rows
					Dim tmpNr As String = row("Auftragsnummer").ToString()
					If (tmpNr.StartsWith(parentNr)) Then
						Dim tmpCnt As Integer
						' Removing parentNr & "." leaves the suffix; "A-7.2" gives "2", while a
						' grandchild-style "A-7.2.1" gives "2.1", which does not parse as an
						' Integer and is skipped.
						If (Integer.TryParse(tmpNr.Replace(parentNr & ".", ""), tmpCnt)) Then
							maxCounter = Math.Max(maxCounter, tmpCnt)
						End If
					End If
				Next

				' A parent without matching children ends up with counter 1.
				maxCounter += 1

				' Any exception in this branch is caught and the method falls through to top-level
				' numbering below.
				Return parentNr & "." & maxCounter
			Catch ex As Exception
			End Try
		End If

		' Top-level numbers come from the highest AUFTRAGSNUMMER_NUMMER among non-position orders
		' of the current year whose number contains no dot.
		Dim statement As String = String.Format("select Max(AUFTRAGSNUMMER_NUMMER) FROM ATV_Auftrag {0} where ispos=0 and charindex('.',Auftragsnummer)=0 and Auftragsnummer_jahr = '", sLock) & Now.Year & "'"

		Dim auftragsnr As Object = ds.GetValue(statement)

		' With no order in the current year, MAX returns NULL; "000000" then becomes 0, and adding
		' one gives 1.
		If IsDBNull(auftragsnr) Then auftragsnr = "000000"

		auftragsnr = CLng(auftragsnr) + 1

		' Right keeps the last six characters, so 42 becomes "000042", giving year & "-000042". A
		' counter of 1000000 would keep only "000000".
		Return Now.Year & "-" & Right("000000" & auftragsnr, 6)
	End Function

	''' <summary>
	''' Position numbers are one more than the MAX of Auftragsnummer over the parent's positions; no
	''' positions, or a maximum that is not an Integer, yields "1".
	''' </summary>
	Public Shared Function NextPosNr(ds As TORTERIODataSource, ParentID As Integer) As String
		Dim nr As Object = ds.GetValue("SELECT MAX(Auftragsnummer) FROM ATV_Auftrag WHERE IsPos<>0 AND ParentID=@parentid",
									   ds.GetNewParameter("@parentid", ParentID))
		If IsDBNull(nr) Then
			Return "1"
		Else
			Dim sPosnr As String = nr.ToString
			Dim iPosnr As Integer = 0
			If Integer.TryParse(sPosnr, iPosnr) Then
				iPosnr = CInt(nr) + 1
				Return iPosnr.ToString
			Else
				Return "1"
			End If
		End If
	End Function


	<BLL.WebApiBase.WebFunction("auftrag")>
	Public Shared Function GetEinheiten(ds As TORTERIODataSource) As DataTable

		Dim statement As String = "SELECT * FROM ATV_Einheit order by Sort"
		GetEinheiten = ds.RunQuery(statement)

	End Function

	Public Shared Function GetGenTypes(ds As TORTERIODataSource) As DataTable

		Return ds.RunQuery("SELECT id, typ FROM atv_gentyp")

	End Function

	Public Shared Function GetKategorien(ds As TORTERIODataSource) As DataTable
		' IsOKategorieBool turns a NULL IsOKategorie into 0.
		Return ds.RunQuery("SELECT *, isnull(IsOKategorie,0) IsOKategorieBool FROM ATV_Kategorie WHERE IsPos=0 ORDER BY SORT,KATEGORIE")
	End Function

	Public Shared Function GetAlleKategorien(ds As TORTERIODataSource) As DataTable
		Return ds.RunQuery("SELECT * FROM ATV_Kategorie ORDER BY SORT,KATEGORIE")
	End Function

	''' <summary>
	''' A bereichId of 0 returns the unfiltered list; otherwise only categories assigned to the area
	''' through rows of type 'Kategorie' are returned.
	''' </summary>
	Public Shared Function GetKategorien(ds As TORTERIODataSource, bereichId As Integer) As DataTable
		If bereichId = 0 Then
			Return GetKategorien(ds)
		Else
			Dim sqlStr As String = ""
			sqlStr &= "SELECT k.* , isnull(k.IsOKategorie,0) IsOKategorieBool,okat.Kategorie as groupierung FROM ATV_Kategorie as k" & vbCrLf
			sqlStr &= "inner join ATV_Bereich_Assign as a on k.ID = a.AssignedKey and a.TypeName='Kategorie'" & vbCrLf
			' coalesce makes a category without parent join to itself, so groupierung holds the
			' parent's name or, for a top category, its own name.
			sqlStr &= "left join ATV_Kategorie okat on okat.id = coalesce(k.OKategorie, k.id)" & vbCrLf
			sqlStr &= "WHERE k.IsPos=0 and a.BereichId=@bereichid" & vbCrLf
			sqlStr &= "ORDER BY k.SORT,KATEGORIE" & vbCrLf
			Return ds.RunQuery(sqlStr, ds.GetNewParameter("@bereichid", bereichId))
		End If
	End Function
	''' <summary>
	''' When bereichId is 0 the isPos argument is not used and the non-position list of
	''' GetKategorien(ds) is returned.
	''' </summary>
	Public Shared Function GetKategorien(ds As TORTERIODataSource, bereichId As Integer, isPos As Boolean) As DataTable
		If bereichId = 0 Then
			Return GetKategorien(ds)
		Else
			Dim sqlStr As String = ""
			sqlStr &= "SELECT k.*, isnull(k.IsOKategorie,0) IsOKategorieBool FROM ATV_Kategorie as k" & vbCrLf
			sqlStr &= "inner join ATV_Bereich_Assign as a on k.ID = a.AssignedKey and a.TypeName='Kategorie'" & vbCrLf
			sqlStr &= "WHERE k.IsPos=" & If(isPos, 1, 0) & " and a.BereichId=@bereichid" & vbCrLf
			sqlStr &= "ORDER BY k.SORT,KATEGORIE" & vbCrLf
			Return ds.RunQuery(sqlStr, ds.GetNewParameter("@bereichid", bereichId))
		End If
	End Function

	''' <summary>
	''' Top categories are non-position rows with a nonzero IsOKategorie.
	''' </summary>
	Public Shared Function GetOKategorien(ds As TORTERIODataSource) As DataTable
		Return ds.RunQuery("SELECT * FROM ATV_Kategorie WHERE IsPos=0 AND IsOKategorie<>0 ORDER BY SORT,KATEGORIE")
	End Function

	Public Shared Function GetOKategorien(ds As TORTERIODataSource, bereichId As Integer) As DataTable
		If bereichId = 0 Then
			Return GetOKategorien(ds)
		Else
			Dim sqlStr As String = ""
			sqlStr &= "SELECT k.* FROM ATV_Kategorie as k" & vbCrLf
			sqlStr &= "inner join ATV_Bereich_Assign as a on k.ID = a.AssignedKey and a.TypeName='Kategorie'" & vbCrLf
			sqlStr &= "WHERE k.IsPos=0 and a.BereichId=@bereichid AND k.IsOKategorie<>0" & vbCrLf
			sqlStr &= "ORDER BY k.SORT,KATEGORIE" & vbCrLf
			Return ds.RunQuery(sqlStr, ds.GetNewParameter("@bereichid", bereichId))
		End If
	End Function

	''' <summary>
	''' The inner join to the parent drops sub-categories whose OKategorie points to no existing
	''' row; ordering is by the parent first, then by the sub-category.
	''' </summary>
	Public Shared Function GetUKategorien(ds As TORTERIODataSource) As DataTable
		Return ds.RunQuery("SELECT k.*,ok.Kategorie as OName FROM ATV_Kategorie as k inner join ATV_Kategorie as ok on k.OKategorie = ok.ID WHERE k.IsPos=0 AND k.OKategorie is not NULL ORDER BY ok.SORT,ok.KATEGORIE,k.SORT,k.KATEGORIE")
	End Function

	''' <summary>
	''' Unlike the unfiltered overload, this one orders only by the sub-category's own Sort and
	''' name.
	''' </summary>
	Public Shared Function GetUKategorien(ds As TORTERIODataSource, bereichId As Integer) As DataTable
		If bereichId = 0 Then
			Return GetUKategorien(ds)
		Else
			Dim sqlStr As String = ""
			sqlStr &= "SELECT k.*,ok.Kategorie as OName FROM ATV_Kategorie as k" & vbCrLf
			sqlStr &= "inner join ATV_Bereich_Assign as a on k.ID = a.AssignedKey and a.TypeName='Kategorie'" & vbCrLf
			sqlStr &= "inner join ATV_Kategorie as ok on k.OKategorie = ok.ID" & vbCrLf
			sqlStr &= "WHERE k.IsPos=0 and a.BereichId=@bereichid AND k.OKategorie is not NULL" & vbCrLf
			sqlStr &= "ORDER BY k.SORT,k.KATEGORIE" & vbCrLf
			Return ds.RunQuery(sqlStr, ds.GetNewParameter("@bereichid", bereichId))
		End If
	End Function

	''' <summary>
	''' No return type is declared, so the Kategorie value is returned as Object.
	''' </summary>
	Public Shared Function GetKatByID(ds As TORTERIODataSource, ID As Integer)
		Return ds.GetValue("SELECT Kategorie FROM ATV_Kategorie WHERE ID=" & ID)
	End Function

	Public Shared Function GetKategorienForPosition(ds As TORTERIODataSource) As DataTable
		Return ds.RunQuery("SELECT * FROM ATV_Kategorie WHERE IsPos<>0 ORDER BY SORT,KATEGORIE")
	End Function

	Public Shared Function GetKategorienForPosition(ds As TORTERIODataSource, bereichId As Integer) As DataTable
		If bereichId = 0 Then
			Return GetKategorienForPosition(ds)
		Else
			Dim sqlStr As String = ""
			sqlStr &= "SELECT k.* FROM ATV_Kategorie as k" & vbCrLf
			sqlStr &= "inner join ATV_Bereich_Assign as a on k.ID = a.AssignedKey and a.TypeName='Kategorie'" & vbCrLf
			sqlStr &= "WHERE k.IsPos <> 0 and a.BereichId=@bereichid" & vbCrLf
			sqlStr &= "ORDER BY k.SORT,k.KATEGORIE" & vbCrLf

			Return ds.RunQuery(sqlStr, ds.GetNewParameter("@bereichid", bereichId))
		End If
	End Function

	Sub New()

	End Sub

	Public Shared Function GetPrioritaeten(ds As TORTERIODataSource) As DataTable

		Return ds.RunQuery("SELECT * FROM ATV_Prioritaet order by Sort")

	End Function

	Public Shared Function GetBereich(ds As TORTERIODataSource, id As Integer) As DataTable
		Dim statement As String = "SELECT * FROM ATV_Bereich" & vbCrLf
		statement &= "WHERE ID = " & id
		GetBereich = ds.RunQuery(statement)
	End Function

	Public Shared Function GetBereiche(ds As TORTERIODataSource) As DataTable
		Dim statement As String = "SELECT * FROM ATV_Bereich" & vbCrLf
		statement &= "ORDER BY Sort"
		GetBereiche = ds.RunQuery(statement)
	End Function

	''' <summary>
	''' Liefert alle Bereiche, die dem BearbeiterUser zugeordnet sind
	''' </summary>
	Public Shared Function GetBereiche(ds As TORTERIODataSource, UID As Integer) As DataTable
		' The group list is used as a ready-made SQL IN list; an empty list returns a DataTable
		' with no columns and no rows.
		Dim strGroupidsIn As String = FMCommon.GetGroupIdsByUserIDSqlIn(ds, CStr(UID))
		If Not strGroupidsIn = String.Empty Then
			' The area with ID 0 is always included alongside the areas assigned to the user's
			' groups.
			Dim statement As String = "SELECT * FROM ATV_Bereich WHERE ID = 0 OR ID IN (SELECT BereichId FROM ATV_Bereich_Assign WHERE TypeName='Bereich' AND GroupId IN (" & strGroupidsIn & "))" & vbCrLf
			statement &= "ORDER BY Sort"
			Return ds.RunQuery(statement)
		Else
			Return New DataTable
		End If
	End Function

	''' <summary>
	''' Takes order IDs separated by ";" and returns, per top order (GrandParentId), the set of
	''' person numbers assigned to it or to its children. Entries whose person type is 11000 or
	''' 11500 are expanded through ResolvePNRs into single numbers; others are kept as they are.
	''' </summary>
	Public Shared Function SelectIsPNRAssignedInAuftragOrChildsPreCache(ds As TORTERIODataSource, auftragsIds As String) As Dictionary(Of Integer, HashSet(Of String))
		Dim sqlStr As String = "
declare @tabAtvIds table (atvid int)

insert into @tabAtvIds
select convert(int,pnr ) from dbo.spSplitString(@atvids,';')


declare @tabAtvPnrs table (PNR nvarchar(100), perstType int,GrandParentId int)

insert into @tabAtvPnrs
select distinct
atvpers.pnr, fms.PersType
,GrandParentId 
from Q_Auftrag_Pers atvpers
left join t_fms_person fms on fms.pnr=atvpers.PNR
where GrandParentId in (select atvid from @tabAtvIds)


declare @taPnrresolved table (pnrIn nvarchar(100), pnrOut nvarchar(100))


select isnull(respnr.pnr,atvpnr.pnr) PNR,atvpnr.GrandParentId
from @tabAtvPnrs atvpnr
left outer hash join 
(
	select PNRUnresolved,pnr from
	(
	select distinct PNR as PNRUnresolved from @tabAtvPnrs where perstType in (11000,11500)
	) as xx
	cross apply dbo.spSplitString(dbo.ResolvePNRs(PNRUnresolved,';'),';')
) respnr on atvpnr.PNR = respnr.PNRUnresolved
"
		Dim resulDt As DataTable = ds.RunQuery(sqlStr, ds.GetNewParameter("@atvids", auftragsIds))

		' An empty result gives Nothing, not an empty dictionary, so callers must check for
		' Nothing.
		If Not resulDt Is Nothing AndAlso resulDt.Rows.Count > 0 Then
			Dim res As New Dictionary(Of Integer, HashSet(Of String))
			For Each row As DataRow In resulDt.Rows
				Dim pnr As String = row("PNR").ToString()
				Dim pGrandParentId As Integer = row("GrandParentId")
				' Rows with an empty PNR are skipped; the HashSet collapses repeated numbers per
				' order.
				If pnr <> String.Empty Then
					If Not res.ContainsKey(pGrandParentId) Then res.Add(pGrandParentId, New HashSet(Of String))
					If Not res(pGrandParentId).Contains(pnr) Then res(pGrandParentId).Add(pnr)
				End If
			Next

			Return res
		Else
			Return Nothing
		End If
	End Function


	''' <summary>
	''' Returns True when the person number is found, after resolution, in any assignment row under
	''' the given top order.
	''' </summary>
	Public Shared Function IsPNRAssignedInAuftragOrChilds(ds As TORTERIODataSource, auftragId As Integer, pnr As String) As Boolean
		Dim sqlStr As String = "select isnull(count(id),0) from Q_Auftrag_Pers" & vbCrLf
		sqlStr &= "where GrandParentId = @id and" & vbCrLf
		' Both sides get a trailing ";" so the last entry of a list also matches: for resolved
		' "A;X" the text searched is "A;X;" and the search term "X;" is found.
		sqlStr &= "charindex(@pnr , dbo.ResolvePNRs(pnr,';') + ';' ) > 0" & vbCrLf

		Dim count = ds.GetValue(sqlStr, ds.GetNewParameter("@id", auftragId), ds.GetNewParameter("@pnr", pnr & ";"))
		Return count > 0
	End Function

	''' <summary>
	''' Copies the order with its child tree into new rows in one transaction and returns
	''' root.AuftragID as it stands after CopyAuftragToDB.
	''' </summary>
	Public Shared Function CopyAuftrag(ds As TORTERIODataSource, id As Integer, statusnum As Integer, tBereichId As Integer, uid As Integer, Optional excludedColumns As List(Of String) = Nothing, Optional suffix As String = "", Optional excludepos As Boolean = False) As Integer
		Try

			Dim ExcludeStatusString As String = GetBereichAssignSettingDisplayname(ds, "ZuIgnorierenDerStatusNummerBeimKopierentxt", tBereichId)
			Dim ActualDateActive As Boolean = GetBereichAssignSetting(ds, "ActualDateAuftragsverwaltung", tBereichId)

			' The status list setting is split on ";" and joined with ",", e.g. "70;700" becomes
			' "70,700" for the NOT IN filter; children in those statuses are then left out of the
			' tree.
			Dim ExcludeStatus As String() = ExcludeStatusString.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
			Dim inStatus As String = String.Join(",", ExcludeStatus)
			Dim SQLStr As String = ""
			If String.IsNullOrWhiteSpace(ExcludeStatusString) Then
				SQLStr = "SELECT * FROM [Q_Auftrag_Childs]"
			Else
				SQLStr = String.Format("SELECT * FROM [Q_Auftrag_Childs]
									where statusnum not in ({0})", inStatus)
			End If
			Dim startDatum As DateTime?
			Dim endDatum As DateTime?
			' With the ActualDate setting on, the copy starts now and has no end date; otherwise
			' the source order's dates are carried over.
			If (ActualDateActive) Then
				startDatum = DateTime.Now
				endDatum = Nothing
			Else
				Dim strdate = ds.GetValue("select Beginndatum from ATV_Auftrag where id=" & id.ToString())

				Dim enddate = ds.GetValue("select Endedatum from ATV_Auftrag where id=" & id.ToString())
				startDatum = If(strdate Is Nothing OrElse IsDBNull(strdate), Nothing, strdate)
				endDatum = If(enddate Is Nothing OrElse IsDBNull(enddate), Nothing, enddate)
			End If

			' VB names are not case-sensitive, so sqlStr here is the SQLStr built above.
			Dim table As DataTable = ds.RunQuery(sqlStr)
			Dim root As New AuftragChild(table, id)

			' Leaving out positions clears the root's child list and adds "Anlage" to
			' excludedColumns; a list passed in by the caller is changed in place.
			If ExcludePos = True Then
				root.ChildAuftraege.Clear()
				If excludedColumns Is Nothing Then excludedColumns = New List(Of String)
				excludedColumns.Add("Anlage")
			End If

			' Only the write is inside the transaction; the settings and source reads above run
			' before it.
			ds.BeginTransaction()
			AuftragChild.CopyAuftragToDB(ds, statusnum, root, startDatum, endDatum, excludedColumns, uid, suffix)
			ds.CommitTransaction()
			Return root.AuftragID
		Catch ex As Exception
			ds.RollbackTransaction()
			Throw ex
		End Try

	End Function

	''' <summary>
	''' Returns -1 when there is no matching assignment or its key is NULL.
	''' </summary>
	Public Shared Function GetBereichAssignedKey(ds As TORTERIODataSource, TypeName As String, AssignedKeyType As String, BerID As Integer) As Integer
		Dim obj As Object = ds.GetValue("SELECT AssignedKey FROM ATV_Bereich_Assign WHERE TypeName = @typename AND AssignedKeyType = @assignedkeytype AND BereichId = " & BerID,
										ds.GetNewParameter("@typename", If(TypeName, String.Empty)),
										ds.GetNewParameter("@assignedkeytype", If(AssignedKeyType, String.Empty)))
		If Not obj Is Nothing AndAlso Not IsDBNull(obj) Then
			Return CInt(obj)
		Else
			Return -1
		End If
	End Function

	Public Shared Function GetBereichAssignedKeyType(ds As TORTERIODataSource, TypeName As String, BerID As Integer) As String
		Dim obj As Object = ds.GetValue("SELECT AssignedKeyType FROM ATV_Bereich_Assign WHERE TypeName = @typename AND BereichId = " & BerID,
										ds.GetNewParameter("@typename", If(TypeName, String.Empty)))
		' A NULL AssignedKeyType is returned as an empty string.
		If Not IsDBNull(obj) Then
			Return CStr(obj)
		Else
			Return String.Empty
		End If
	End Function

	Public Shared Function GetBereichAssign(ds As TORTERIODataSource, TypeName As String, AssignedKeyType As String, BereichID As Integer) As DataTable
		Return ds.RunQuery("SELECT * FROM ATV_Bereich_Assign WHERE TypeName = @typename AND AssignedKeyType = @assignedkeytype AND BereichId = " & BereichID,
						   ds.GetNewParameter("@typename", If(TypeName, String.Empty)),
						   ds.GetNewParameter("@assignedkeytype", If(AssignedKeyType, String.Empty)))
	End Function

	''' <summary>
	''' A setting counts as on when at least one assignment row with that TypeName exists for the
	''' area. The result is cached under SettingName &amp; "_" &amp; Bereich, e.g.
	''' "ActualDateAuftragsverwaltung_5", and later database changes are not seen by this process.
	''' </summary>
	Public Shared Function GetBereichAssignSetting(ds As TORTERIODataSource, SettingName As String, Bereich As Integer) As Boolean
		If BereichAssignSettingsCach Is Nothing Then BereichAssignSettingsCach = New Dictionary(Of String, Boolean)

		If Not BereichAssignSettingsCach.ContainsKey(SettingName & "_" & Bereich) Then
			Dim sqlstr As String = "SELECT * FROM ATV_Bereich_Assign WHERE TypeName=@typename AND BereichId=" & Bereich
			Dim DT As DataTable = ds.RunQuery(sqlstr, ds.GetNewParameter("@typename", If(SettingName, String.Empty)))
			BereichAssignSettingsCach.Add(SettingName & "_" & Bereich, DT IsNot Nothing AndAlso DT.Rows.Count > 0)
		End If


		Return BereichAssignSettingsCach(SettingName & "_" & Bereich)
	End Function

End Class
