' Reads and writes ticket rows of the OT_TICKETS table, whose Ticket column holds an XML document
' of free fields. It also handles their uploaded files, saved list filters, column layouts and
' per-type settings, and exposes part of this as web functions. Web calls are first checked by a
' security function such as CanUserAccessType or CanUserAccessTicket, then read type settings
' through TicketSettings, the entry mask through FMWebLayer and rows through the query builders.
' TicketExpandTable widens list results by turning each XML child element into its own column.
' Saving runs from SaveTicket through CreateNewTicket or CanEditTicket into SaveTicket_Internal,
' which inserts or updates and reads the new ID back by GUID. Access rules depend on the policy
' group level and on the group found by GetTicketingGroup.
Imports TORTERIO.XMLStructure

Public Class FMTicketLayer

	''' <summary>
	''' Security provider name used by the desktop branch of GetTicketsWithRechte, by
	''' GetListTypeInfo for the admin flag and as the owner name under which GetTicketColumns loads
	''' saved list views.
	''' </summary>
	Public Const ProvidedName As String = "Ticketverwaltung"
	''' <summary>
	''' Security provider name used by the web paths, by InsertTicket and GetTicketingGroup to find
	''' the ticket group, and by IsAllowedTicket when no other name is passed.
	''' </summary>
	Public Const TicketingProvidedName As String = "Ticketing"
	''' <summary>
	''' Prefixed to the type GUID text to name the saved list view of one ticket type, for example
	''' WebListenPrefix followed by the GUID string of that type.
	''' </summary>
	Public Const WebListenPrefix As String = "Listenansicht_Web_"
	''' <summary>
	''' Status given to tickets created through the web mask before they are completed;
	''' CanEditTicket always allows editing them, and SaveTicket switches them to Neu once the
	''' caller reports completion.
	''' </summary>
	Public Const StatusUnvollstaendig As String = "Unvollständig"

	''' <summary>
	''' Inserts when the row's ID is DBNull and otherwise updates by ID; the row must carry every
	''' column read below, because a missing column makes the DataRow indexer throw. UID is written
	''' as creator and changer on insert, but only as changer on update. The Ticket XML column is
	''' not written here.
	''' </summary>
	Public Shared Sub SaveTicket(ds As TORTERIODataSource, Ticket As DataRow, UID As Integer)
		Dim strSQL As String
		If Ticket.Item("ID") Is DBNull.Value Then
			strSQL = "INSERT INTO TORTERIO_DOX.OT_TICKETS (TYPE_UID, Status, Editable, AT_ID, Bearbeiter, CRUID, CRDAT, CHUID, CHDAT, HID)" & vbCrLf
			strSQL &= "Values (@tuid, @status, @edit, @atid, @bearb, @uid, GETDATE(), @uid, GETDATE(), @hid)"
		Else
			strSQL = "UPDATE TORTERIO_DOX.OT_TICKETS  SET TYPE_UID=@tuid, Status=@status, Editable=@edit, AT_ID=@atid, Bearbeiter=@bearb, CHUID=@uid, CHDAT=GETDATE(), HID=@hid where ID=@id"
		End If

		Dim param As New List(Of System.Data.Common.DbParameter)
		' @id is always added, although only the UPDATE text refers to it; the INSERT simply
		' leaves it unused.
		param.Add(ds.GetNewParameter("@id", Ticket.Item("ID")))
		param.Add(ds.GetNewParameter("@tuid", Ticket.Item("TYPE_UID")))
		param.Add(ds.GetNewParameter("@status", Ticket.Item("Status")))
		param.Add(ds.GetNewParameter("@edit", Ticket.Item("Editable")))
		param.Add(ds.GetNewParameter("@atid", Ticket.Item("AT_ID")))
		param.Add(ds.GetNewParameter("@bearb", Ticket.Item("Bearbeiter")))
		param.Add(ds.GetNewParameter("@uid", UID))
		param.Add(ds.GetNewParameter("@hid", Ticket.Item("HID")))

		ds.ExcecuteNonQuery(strSQL, param.ToArray)
	End Sub

	Public Shared Sub DeleteTicket(ds As TORTERIODataSource, TicketID As Integer)
		Dim strSQL As String
		' Soft delete: the row stays and only its Status changes, which GetTickets with a type
		' filter then excludes. Other queries still return it unless they filter on Status.
		strSQL = "UPDATE TORTERIO_DOX.OT_TICKETS SET Status='Gelöscht' WHERE ID = " & TicketID

		ds.ExcecuteNonQuery(strSQL)
	End Sub

	Public Shared Sub CloseTicket(ds As TORTERIODataSource, TicketID As Integer)
		Dim strSQL As String
		' Only the Status column changes; AT_ID, Editable and change user/date are left as they
		' were.
		strSQL = "UPDATE TORTERIO_DOX.OT_TICKETS SET Status='Abgeschlossen' WHERE ID = " & TicketID

		ds.ExcecuteNonQuery(strSQL)
	End Sub

	''' <summary>
	''' Undoes an order reservation: it removes the linked ATV order row and returns the ticket to
	''' an open, editable state without an order link.
	''' </summary>
	Public Shared Sub ResetAuftragsreservierung(ds As TORTERIODataSource, TicketID As Integer)

		' ATV-Auftrag löschen
		Dim strSQLDeleteAuftrag As String = "
			DELETE
			FROM atv_auftrag
			WHERE id = (
					SELECT AT_ID
               FROM TORTERIO_DOX.OT_TICKETS
					WHERE id = @ticketid
					)
			"

		' Must run before the UPDATE below, because the subquery finds the order through the
		' ticket's AT_ID; once AT_ID is set to null, the DELETE would match nothing and the order
		' row would remain.
		ds.ExcecuteNonQuery(strSQLDeleteAuftrag,
			ds.GetNewParameter("ticketid", TicketID)
		)

		' OT-TICKET-Status auf offen setzen
		Dim strSQLUpdateStatus As String
		' Clearing AT_ID makes the ticket appear again in GetTickets with a type filter, which
		' requires AT_ID IS NULL. Editable = 1 and Status_Ext = 'Neu' restore the initial state.
		strSQLUpdateStatus = "UPDATE TORTERIO_DOX.OT_TICKETS SET Status='Offen', AT_ID = null, Status_Ext = 'Neu', Editable = 1  WHERE ID = @ticketid"

		ds.ExcecuteNonQuery(strSQLUpdateStatus,
			ds.GetNewParameter("ticketid", TicketID)
		)

	End Sub

	Public Shared Function GetTickets(ds As TORTERIODataSource) As DataTable
		' The LEFT JOIN keeps tickets whose type has no TYPES row; their NAME column is then NULL.
		Dim strSQL As String = "select ti.ID, ti.TYPE_UID, ty.NAME, ti.Ticket, ti.Status, ti.Editable, ti.AT_ID, ti.Bearbeiter, ti.CRUID, ti.CRDAT from TORTERIO_DOX.OT_TICKETS as ti" & vbCrLf
		strSQL = strSQL & "left join TORTERIO_DOX.TYPES as ty on ty.TYPE_UID=ti.TYPE_UID"

		Return ds.RunQuery(strSQL)
	End Function

	Public Shared Function GetTickets(ds As TORTERIODataSource, TypeID As Guid) As DataTable
		Dim strSQL As String = "select ti.ID, ti.TYPE_UID, ty.NAME, ti.Ticket, ti.Status, ti.Editable, ti.AT_ID, ti.Bearbeiter, ti.CRUID, ti.CRDAT from TORTERIO_DOX.OT_TICKETS as ti" & vbCrLf
		strSQL = strSQL & "left join TORTERIO_DOX.TYPES as ty on ty.TYPE_UID=ti.TYPE_UID" & vbCrLf
		' Returns only tickets of the given type with no order link that are not soft-deleted.
		' Tickets locked by LockTicket have AT_ID = 0 and are therefore left out as well.
		strSQL = strSQL & "WHERE ti.TYPE_UID='" & TypeID.ToString & "' AND ti.AT_ID IS NULL AND ti.Status<>'Gelöscht'"

		Return ds.RunQuery(strSQL)
	End Function

	''' <summary>
	''' Returns the first ticket linked to the given ATV order ID, or Nothing when no ticket carries
	''' that AT_ID.
	''' </summary>
	Public Shared Function GetTicketByAuftragID(ds As TORTERIODataSource, AuftragID As Integer) As DataRow
		Dim strSQL As String = "select * from TORTERIO_DOX.OT_TICKETS" & vbCrLf
		strSQL = strSQL & "WHERE AT_ID=" & AuftragID

		Dim tmpDT = ds.RunQuery(strSQL)
		If tmpDT.Rows.Count > 0 Then
			Return ds.RunQuery(strSQL).Rows(0)
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function GetTicketByHID(ds As TORTERIODataSource, HID As String) As DataRow
		Dim strSQL As String = "select * from TORTERIO_DOX.OT_TICKETS" & vbCrLf
		' ORDER BY ID makes the first row returned, the oldest ticket with that HID, when several
		' share it.
		strSQL = strSQL & "WHERE HID=@hid ORDER BY ID"

		' A Nothing HID is sent as an empty string, so it matches only tickets whose HID is empty,
		' not those where HID is NULL.
		Dim rows = ds.RunQuery(strSQL, ds.GetNewParameter("@hid", If(HID, "")))
		If rows IsNot Nothing AndAlso rows.Rows.Count > 0 Then
			Return rows.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function GetTicketByGUID(ds As TORTERIODataSource, uid As Guid) As DataRow
		' Reads from the base table, so the row has exactly the OT_TICKETS columns; SaveTicket and
		' GetTicketDataByGUID rely on this shape.
		Dim strSQL As String = "SELECT * FROM TORTERIO_DOX.OT_TICKETS WHERE [GUID]=@uid" & vbCrLf

		Dim rows = ds.RunQuery(strSQL, ds.GetNewParameter("@uid", uid))
		If rows IsNot Nothing AndAlso rows.Rows.Count > 0 Then
			Return rows.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function GetTicketByGUIDFromView(ds As TORTERIODataSource, uid As Guid) As DataRow
		' Same lookup against the view Q_OT_TICKETS; GetTypeFromTicketUID uses it, and the row it
		' returns goes to IsAllowedTicket, which reads GroupID, liegid and CRUID from it.
		Dim strSQL As String = "SELECT * FROM Q_OT_TICKETS WHERE [GUID]=@uid" & vbCrLf

		Dim rows = ds.RunQuery(strSQL, ds.GetNewParameter("@uid", uid))
		If rows IsNot Nothing AndAlso rows.Rows.Count > 0 Then
			Return rows.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function GetTicketByID(ds As TORTERIODataSource, ID As Integer) As DataRow
		Dim strSQL As String = "select * from TORTERIO_DOX.OT_TICKETS" & vbCrLf
		strSQL = strSQL & "WHERE ID=" & ID

		' Expects an existing ID: with no matching row, Rows(0) throws instead of returning
		' Nothing.
		Return ds.RunQuery(strSQL).Rows(0)
	End Function

	Public Shared Function GetTicketType(ds As TORTERIODataSource, TicketID As Integer) As Guid
		Dim strSQL As String = "SELECT TYPE_UID FROM TORTERIO_DOX.OT_TICKETS WHERE ID=" & TicketID
		Dim value = ds.GetValue(strSQL)
		' When GetValue yields Nothing the result is Guid.Empty, which other methods treat as "all
		' types".
		Return If(value Is Nothing, New Guid, value)
	End Function

	''' <summary>
	''' Holt alle Ticket Typen die einer Bearbeitergruppe zugewiesen ist, der der übergebene Benutzer zugewiesen ist.
	''' </summary>
	''' <param name="ds">Datenbankverbindung</param>
	''' <param name="UserID">Benutzer-ID</param>
	''' <param name="includeAlle">Option, die bestimmt, ob new Guid.empty (Alle) mit in der Rückgabetabelle stehen soll.</param>
	''' <returns>DataTable mit allen Ticket Typen des Benutzers</returns>
	Public Shared Function GetTicketTypes(ds As TORTERIODataSource, UserID As Integer, Optional includeAlle As Boolean = True) As DataTable
		Dim strSQL As String
		' Collects the ticket types visible to a user through three assignment kinds in
		' SEC_ASSIGN: XID 3 links appspace (ID1) to group (ID2), XID 1 links user (ID1) to group
		' (ID2), and XID 4 links type (ID1) to appspace (ID2).
		strSQL = "SELECT DISTINCT tyapp.TYPE_UID, ty.NAME, apps.IsDefault, apps.SORT, apps.APPSPACE_UID FROM TORTERIO_DOX.APPSPACES as apps" & vbCrLf
		strSQL &= "LEFT JOIN (SELECT ID1 as APPSPACE_UID, ID2 as GROUP_ID FROM TORTERIO_DOX.SEC_ASSIGN WHERE XID=3) AS ASSIGN ON APPS.APPSPACE_UID=ASSIGN.APPSPACE_UID" & vbCrLf
		strSQL &= "LEFT JOIN (SELECT ID1 as USERID, ID2 as GROUPID FROM TORTERIO_DOX.SEC_ASSIGN WHERE XID=1) as usgr on ASSIGN.GROUP_ID = usgr.GROUPID" & vbCrLf
		strSQL &= "LEFT JOIN (SELECT ID1 as TYPE_UID, ID2 as APPID FROM TORTERIO_DOX.SEC_ASSIGN WHERE XID=4) as tyapp on apps.APPSPACE_UID = tyapp.APPID" & vbCrLf
		' The INNER JOIN drops assignments whose type has no TYPES row, even though the joins
		' above are LEFT JOINs.
		strSQL &= "INNER JOIN TORTERIO_DOX.[TYPES] as ty on tyapp.TYPE_UID = ty.TYPE_UID" & vbCrLf
		' Only appspaces with WEBCONTENT other than 0 count, and rows without a type assignment
		' are removed by the IS NOT NULL test.
		strSQL &= "WHERE usgr.USERID = " & UserID & " AND apps.WEBCONTENT <> 0 AND tyapp.TYPE_UID is not NULL" & vbCrLf
		If includeAlle Then
			' Adds the pseudo type 'Alle' with the empty GUID as both TYPE_UID and APPSPACE_UID;
			' UNION also removes duplicate rows across both parts.
			strSQL &= "UNION SELECT CONVERT(uniqueidentifier,'" & Guid.Empty.ToString & "'), 'Alle', 0, '000',CONVERT(uniqueidentifier,'" & Guid.Empty.ToString() & "')"
		End If
		strSQL &= "ORDER BY apps.SORT, ty.NAME"

		Return ds.RunQuery(strSQL)
	End Function

	Public Shared Function GetTicketTypeColumns(ds As TORTERIODataSource, ticketTypeId As Guid) As DataTable
		' Column definitions of one ticket type, sorted by their Sort field.
		Dim strSql As String = "SELECT * FROM [TORTERIO_DOX].[OT_TICKET_TYP_COLUMNS] WHERE TYPE_UID='" & ticketTypeId.ToString & "' ORDER BY [Sort]"
		Dim dt = ds.RunQuery(strSql)
		Return dt
	End Function

	''' <summary>
	''' Builds the ticket list over the view Q_OT_TICKETS, enriched with order, Liegenschaft,
	''' object, department and room data. Type, ticket ID and date range are optional filters, and
	''' each one is joined with AND only when set.
	''' </summary>
	Public Shared Function GetTicketsQuery(ds As TORTERIODataSource, TypeID As Guid, dateFrom As Date?, dateTo As Date?, Optional TicketID As Integer = 0) As DataTable
		Dim strSql As String = ""
		strSql = strSql & "select" & vbCrLf
		strSql = strSql & "tl.*" & vbCrLf
		' The room name falls back step by step: TUERSNR if not empty, otherwise RAUMBUCHNUMMER,
		' otherwise the room's RKV_ID.
		strSql = strSql & ",case when raum.TUERSNR <> '' then raum.TUERSNR else case when raum.RAUMBUCHNUMMER <> '' then raum.RAUMBUCHNUMMER else raum.RKV_ID end end as RaumName" & vbCrLf
		strSql = strSql & "from (" & vbCrLf
		strSql = strSql & "select" & vbCrLf
		strSql = strSql & "a.Auftragsnummer as ATNR, a.TechBemerkung as Bem_ext,a.NummerIntern as ATNRINT,l.Wirtschaftskoerper AS LiegName,o.BEZ as ObjName,isnull(dst.AbtNameLang,t.oekurz) as DSTName," & vbCrLf
		' Style 112 gives yyyymmdd and style 108 gives hh:mi:ss; with the colons removed this
		' becomes a 14-character yyyymmddhhmmss text that sorts in time order.
		strSql = strSql & "CONVERT(nvarchar(20),t.crdat,112) + replace(CONVERT(nvarchar(20),t.crdat,108),':','') as CRDATSORT," & vbCrLf
		strSql = strSql & "a.bearbeiter as ATV_Bearbeiter, a.Auftraggeber as ATV_Auftraggeber, a.Ausfuehrende as ATV_Ausfuehrende," & vbCrLf
		' When the order's StatusNum is 999, the name of the ticket's last changer is appended to
		' the status remark after a space; otherwise the remark stays as stored.
		strSql = strSql & "a.statusbem + case when a.StatusNum = 999 then ' ' + ISNULL(u.Name,'') else '' end as ATV_StatusBem, a.TechBemerkung as ATV_TechBemerkung" & vbCrLf
		strSql = strSql & ",t.*,ty.NAME from Q_OT_TICKETS as t" & vbCrLf
		strSql = strSql & "left join torterio_dox.TYPES as ty on t.TYPE_UID = ty.TYPE_UID" & vbCrLf
		strSql = strSql & "left join ixUser as u on t.CHUID = u.Id" & vbCrLf
		strSql = strSql & "left join ATV_Auftrag as a on t.AT_ID = a.ID" & vbCrLf
		strSql = strSql & "left join T_LIEGENSCHAFT as l on t.LiegId = l.LIEGID" & vbCrLf
		' ObjId is split into its first six and last three characters to match LIEGID and OBJID; a
		' 10-character value in the form LLLLLL-OOO matches this way.
		strSql = strSql & "left join T_OBJEKT as o on left(t.ObjId,6) = o.LIEGID and right(t.objid,3) = o.OBJID" & vbCrLf
		strSql = strSql & "left join T_telvz_vwDienststellen as dst on t.oekurz = dst.AbtNameKurz" & vbCrLf

		Dim where As String = ""
		Dim params As New List(Of System.Data.Common.DbParameter)
		' Guid.Empty means no type filter, so passing the 'Alle' row's GUID lists all types.
		If Not TypeID = Guid.Empty Then
			where = " (t.TYPE_UID = @typeid) "
			params.Add(ds.GetNewParameter("@typeid", TypeID))
		End If

		If TicketID > 0 Then
			where &= If(where = String.Empty, "", " AND ")
			where &= " (t.ID = @tickid) "
			params.Add(ds.GetNewParameter("@tickid", TicketID))
		End If

		' Both bounds are inclusive and are applied only when both are given; a single bound on
		' its own is ignored.
		If dateFrom.HasValue AndAlso dateTo.HasValue Then
			where &= If(where = String.Empty, "", " AND ")
			where &= " (t.crdat >= @datefrom AND t.crdat <= @dateto)"
			params.Add(ds.GetNewParameter("@datefrom", dateFrom))
			params.Add(ds.GetNewParameter("@dateto", dateTo))
		End If

		If where <> String.Empty Then
			' The WHERE is placed inside the inner select, before it is closed as tl, so it
			' filters tickets before the room join.
			strSql &= " WHERE " & where
		End If

		strSql &= ") as tl" & vbCrLf
		' tl.raum comes from t.* of the view; tickets whose raum matches no QRR_RAUM row keep a
		' NULL RaumName.
		strSql &= "left join QRR_RAUM as raum on tl.raum = raum.RKV_ID" & vbCrLf
		strSql &= "" & vbCrLf

		Return ds.RunQuery(strSql, params.ToArray())
	End Function

	Public Shared Function GetTicketsQuery_WithStatusFilter(ds As TORTERIODataSource, ticketTypeUID As Guid, dateFrom As Date?, dateTo As Date?,
															filterTicketStates As List(Of String), filterAuftragsStates As List(Of Integer),
															limitTop1000 As Boolean, queryCount As Integer) As DataTable

		' Passes Nothing for both exclusion lists, so only the inclusion filters are applied.
		Return GetTicketsQuery_WithStatusFilter(ds, ticketTypeUID, dateFrom, dateTo, filterTicketStates, filterAuftragsStates, Nothing, Nothing, limitTop1000, queryCount)
	End Function

	''' <summary>
	''' aktueller Query für die Ticketingabfrage
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="ticketTypeUID"></param>
	''' <param name="dateFrom"></param>
	''' <param name="dateTo"></param>
	''' <param name="filterTicketStates"></param>
	''' <param name="filterAuftragsStates"></param>
	''' <returns></returns>
	Public Shared Function GetTicketsQuery_WithStatusFilter(ds As TORTERIODataSource, ticketTypeUID As Guid, dateFrom As Date?, dateTo As Date?,
															filterTicketStates As List(Of String), filterAuftragsStates As List(Of Integer),
															filterExTicketStates As List(Of String), filterExAuftragsStateText As List(Of String),
															limitTop1000 As Boolean, queryCount As Integer) As DataTable
		' The list query used by GetTicketsWithRechte. It extends GetTicketsQuery with order
		' status text, document count and categories, always excludes archived tickets, and adds
		' inclusion and exclusion groups for ticket and order status. The result is sorted newest
		' first.
		Dim strSql As String = ""
		strSql = strSql & "select" & vbCrLf
		strSql = strSql & "tl.*" & vbCrLf
		' Same fallback as in GetTicketsQuery, followed by " - " and the room's NUTZUNG.
		strSql = strSql & ",case when raum.TUERSNR <> '' then raum.TUERSNR else case when raum.RAUMBUCHNUMMER <> '' then raum.RAUMBUCHNUMMER else raum.RKV_ID end end + ' - ' + raum.NUTZUNG as RaumName" & vbCrLf
		strSql = strSql & "from (" & vbCrLf
		strSql = strSql & "select" & vbCrLf
		strSql = strSql & "a.Auftragsnummer as ATNR, a.TechBemerkung as Bem_ext,a.NummerIntern as ATNRINT,l.Wirtschaftskoerper AS LiegName,o.BEZ as ObjName,isnull(dst.AbtNameLang,t.oekurz) as DSTName," & vbCrLf
		strSql = strSql & "CONVERT(nvarchar(20),t.crdat,112) + replace(CONVERT(nvarchar(20),t.crdat,108),':','') as CRDATSORT," & vbCrLf
		strSql = strSql & "a.bearbeiter as ATV_Bearbeiter, a.Auftraggeber as ATV_Auftraggeber, a.Ausfuehrende as ATV_Ausfuehrende," & vbCrLf
		strSql = strSql & "a.statusbem + case when a.StatusNum = 999 then ' ' + ISNULL(u.Name,'') else '' end as ATV_StatusBem,stat.StatusText as ATV_StatusText, a.TechBemerkung as ATV_TechBemerkung" & vbCrLf
		' DocCount counts the uploads per ticket in a correlated subquery, so no extra call to
		' HasTicketDocs or GetDocs is needed per row.
		strSql = strSql & ",t.*,ty.NAME,(select count(ID) from TORTERIO_DOX.OT_FILE_UPLOAD where TicketID=t.ID) as DocCount, ak.Kategorie, oak.Kategorie Oberkategorie from Q_OT_TICKETS as t" & vbCrLf
		strSql = strSql & "left join torterio_dox.TYPES as ty on t.TYPE_UID = ty.TYPE_UID" & vbCrLf
		strSql = strSql & "left join ixUser as u on t.CHUID = u.Id" & vbCrLf
		strSql = strSql & "left join ATV_Auftrag as a on t.AT_ID = a.ID" & vbCrLf
		strSql = strSql & "left join ATV_Status as stat on a.StatusNum=stat.StatusNum" & vbCrLf
		strSql = strSql & "left join T_LIEGENSCHAFT as l on t.LiegId = l.LIEGID" & vbCrLf
		strSql = strSql & "left join T_OBJEKT as o on left(t.ObjId,6) = o.LIEGID and right(t.objid,3) = o.OBJID" & vbCrLf
		strSql = strSql & "left join T_telvz_vwDienststellen as dst on t.oekurz = dst.AbtNameKurz" & vbCrLf
		' The category ID is read from the katId element of the Ticket XML through
		' dbo.GetXmlValue; the second join takes that category's parent as Oberkategorie.
		strSql = strSql & "left join ATV_Kategorie ak on dbo.GetXmlValue(t.ticket,'katId') = ak.ID" & vbCrLf
		strSql = strSql & "left join ATV_Kategorie oak on  ak.OKategorie = oak.ID" & vbCrLf

		' Because the text starts with the archive test, where is never empty here, so every group
		' below is added as " AND (" and closed with ") ".
		Dim where As String = "t.IsArchived = 0 "
		Dim params As New List(Of System.Data.Common.DbParameter)
		If Not ticketTypeUID = Guid.Empty Then
			where &= If(where = String.Empty, "", " AND ") & " (t.TYPE_UID = @typeid) "
			params.Add(ds.GetNewParameter("@typeid", ticketTypeUID))
		End If

		If dateFrom.HasValue AndAlso dateTo.HasValue Then
			where &= If(where = String.Empty, "", " AND ") & " (t.crdat >= @datefrom AND t.crdat <= @dateto)"
			params.Add(ds.GetNewParameter("@datefrom", dateFrom))
			params.Add(ds.GetNewParameter("@dateto", dateTo))
		End If

		' Ticket states are ORed, one parameter each: {"Neu","Offen"} gives " AND ( t.Status
		' =@state_0 OR  t.Status =@state_1) ".
		If filterTicketStates IsNot Nothing AndAlso filterTicketStates.Count > 0 Then
			Dim tTickStateWhere = If(where = String.Empty, " ", " AND (")
			Dim tTickStateParamCount = 0
			For Each tTick In filterTicketStates
				Dim parName = "@state_" & tTickStateParamCount
				tTickStateWhere &= " t.Status =" & parName & " OR "
				params.Add(ds.GetNewParameter(parName, tTick))
				tTickStateParamCount += 1
			Next
			' TrimEnd removes any trailing 'O', 'R' or space characters; the text ends in a
			' parameter name with a digit, so only the last " OR " is cut.
			tTickStateWhere = tTickStateWhere.TrimEnd("OR ".ToCharArray)
			tTickStateWhere &= ") "
			where &= tTickStateWhere
		End If

		' Order states are inserted as numbers, and 0 means no order status: {0, 20} gives " AND (
		' a.StatusNum  IS NULL OR  a.StatusNum  = 20) ". This matches the 0 row added by
		' GetAuftragFilterStatesChecked.
		If filterAuftragsStates IsNot Nothing AndAlso filterAuftragsStates.Count > 0 Then
			Dim tAtvStateWhere = If(where = String.Empty, " ", " AND (")
			For Each tTick In filterAuftragsStates
				tAtvStateWhere &= " a.StatusNum " & If(tTick = 0, " IS NULL", " = " & tTick) & " OR "
			Next
			tAtvStateWhere = tAtvStateWhere.TrimEnd("OR ".ToCharArray)
			tAtvStateWhere &= ") "
			where &= tAtvStateWhere
		End If

		' Excluded ticket states are ANDed with <>: {"Gelöscht"} gives " AND ( t.Status <>
		' @exstate_0) ".
		If filterExTicketStates IsNot Nothing AndAlso filterExTicketStates.Count > 0 Then
			Dim tExTickStateWhere = If(where = String.Empty, " ", " AND (")
			Dim tExTickStateParamCount = 0
			For Each tTick In filterExTicketStates
				Dim parName = "@exstate_" & tExTickStateParamCount
				tExTickStateWhere &= " t.Status <> " & parName & " AND "
				params.Add(ds.GetNewParameter(parName, tTick))
				tExTickStateParamCount += 1
			Next
			' TrimEnd removes trailing 'A', 'N', 'D' and space characters; the text ends in a
			' digit of the parameter name, so only the final " AND " goes.
			tExTickStateWhere = tExTickStateWhere.TrimEnd("AND ".ToCharArray)
			tExTickStateWhere &= ") "
			where &= tExTickStateWhere
		End If

		If filterExAuftragsStateText IsNot Nothing AndAlso filterExAuftragsStateText.Count > 0 Then
			Dim tExAtvStateWhere = If(where = String.Empty, " ", " AND (")
			Dim tTickStateParamCount = 0
			For Each tAtvState In filterExAuftragsStateText
				Dim parName = "@exatvstate_" & tTickStateParamCount
				' ISNULL turns a missing status text into '', so tickets without an order or
				' status still pass unless an empty string is in the exclusion list.
				tExAtvStateWhere &= " ISNULL(stat.StatusText,'') <> " & parName & " AND "
				params.Add(ds.GetNewParameter(parName, tAtvState))
				tTickStateParamCount += 1
			Next
			tExAtvStateWhere = tExAtvStateWhere.TrimEnd("AND ".ToCharArray)
			tExAtvStateWhere &= ") "
			where &= tExAtvStateWhere
		End If

		If where <> String.Empty Then
			strSql &= " WHERE " & where
		End If

		strSql &= ") as tl" & vbCrLf
		strSql &= "left join QRR_RAUM as raum on tl.raum = raum.RKV_ID" & vbCrLf
		' Sorting on CRDATSORT descending puts the newest tickets first.
		strSql &= "order by CRDATSORT desc" & vbCrLf

		' Passes an explicit timeout value to the data source for this query.
		Return ds.RunQueryTimeOut(strSql, 300000, params.ToArray)
	End Function

	Public Shared Function GetTicketStatus(ds As TORTERIODataSource, TicketID As Integer) As String
		' Reads the status through the view and returns its text.
		Dim strSql As String = "SELECT Status FROM Q_OT_TICKETS WHERE ID=" & TicketID

		Return ds.GetValue(strSql).ToString()
	End Function

	Public Shared Function GetTicketLastChangeUser(ds As TORTERIODataSource, TicketID As Integer) As Integer
		Dim strSql As String = "SELECT CHUID FROM Q_OT_TICKETS WHERE ID=" & TicketID

		' Converts through the value's text, so CHUID must hold a number.
		Return CInt(ds.GetValue(strSql).ToString())
	End Function

	''' <summary>
	''' Returns the distinct ticket states with an IsChecked column, set from a saved semicolon list
	''' or, when no list is given, from a fixed default set.
	''' </summary>
	Public Shared Function GetFilterStatesChecked(ds As TORTERIODataSource, oldFilter As String, Optional type As Guid? = Nothing) As DataTable
		Dim state = GetFilterStates(ds, type)

		state.Columns.Add("IsChecked", GetType(Boolean)).DefaultValue = False

		If Not String.IsNullOrWhiteSpace(oldFilter) Then
			' Adds a trailing ';' so that every entry, the last one included, can be matched as
			' "name;".
			If Not oldFilter.EndsWith(";") Then
				oldFilter &= ";"
			End If
		End If

		For Each row As DataRow In state.Rows

			' In Visual Basic a Nothing string compares equal to String.Empty, so a null filter
			' also takes the default branch.
			If oldFilter <> String.Empty Then
				' Case-insensitive substring test: the filter "Neu;Offen" becomes "neu;offen;" and
				' checks the rows Neu and Offen.
				If oldFilter.ToLower.Contains(row("Status").ToString.ToLower & ";") Then
					row("ischecked") = True
				Else
					row("ischecked") = False
				End If
			Else
				' With no saved filter, these five states are checked by default and all others
				' are unchecked.
				If "neu;bearbeitet;urgenz;auftrag erstellt;auftrag reserviert;".Contains(row("Status").ToString.ToLower & ";") Then
					row("ischecked") = True
				Else
					row("ischecked") = False
				End If
			End If

		Next
		' AcceptChanges marks the edited rows Unchanged, so callers do not see them as modified.
		state.AcceptChanges()

		Return state
	End Function

	''' <summary>
	''' gibt alle möglichen Filterwerte für Auftragsstatus zurück
	''' </summary>
	''' <param name="ds"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetAuftragFilterStatesChecked(ds As TORTERIODataSource, oldFilter As String) As DataTable
		' Returns the order states from FMAuftragsverwaltung.GetStatus, plus two extra rows, with
		' IsChecked set from a saved list of numbers or from the closed-state rule.
		Dim state = FMAuftragsverwaltung.GetStatus(ds)

		state.Columns.Add("IsChecked", GetType(Boolean)).DefaultValue = False

		' Row 0 is the choice that GetTicketsQuery_WithStatusFilter turns into StatusNum IS NULL;
		' row 999 matches the status that adds the changer name to the remark.
		state.Rows.Add(0, "Leer", False, False, False)
		state.Rows.Add(999, "Auftragsreservierung", False, False, False)

		If Not String.IsNullOrWhiteSpace(oldFilter) Then
			If Not oldFilter.EndsWith(";") Then
				oldFilter &= ";"
			End If
		End If

		For Each row As DataRow In state.Rows

			If oldFilter <> String.Empty Then
				' Compares the number text followed by ';' against the saved list, for example
				' "10;20;" for the saved list "10;20".
				If oldFilter.Contains(row("StatusNum").ToString.ToLower & ";") Then
					row("ischecked") = True
				Else
					row("ischecked") = False
				End If
			Else
				'Default-Wert ist alles, was nicht im Papierkorb/abgeschlossen ist
				If CBool(row("ClosedState")) OrElse row("StatusNum") = 70 Then
					row("IsChecked") = False
				Else
					row("IsChecked") = True
				End If
			End If

		Next
		state.AcceptChanges()

		Return state
	End Function

	Public Shared Function GetFilterStates(ds As TORTERIODataSource, Optional type As Guid? = Nothing) As DataTable
		' Lists the distinct ticket states, optionally only for one type.
		Dim strSQL = "select distinct [Status] from torterio_dox.OT_TICKETS" & vbCrLf
		Dim params As New List(Of System.Data.Common.DbParameter)
		If type.HasValue Then
			strSQL &= "where TYPE_UID = @type" & vbCrLf
			params.Add(ds.GetNewParameter("@type", type))
		End If
		' UNION with the literal 'Neu' keeps that state in the list even before any ticket has it,
		' without creating a duplicate.
		strSQL &= "union select 'Neu'" & vbCrLf
		strSQL &= "order by [status]"

		Return ds.RunQuery(strSQL, params.ToArray)
	End Function

	Public Shared Function GetFilterAuftragStates(ds As TORTERIODataSource) As DataTable
		' Distinct Status_ext values of all tickets, including NULL if present.
		Dim strSQL = "select distinct Status_ext from torterio_dox.OT_TICKETS" & vbCrLf
		strSQL &= "order by Status_ext"

		Return ds.RunQuery(strSQL)
	End Function

	Public Shared Function GetBearbeiterForLiegID(ds As TORTERIODataSource, liegIDs As List(Of String)) As DataTable
		' Joins the IDs with ';' to match the single-string overload, which splits them again in
		' SQL.
		Dim tLiegId = String.Join(";", liegIDs)
		Return GetBearbeiterForLiegID(ds, tLiegId)
	End Function

	Public Shared Function GetBearbeiterForLiegID(ds As TORTERIODataSource, LiegID As String) As DataTable
		Dim strSQL As String
		' Returns Bearbeiter who are allowed on at least one of the given Liegenschaften through
		' their user groups, with IsChecked preset to false for selection lists.
		strSQL = "select distinct be.PNR, us.Name, us.DSTNRZK as Dienststelle, convert(bit,0) as IsChecked, left(pr.RKV_KEY,6) LiegId from ATV_Bearbeiter as be" & vbCrLf
		' PNRs are left-padded to seven characters before comparing, so "123" and "0000123" refer
		' to the same person.
		strSQL &= "left join ixuser as us on right('0000000' + us.PNR,7)=right('0000000' + be.pnr,7)" & vbCrLf
		' XId 1 links a user (Id1) to a group (Id2), and XId 4 links a project (Id1) to a group
		' (Id2); together they lead from the user to the projects of their groups.
		strSQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbCrLf
		strSQL &= "inner join ixXTab as grXpr on grXpr.Id2=usXgr.Id2 and grXpr.XId=4" & vbCrLf
		strSQL &= "inner join fmsProject as pr on pr.Id=grXpr.id1" & vbCrLf
		' The first six characters of the project's RKV_KEY must be one of the IDs from the
		' ';'-separated parameter, split by dbo.spSplitString.
		strSQL &= "where left(pr.RKV_KEY,6) in (select PNR from dbo.spSplitString(@liegids,';'))" & vbCrLf
		strSQL &= "order by us.Name"
		Return ds.RunQuery(strSQL,
						   ds.GetNewParameter("@liegids", LiegID))
	End Function

	Public Shared Function GetBearbeiter(ds As TORTERIODataSource, UserID As Integer) As DataTable
		Dim strSQL As String
		' Bearbeiter whose user record has the same Organisation as the given user, with padded
		' PNR matching as in GetBearbeiterForLiegID.
		strSQL = "select bear.PNR, us.Name, us.DSTNRZK as Dienststelle, convert(bit,0) as IsChecked from ATV_Bearbeiter as bear" & vbCrLf
		strSQL &= "left join ixuser as us on right('0000000' + us.PNR,7)=right('0000000' + bear.pnr,7)" & vbCrLf
		strSQL &= "WHERE us.Organisation = (SELECT Organisation FROM ixuser where Id = " & UserID & ")"
		strSQL &= "order by us.Name"
		Return ds.RunQuery(strSQL)
	End Function

	''' <summary>
	''' Lists Bearbeiter limited to the given Liegenschaften. An empty list applies no project
	''' filter and returns all Bearbeiter.
	''' </summary>
	Public Shared Function GetVerwBearbeiter(ds As TORTERIODataSource, LiegIDs As List(Of String)) As DataTable
		Dim strSQL As String
		Dim params As New List(Of System.Data.Common.DbParameter)

		strSQL = "select distinct bear.PNR, us.Name, us.DSTNRZK as Dienststelle from ATV_Bearbeiter as bear" & vbCrLf
		strSQL &= "left join ixuser as us on right('0000000' + us.PNR,7)=right('0000000' + bear.pnr,7)" & vbCrLf
		If LiegIDs.Count > 0 Then
			strSQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbCrLf
			strSQL &= "inner join ixXTab as grXpr on grXpr.Id2=usXgr.Id2 and grXpr.XId=4" & vbCrLf
			strSQL &= "inner join fmsProject as pr on pr.Id=grXpr.id1" & vbCrLf
			Dim liegParams As New List(Of String)
			For i As Integer = 0 To LiegIDs.Count - 1
				liegParams.Add("@liegid_" & i)
				' One parameter per ID (@liegid_0, @liegid_1, ...) builds the IN list; a Nothing
				' entry is sent as an empty string.
				params.Add(ds.GetNewParameter("@liegid_" & i, If(LiegIDs(i), "")))
			Next
			strSQL &= "where left(pr.RKV_KEY,6) in (" & String.Join(",", liegParams) & ")" & vbCrLf
		End If
		strSQL &= "order by us.Name"

		Return ds.RunQuery(strSQL, params.ToArray)
	End Function

	''' <summary>
	''' Lists users who are not yet Bearbeiter, limited to the given Liegenschaften when the list is
	''' not empty; this is the source for AddBearbeiter.
	''' </summary>
	Public Shared Function GetUsersNoBearbeiter(ds As TORTERIODataSource, LiegIDs As List(Of String)) As DataTable
		Dim strSQL As String
		Dim params As New List(Of System.Data.Common.DbParameter)
		strSQL = "SELECT distinct us.PNR, us.Name, us.DSTNRZK as Dienststelle FROM ixuser as us" & vbCrLf
		If LiegIDs.Count > 0 Then
			strSQL &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbCrLf
			strSQL &= "inner join ixXTab as grXpr on grXpr.Id2=usXgr.Id2 and grXpr.XId=4" & vbCrLf
			strSQL &= "inner join fmsProject as pr on pr.Id=grXpr.id1" & vbCrLf
			Dim liegParams As New List(Of String)
			For i As Integer = 0 To LiegIDs.Count - 1
				liegParams.Add("@liegid_" & i)
				params.Add(ds.GetNewParameter("@liegid_" & i, If(LiegIDs(i), "")))
			Next
			strSQL &= "where left(pr.RKV_KEY,6) in (" & String.Join(",", liegParams) & ") AND us.PNR not in (SELECT PNR FROM ATV_Bearbeiter)" & vbCrLf
		Else
			strSQL &= "where us.PNR not in (SELECT PNR FROM ATV_Bearbeiter)" & vbCrLf
		End If

		strSQL &= "order by us.Name"

		Return ds.RunQuery(strSQL, params.ToArray)
	End Function

	Public Shared Sub AddBearbeiter(ds As TORTERIODataSource, PNR As String)
		Dim strSQL As String
		' A Nothing PNR is stored as an empty string.
		strSQL = "INSERT INTO ATV_Bearbeiter (PNR) Values (@pnr)"
		ds.ExcecuteNonQuery(strSQL, ds.GetNewParameter("@pnr", If(PNR, "")))
	End Sub

	Public Shared Sub DeleteBearbeiter(ds As TORTERIODataSource, PNR As String)
		Dim strSQL As String
		' Removes every ATV_Bearbeiter row with this PNR.
		strSQL = "DELETE FROM ATV_Bearbeiter WHERE PNR=@pnr"
		ds.ExcecuteNonQuery(strSQL, ds.GetNewParameter("@pnr", If(PNR, "")))
	End Sub

	Public Shared Function HasTicketDocs(ds As TORTERIODataSource, TicketID As Integer) As Boolean
		Dim strSQL As String = "SELECT COUNT(ID) FROM TORTERIO_DOX.OT_FILE_UPLOAD WHERE TicketID=" & TicketID

		' True when at least one upload row exists for the ticket.
		Return ds.GetValue(strSQL) > 0
	End Function

	''' <summary>
	''' Holt Dokument anhand Dokument-Guids.
	''' </summary>
	''' <param name="ds">Datenbankverbindung.</param>
	''' <param name="guid">Dokument-Guid als String.</param>
	''' <returns>Datatable mit Dokumentendaten.</returns>
	Public Shared Function GetDoc(ds As TORTERIODataSource, guid As String) As DataTable
		Dim strSql As String
		' Matches on the GUID column, which UploadDocument fills with the ticket UID, so several
		' uploads of one ticket can come back as several rows.
		strSql = "SELECT Datei, Filename from TORTERIO_DOX.OT_FILE_UPLOAD WHERE guid = @guid"

		Return ds.RunQuery(strSql, ds.GetNewParameter("@guid", If(guid, "")))
	End Function


	Public Shared Function GetDocs(ds As TORTERIODataSource, TicketID As Integer) As DataTable
		' Document metadata only; the binary Datei column is read by GetDocument and GetDoc.
		Dim strSQL As String = "SELECT ID, TicketID, Bezeichnung, CRDAT, Filename FROM TORTERIO_DOX.OT_FILE_UPLOAD WHERE TicketID=" & TicketID
		Return ds.RunQuery(strSQL)
	End Function

	''' <summary>
	''' Writes the stored file into the temp folder under its stored file name and returns that
	''' path, or Nothing unless exactly one row matches.
	''' </summary>
	Public Shared Function GetDocument(ds As TORTERIODataSource, DocID As Integer) As String
		Dim strSQL As String = "SELECT Datei, Filename FROM TORTERIO_DOX.OT_FILE_UPLOAD WHERE ID=" & DocID
		Dim dt = ds.RunQuery(strSQL)
		If dt.Rows.Count = 1 Then
			Dim dr = dt.Rows(0)

			Dim fPath As String = System.IO.Path.Combine(TORTERIO.Utilites.Info.TempFolder, CStr(dr("Filename")))

			' File.Create overwrites a file of the same name already in the temp folder.
			Dim fs = System.IO.File.Create(fPath)
			' Writes the whole byte array of the Datei column.
			fs.Write(dr("Datei"), 0, CType(dr("Datei"), Byte()).Length)
			fs.Flush()
			fs.Close()

			Return fPath
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function HasTicketAuftrag(ds As TORTERIODataSource, TicketID As Integer) As Boolean
		' True when AT_ID is not NULL, which also covers the lock value 0 set by LockTicket.
		Dim strSQL As String = "SELECT AT_ID FROM TORTERIO_DOX.OT_TICKETS WHERE ID=" & TicketID
		Return Not IsDBNull(ds.GetValue(strSQL))
	End Function

	''' <summary>
	''' Ein Ticket wird gesperrt, wenn ein Benutzer anfängt den Auftrag anzulegen. Die Tabellenänderung passiert aber erst mit dem Status Auftragsanlage!
	''' Die Sperre ist auch nur sehr kurz, da setzt nach dem Abbruch oder nach dem einlesen in den ATV wieder den Wert auf 0, 
	''' so dass es nur zu Mehrfachzugriffssituationen kommen kann. Einer beginnt mit der Auftragsbearbeitung und ein anderer
	''' der parallel auf das Ticket zugreift. Da dieser aber auch ein offenes Auftrags-TAB sieht,
	''' wird er den gleichen Auftrag auch lesen und erst mit zu einem Zeitpunkt beabreiten, wo er 
	''' den ersten nicht stört. Nach dem Abspeichern z.B. oder bei Wechsel auf einen anderen Status.
	''' </summary>
	''' <param name="ds"></param>
	''' <param name="TicketID"></param>
	''' <remarks></remarks>
	Public Shared Sub LockTicket(ds As TORTERIODataSource, TicketID As Integer)
		Dim strSQL As String
		' Marks the ticket as locked by setting AT_ID to 0. HasTicketAuftrag then reports true,
		' and GetTickets with a type filter hides the ticket until UnlockTicket clears it.
		strSQL = "UPDATE OT_TICKETS SET AT_ID=0 WHERE ID=" & TicketID
		ds.ExcecuteNonQuery(strSQL)
	End Sub

	Public Shared Sub UnlockTicket(ds As TORTERIODataSource, TicketID As Integer)
		Dim strSQL As String
		' Sets AT_ID to NULL whatever it held, so on a ticket already linked to an order it
		' removes that link too.
		strSQL = "UPDATE OT_TICKETS SET AT_ID=NULL WHERE ID=" & TicketID
		ds.ExcecuteNonQuery(strSQL)
	End Sub

	Public Shared Function GetTypeEdit(ds As TORTERIODataSource, TypeId As Guid) As String
		' Returns the stored edit content for the type; when GetValue yields Nothing, the result
		' is Nothing.
		Return CType(ds.GetValue("SELECT Content FROM TORTERIO_DOX.TYPE_EDITS WHERE TYPE_UID='" & TypeId.ToString & "'"), String)
	End Function

	''' <summary>
	''' Builds a Ticket XML element prefilled with the user's personnel, contact and workplace data;
	''' it stays empty when the user has no row.
	''' </summary>
	Public Shared Function GetInitTicket(ds As TORTERIODataSource, UID As Integer) As XElement
		Dim res As New XElement("Ticket")
		Dim dt = GetInitTicket_Internal(ds, UID)
		If dt.Rows.Count > 0 Then
			Dim dr = dt.Rows(0)
			res.SetElementValue("pnr", If(IsDBNull(dr("PNR")), "", dr("PNR").ToString.Trim))
			res.SetElementValue("oekurz", If(IsDBNull(dr("DSTNRZK")), "", dr("DSTNRZK").ToString.Trim))
			res.SetElementValue("person", If(IsDBNull(dr("IDENT")), "", dr("IDENT").ToString.Trim))
			res.SetElementValue("email", If(IsDBNull(dr("Email")), "", dr("Email").ToString.Trim))
			' The phone is HauptNrBez, followed by " - " and Klappe when Klappe is set, for
			' example "X" and "12" give "X - 12".
			res.SetElementValue("tel", If(IsDBNull(dr("HauptNrBez")), "", dr("HauptNrBez") & IIf(Not IsDBNull(dr("Klappe")) AndAlso Not dr("Klappe") = "", " - " & dr("Klappe"), "")))
			' LiegID is the first 6 characters of RKV_ID, and ObjID the first 10 when RKV_ID is
			' long enough; otherwise both are empty.
			res.SetElementValue("LiegID", If(Not IsDBNull(dr("RKV_ID")) AndAlso dr("RKV_ID").ToString.Length >= 6, Left(dr("RKV_ID"), 6), ""))
			res.SetElementValue("ObjID", If(Not IsDBNull(dr("RKV_ID")) AndAlso dr("RKV_ID").ToString.Length >= 10, Left(dr("RKV_ID"), 10), ""))
		End If
		Return res
	End Function

	''' <summary>
	''' Returns a detached row of a new table with the same prefill as GetInitTicket plus mobile
	''' phone, room and display names. With no data, every field stays DBNull. GetTicketMask sends
	''' it as the data of a new ticket.
	''' </summary>
	Public Shared Function GetInitTicketRow(ds As TORTERIODataSource, UID As Integer) As DataRow
		Dim dt = GetInitTicket_Internal(ds, UID)

		Dim tRes As New DataTable
		tRes.Columns.Add("pnr", GetType(String))
		tRes.Columns.Add("oekurz", GetType(String))
		tRes.Columns.Add("person", GetType(String))
		tRes.Columns.Add("email", GetType(String))
		tRes.Columns.Add("tel", GetType(String))
		tRes.Columns.Add("telhandy", GetType(String))
		tRes.Columns.Add("LiegID", GetType(String))
		tRes.Columns.Add("ObjID", GetType(String))
		tRes.Columns.Add("raum", GetType(String))

		tRes.Columns.Add("Liegenschaft", GetType(String))
		tRes.Columns.Add("Objekt", GetType(String))
		tRes.Columns.Add("Raumperson", GetType(String))

		Dim dRow As DataRow = tRes.NewRow
		If dt.Rows.Count > 0 Then
			Dim dr = dt.Rows(0)
			dRow("pnr") = If(IsDBNull(dr("PNR")), "", dr("PNR").ToString.Trim)
			dRow("oekurz") = If(IsDBNull(dr("DSTNRZK")), "", dr("DSTNRZK").ToString.Trim)
			dRow("person") = If(IsDBNull(dr("IDENT")), "", dr("IDENT").ToString.Trim)
			dRow("email") = If(IsDBNull(dr("Email")), "", dr("Email").ToString.Trim)
			dRow("tel") = If(IsDBNull(dr("HauptNrBez")), "", dr("HauptNrBez") & IIf(Not IsDBNull(dr("Klappe")) AndAlso Not dr("Klappe") = "", " - " & dr("Klappe"), ""))
			dRow("telhandy") = If(IsDBNull(dr("Handy")), "", dr("Handy").ToString.Trim)
			dRow("LiegID") = If(Not IsDBNull(dr("RKV_ID")) AndAlso dr("RKV_ID").ToString.Length >= 6, Left(dr("RKV_ID"), 6), "")
			dRow("ObjID") = If(Not IsDBNull(dr("RKV_ID")) AndAlso dr("RKV_ID").ToString.Length >= 10, Left(dr("RKV_ID"), 10), "")

			' raum keeps the full RKV_ID, unlike LiegID and ObjID, which are cut to 6 and 10
			' characters.
			dRow("raum") = If(IsDBNull(dr("RKV_ID")), "", dr("RKV_ID"))

			dRow("Liegenschaft") = If(IsDBNull(dr("Liegenschaft")), "", dr("Liegenschaft").ToString.Trim)
			dRow("Objekt") = If(IsDBNull(dr("Objekt")), "", dr("Objekt").ToString.Trim)
			dRow("Raumperson") = If(IsDBNull(dr("RAUMPerson")), "", dr("RAUMPerson").ToString.Trim)
		End If

		Return dRow
	End Function

	Private Shared Function GetInitTicket_Internal(ds As TORTERIODataSource, UID As Integer) As DataTable
		Dim strSQL As String

		' Reads personnel and workplace data for one user ID. Several rows are possible despite
		' DISTINCT, and both callers take only the first.
		strSQL = "SELECT DISTINCT pers.ident AS IDENT, belegpers.RAUMNR, left(belegpers.rkv_id, 6) AS liegid, belegpersraum.RKV_ID, substring(belegpers.rkv_id, 8, 3) AS [objid] " & vbCrLf
		strSQL &= " , ixuser.PNR, CASE WHEN tel.Email <> ''THEN tel.Email ELSE ixuser.Email END AS Email, tel.HauptNrBez, tel.Handy, tel.Klappe, pers.DSTNRZK, belegpers.VERSION_ID, " & vbCrLf
		strSQL &= "obj.BEZ as [Objekt], lieg.Wirtschaftskoerper as [Liegenschaft], case when raum.TUERSNR<>'' then raum.TUERSNR else case when raum.RAUMBUCHNUMMER<>'' then raum.RAUMBUCHNUMMER else raum.RKV_ID end end + ' - ' + raum.NUTZUNG  as [RAUMPerson]" & vbCrLf

		strSQL &= " FROM ixUser ixuser " & vbCrLf
		' Only the workplace entry of the version with Bestand 1 and BER_ID 2 for its object, and
		' with APFREI 0, is joined.
		strSQL &= " LEFT JOIN T_FM_BELEGPERS belegpers ON ixuser.PNR = belegpers.PNR AND belegpers.VERSION_ID = ( " & vbCrLf
		strSQL &= " SELECT id FROM T_FM_VERSION vers WHERE vers.Bestand = 1 AND vers.BER_ID = 2 AND vers.RKV_ID = left(belegpers.RKV_ID, 10)) AND belegpers.APFREI = 0 " & vbCrLf
		strSQL &= " LEFT JOIN T_FM_BELEGPERS_RAUM belegpersraum ON belegpers.RAUMNR = belegpersraum.RAUMNR AND belegpers.RKV_ID = left(belegpersraum.RKV_ID, 10) " & vbCrLf
		strSQL &= " LEFT JOIN T_FMS_Person pers ON belegpers.PNR = pers.PNR " & vbCrLf
		' The phone directory ID is padded to seven characters and compared with the padded PNR,
		' like the PNR joins elsewhere in this class.
		strSQL &= " LEFT JOIN T_telvz_vwMitarbeiterErw AS tel ON Right('0000000' + convert(VARCHAR, tel.id), 7) = right('0000000' + ixuser.pnr, 7) " & vbCrLf
		strSQL &= " LEFT JOIN QRR_RAUM as raum on raum.RKV_ID = belegpersraum.RKV_ID" & vbCrLf
		strSQL &= " LEFT JOIN T_LIEGENSCHAFT as lieg on lieg.LIEGID = left(belegpers.rkv_id, 6)" & vbCrLf
		' LIEGID, a '-' and OBJID together form the ten-character object key, which is compared
		' with the start of the workplace's RKV_ID.
		strSQL &= " LEFT JOIN T_OBJEKT as obj on CONCAT(obj.LIEGID,'-',obj.OBJID) = left(belegpers.rkv_id, 10)" & vbCrLf
		strSQL &= " where ixuser.Id =" & UID & vbCrLf

		Return ds.RunQuery(strSQL)
	End Function

	''' <summary>
	''' Trägt einen neuen Eintrag in der Ticketing Datenbanktabelle ein.
	''' </summary>
	''' <param name="ds">Datenbankverbindung</param>
	''' <param name="security">Security Provider.</param>
	''' <param name="Ticket">Textuelle Ticketbeschreibung</param>
	''' <param name="TypeId">TicketTyp GUID</param>
	''' <param name="UID">Benutzer ID (kommt im Client von: security.CurrentUser.ID)</param>
	''' <returns>Die ID des neu eingetragenen Tickets</returns>
	Public Shared Function InsertTicket(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, Ticket As String, TypeId As Guid, UID As Integer) As Integer

		' Inserts a new ticket with status Neu and returns its ID. The new GUID is created first,
		' because it is the only handle for reading the ID back after the INSERT.
		Dim ticketGuid As Guid = Guid.NewGuid()
		' Editable is written as the text 'False', and creator and changer are both the given UID.
		Dim strSQL As String = "INSERT INTO TORTERIO_DOX.OT_TICKETS (TYPE_UID,Ticket,Status,Editable,CRUID,CRDAT,CHUID,CHDAT,GUID,GroupID) VALUES (@typeuid,@ticket,'Neu','False',@uid,GETDATE(),@uid,GETDATE(),@guid,@groupid)"

		Dim params As New List(Of System.Data.Common.DbParameter)
		params.Add(ds.GetNewParameter("@typeuid", TypeId))
		params.Add(ds.GetNewParameter("@ticket", Ticket))
		params.Add(ds.GetNewParameter("@uid", UID))
		params.Add(ds.GetNewParameter("@guid", ticketGuid.ToString))

		Dim tTicketGruppe As Integer = 0

		'ggf TicketGruppe ermitteln
		Dim tgrouplevel As Dictionary(Of Integer, Secure.Interface.ISecurityPolicy) = security.GetSecurityPolicies(TicketingProvidedName)
		' Takes the group of the first policy with group level 150, the same rule
		' GetTicketingGroup applies; 0 means no such policy.
		If tgrouplevel.Count > 0 Then
			For Each secPol As Secure.Interface.ISecurityPolicy In tgrouplevel.Values
				If secPol.GroupLevel = 150 Then
					tTicketGruppe = secPol.Group.GID
					Exit For
				End If
			Next
		End If

		' Without a ticket group, GroupID is stored as NULL instead of 0.
		params.Add(ds.GetNewParameter("@groupid", If(tTicketGruppe > 0, CObj(tTicketGruppe), DBNull.Value)))

		ds.ExcecuteNonQuery(strSQL, params.ToArray)

		' Reads the new ID back by GUID; the Object is converted to Integer on return.
		Dim id = ds.GetValue("SELECT ID FROM TORTERIO_DOX.OT_TICKETS WHERE GUID='" & ticketGuid.ToString & "'")
		Return id
	End Function

	''' <summary>
	''' Fügt alle Dokumente aus dem Ticket in den ATV ein.
	''' </summary>
	''' <param name="ds">Datenbankverbindung</param>
	''' <param name="TicketID">Die ID des Tickets</param>
	''' <param name="AuftragID">Die ID des Auftrags aus dem ATV</param>
	''' <returns>Liste mit Dokument IDs, die von der Funktion erzeugt wurden.</returns>
	Public Shared Function AddDocsToAuftrag(ds As TORTERIODataSource, TicketID As Integer, AuftragID As Integer) As IEnumerable(Of Integer)

		' Copies each upload of the ticket into the document store, keyed by the order's
		' Auftragsnummer, and returns the new document IDs in upload order.
		Dim strSQL As String = "SELECT * FROM TORTERIO_DOX.OT_FILE_UPLOAD WHERE TicketID=" & TicketID
		Dim dtDocuments As DataTable = ds.RunQuery(strSQL)
		' The key is the Auftragsnummer of the given ATV order, read once for all documents.
		Dim NummerIntern As String = ds.GetValue("SELECT Auftragsnummer FROM ATV_Auftrag WHERE ID=" & AuftragID).ToString

		Dim tRes As New List(Of Integer)

		For Each rowDoc As DataRow In dtDocuments.Rows

			Dim doc As New Documents.Document
			doc.Data = rowDoc("Datei")
			doc.DataType = Documents.DocumentHelper.DocumentDataType.Database
			doc.BinaryFormat = Documents.DocumentHelper.DocumentBinaryFormat.Uncompressed
			doc.Category = 2001
			doc.Word = 1
			doc.Key = NummerIntern
			doc.KeyType = Documents.DocumentHelper.DocumentKeyType.RKV
			doc.SourceFile = CStr(rowDoc("Filename"))
			doc.DestFile = CStr(rowDoc("Filename"))
			' An empty Bezeichnung is replaced by the file name, so each document gets a title.
			doc.Bezeichnung = CStr(If(rowDoc("Bezeichnung").ToString = String.Empty, rowDoc("Filename"), rowDoc("Bezeichnung")))
			doc.Kurzinfo = ""
			doc.Aktenzeichnung = ""
			' Keywords are copied only when the upload table has that column and the value is not
			' NULL.
			If dtDocuments.Columns.Contains("Schlagwoerter") AndAlso Not IsDBNull(rowDoc("Schlagwoerter")) Then doc.Schlagwoerter = rowDoc("Schlagwoerter").ToString

			' Collects the ID returned by FMDocuments.InsertDocument for each document.
			tRes.Add(FMDocuments.InsertDocument(ds, doc, 0, Nothing))

		Next

		Return tRes

	End Function

	Public Shared Sub SaveTicketFilter(ds As TORTERIODataSource, TicketType As String, UserID As Integer, StatusFilter As String, ATVStatusFilter As String)
		' Deletes and then inserts, so each type and user keeps exactly one filter row and
		' repeated saves replace it.
		ds.ExcecuteNonQuery("DELETE FROM TORTERIO_DOX.OT_TICKET_FILTER WHERE TYPE_UID = @type and UserId = @uid",
			ds.GetNewParameter("@type", TicketType), ds.GetNewParameter("@uid", UserID))

		ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.OT_TICKET_FILTER (TYPE_UID,UserId,StatusFilter,AuftragsstatusFilter) VALUES (@type,@uid,@filter,@atvfilter)",
			ds.GetNewParameter("@type", TicketType), ds.GetNewParameter("@uid", UserID),
			ds.GetNewParameter("@filter", StatusFilter), ds.GetNewParameter("@atvfilter", ATVStatusFilter))
	End Sub

	''' <summary>
	''' First filter row for the type and user, or Nothing when none has been saved.
	''' </summary>
	Public Shared Function LoadTicketFilter(ds As TORTERIODataSource, TicketType As String, UserID As Integer) As DataRow
		Dim dt As DataTable = ds.RunQuery("SELECT * FROM TORTERIO_DOX.OT_TICKET_FILTER WHERE TYPE_UID = @type and UserId = @uid",
			ds.GetNewParameter("@type", TicketType), ds.GetNewParameter("@uid", UserID))

		If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	Public Shared Sub UpdateTicketStatus(ds As TORTERIODataSource, TicketType As String, HID As String, Status As String)
		' Updates every ticket of the type that has this HID, not just one.
		Dim strSQL As String = "UPDATE TORTERIO_DOX.OT_TICKETS SET Status=@stat where HID=@hid AND TYPE_UID=@tuid"
		ds.ExcecuteNonQuery(strSQL,
			ds.GetNewParameter("@stat", Status),
			ds.GetNewParameter("@hid", HID),
			ds.GetNewParameter("@tuid", TicketType)
		)
	End Sub

	''' <summary>
	''' Rates the fire-protection state of an object as a number from 0 to 6. 6 means all fields,
	''' firefighting fields and costs are filled; 5 means fields and firefighting; 4 fields only; 3
	''' firefighting only; 2 a ticket with neither. 1 means no ticket but BS_Augenmerk true in
	''' T_Brandschutz, and 0 covers every other case.
	''' </summary>
	Public Shared Function GetBrandschutzTicketStatus(ds As TORTERIODataSource, typeuid As Guid, rkvid As String) As Integer
		Dim brandschutzFelder As New List(Of String) From {"BS_Gebaudeklasse", "BS_FassadeWaermeDaemmung", "BS_FassadeBrennbar", "BS_Brandriegel", "BS_HauptstiegenhausOIB", "BS_HauptstiegenhausTabelle", "BS_Stiegenhaus_KellerAbgetrennt", "BS_Stiegenhaus_GaengeAbgetrennt", "BS_StiegenhausnurGaenge", "BS_AlternativeFluchtwege", "BS_Fluchtwegbeleuchtung", "BS_RAodBelueftungSTGH", "BS_BMAvorhanden", "BS_BMAVollschutz", "BS_BMAUeberwachung", "BS_InterneAlarmierung", "BS_BaulicheMassnahme", "BS_BaulicheMassnahmeGroesse"}
		Dim feuerwehrFelder As New List(Of String) From {"BS_FWZufahrt", "BS_HubrettungsgeraetMoeglich", "BS_Loeschwasserversorgung", "BS_ErsteLoeschhilfe", "BS_TrockeneSteigleitung"}
		' The newest ticket of that type whose ObjID matches comes first, and only that one is
		' rated.
		Dim tickets As DataTable = GetTicketByRKVID(ds, typeuid, rkvid)
		If tickets IsNot Nothing AndAlso tickets.Rows.Count > 0 AndAlso Not IsDBNull(tickets.Rows(0)("Ticket")) Then
			Dim ticketText As Object = If(IsDBNull(tickets.Rows(0)("Ticket")), "", tickets.Rows(0)("Ticket"))
			Try
				Dim ticketXml As XElement = XElement.Parse(CStr(ticketText))
				' Each group counts only when every listed element is present as a direct child
				' with non-blank text.
				Dim hasBrandschutz As Boolean = SearchXElementForAll(ticketXml, brandschutzFelder)
				Dim hasFeuerwehr As Boolean = SearchXElementForAll(ticketXml, feuerwehrFelder)
				Dim hasKosten As Boolean = SearchXElementForAll(ticketXml, New List(Of String) From {"BS_BaulicheMassnahmeKosten"})
				' Costs matter only together with both groups; costs alone or with one group do
				' not change the result.
				If hasBrandschutz AndAlso hasFeuerwehr AndAlso hasKosten Then
					Return 6
				End If
				If hasBrandschutz AndAlso hasFeuerwehr Then
					Return 5
				End If
				If hasBrandschutz Then
					Return 4
				End If
				If hasFeuerwehr Then
					Return 3
				End If
				Return 2
			Catch ex As Exception
			End Try
		Else
			' Expects rkvid in the form LLLLLL-OOO; anything that does not split into exactly two
			' parts at '-' returns 0.
			Dim rkvParts As String() = rkvid.Split("-"c)
			If rkvParts.Length = 2 Then
				Dim strSQL As String = "Select * from [dbo].[T_Brandschutz] where LIEGID = @liegid and Objekt_ID = @objid"
				Dim params As New List(Of System.Data.Common.DbParameter)
				params.Add(ds.GetNewParameter("@liegid", rkvParts(0)))
				params.Add(ds.GetNewParameter("@objid", rkvParts(1)))
				Dim brandschutz As DataTable = ds.RunQuery(strSQL, params.ToArray)
				If brandschutz IsNot Nothing AndAlso brandschutz.Rows.Count > 0 AndAlso brandschutz.Rows(0) IsNot Nothing AndAlso brandschutz.Columns.Contains("BS_Augenmerk") Then
					If Not IsDBNull(brandschutz.Rows(0)("BS_Augenmerk")) Then
						Dim augenmerk As Boolean
						' BS_Augenmerk must read as "True" in text form; other values, or text
						' that does not parse, lead to 0.
						If Boolean.TryParse(CStr(brandschutz.Rows(0)("BS_Augenmerk")), augenmerk) AndAlso augenmerk Then
							Return 1
						End If
					End If
				End If
			End If
		End If
		Return 0
	End Function

	''' <summary>
	''' True only when every name has a direct child element with non-blank text; for a repeated
	''' name only the first element counts. An empty name list gives true.
	''' </summary>
	Private Shared Function SearchXElementForAll(element As XElement, values As List(Of String)) As Boolean
		For Each value In values
			Dim found As IEnumerable(Of XElement) = element.Elements().Where(Function(tElement) tElement.Name.LocalName = value)
			If Not (found IsNot Nothing AndAlso found.Count > 0) OrElse String.IsNullOrWhiteSpace(found.ElementAtOrDefault(0).Value) Then
				Return False
			End If
		Next
		Return True
	End Function

	Public Shared Function GetTicketByRKVID(ds As TORTERIODataSource, typeuid As Guid, rkvid As String) As DataTable
		' Compares the ObjID element of the Ticket XML through dbo.GetXmlValue, newest tickets
		' first.
		Dim strSQL As String = "Select * from TORTERIO_DOX.OT_TICKETS where TYPE_UID=@typeuid AND dbo.GetXmlValue(Ticket,'ObjID') =@obj order by CRDAT desc"
		Dim params As New List(Of System.Data.Common.DbParameter)
		params.Add(ds.GetNewParameter("@typeuid", typeuid))
		params.Add(ds.GetNewParameter("@obj", rkvid))
		Return ds.RunQuery(strSQL, params.ToArray)
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated)>
	Public Shared Function GetWebConfigState(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Dictionary(Of String, Boolean)
		Dim result As New Dictionary(Of String, Boolean)
		result.Add("RKVView_KostenstelleTuerSchState", FMWebLayer.GetWebConfigBoolean(ds, "RKVView_KostenstelleTuerSchState", False))
		result.Add("Baudoku_Eigenschaften", FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_Eigenschaften", False))
		result.Add("RKVView_ShowAdditionalFields", FMWebLayer.GetWebConfigBoolean(ds, "RKVView_ShowAdditionalFields", False))
		result.Add("Ticketing_KostenstelleAusblenden", FMWebLayer.GetWebConfigBoolean(ds, "Ticketing_KostenstelleAusblenden", False))
		result.Add("PersonalRaumZuweisung_ObjectGesamtAusschliessen", FMWebLayer.GetWebConfigBoolean(ds, "PersonalRaumZuweisung_ObjectGesamtAusschliessen", False))
		Return result
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated)>
	Public Shared Function GetTicketTypes(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As DataTable
		Dim dt As DataTable = GetTicketTypes(ds, security.CurrentUser.ID, False)
		Dim isAnonymous As Boolean = FMWebLayer.IsUserAnonymous(security)
		Dim infoText As String = FMWebLayer.GetWebConfigProperty(ds, "Ticketing_IndexInfoText", "")

		' With a Nothing table or no rows the comparison yields Nothing, which If treats as false,
		' so the table is returned unchanged.
		If dt?.Rows?.Count > 0 Then
			Dim removeRows As New List(Of DataRow)
			dt.Columns.Add("ShowList", GetType(Boolean))
			dt.Columns.Add("IsVBHTML", GetType(Boolean))
			dt.Columns.Add("ExternalLink", GetType(String))
			dt.Columns.Add("NeuButtonLabelKey", GetType(String))
			dt.Columns.Add("Untertitel", GetType(String))
			dt.Columns.Add("ShowInRoomTickets", GetType(Boolean))
			dt.Columns.Add("InfoText", GetType(String))

			For Each row As DataRow In dt.Rows
				Dim appspaceUid As Guid = If(row("APPSPACE_UID") Is Nothing, New Guid, row("APPSPACE_UID"))
				' Rows of these three fixed appspaces are always hidden from the web list.
				If appspaceUid = New Guid("CC3412EC-BDCC-4EF9-B567-124B18780D0C") OrElse appspaceUid = New Guid("12D83797-123B-4431-A565-F6B723CAEF05") OrElse appspaceUid = New Guid("B5AB1BD7-3D3B-435A-AB4E-D2443A699FB0") Then
					removeRows.Add(row)
				Else
					Dim typeUid As New Guid(row("TYPE_UID").ToString)
					' One mask lookup and several settings lookups are made per type row.
					Dim hasMask As Boolean = FMWebLayer.GetMaskForTicketType(ds, typeUid) IsNot Nothing
					Dim isVbhtml As Boolean = Not String.IsNullOrWhiteSpace(TicketSettings.GetString(ds, typeUid, TicketSettings.VBHTML, ""))
					Dim externalLink As String = TicketSettings.GetString(ds, typeUid, TicketSettings.RedirectURL, "")
					Dim showInRoomTickets As Boolean = TicketSettings.GetBool(ds, typeUid, TicketSettings.ShowInRoomTickets, False)
					' A type is kept only when it has a mask or a redirect URL; otherwise it
					' cannot be opened and its row is removed.
					If hasMask OrElse Not String.IsNullOrWhiteSpace(externalLink) Then
						Dim neuButtonLabelKey As String = TicketSettings.GetString(ds, typeUid, TicketSettings.NeuButtonLabelKey, "")
						Dim singleButton As Boolean = TicketSettings.GetBool(ds, typeUid, TicketSettings.TicketSingleButton, False)
						Dim untertitel As String = TicketSettings.GetString(ds, typeUid, TicketSettings.TicketIndexUntertitel, "")
						' The list button is shown unless the type is set to a single button or
						' the user is anonymous.
						row("ShowList") = Not singleButton AndAlso Not isAnonymous
						' A VBHTML setting applies only when no mask exists; with a mask the flag
						' stays false.
						row("IsVBHTML") = Not hasMask AndAlso isVbhtml
						row("ExternalLink") = externalLink
						row("NeuButtonLabelKey") = neuButtonLabelKey
						row("Untertitel") = untertitel
						row("ShowInRoomTickets") = showInRoomTickets
						row("InfoText") = infoText
					Else
						removeRows.Add(row)
					End If
				End If
			Next

			' Rows are removed after the loop, because removing them while iterating dt.Rows would
			' break the enumeration.
			For Each row In removeRows
				dt.Rows.Remove(row)
			Next
			dt.AcceptChanges()
		End If

		Return dt
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated)>
	Public Shared Function SaveTicketFiltersWeb(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, typeUid As String, status As List(Of String), atvStatus As List(Of Integer)) As Object
		Dim bereichId As Integer = GetTicketBereich(ds, typeUid)
		Dim filters As DataTable = LoadTicketFilter(ds, security.CurrentUser.ID, bereichId, True)
		' Wrapping in ';' allows exact lookups: {10,20} gives ";10;20;", so ";1;" does not match
		' ";10;". An empty list gives ";;".
		Dim atvStatusString As String = ";" & String.Join(";", atvStatus) & ";"
		Dim statusString As String = ";" & String.Join(";", status) & ";"

		If filters?.Rows.Count > 0 Then
			For Each filter As DataRow In filters.Rows
				' A previously checked value that is no longer selected is saved again as
				' unchecked.
				If filter("Column") = "TicketStatusNum" AndAlso filter("Checked") = True AndAlso Not atvStatusString.Contains(";" & filter("Value") & ";") Then
					FMAuftragsverwaltung.SaveFilter(ds, "TicketStatusNum", security.CurrentUser.ID, CStr(filter("Value")), False, bereichId, True)
				End If
				If filter("Column") = "AUFTRAGSSTATUS" AndAlso filter("Checked") = True AndAlso Not statusString.Contains(";" & filter("Value") & ";") Then
					FMAuftragsverwaltung.SaveFilter(ds, "AUFTRAGSSTATUS", security.CurrentUser.ID, CStr(filter("Value")), False, bereichId, True)
				End If
			Next
		End If

		' Every selected value is saved as checked, whether or not it was stored before.
		For Each atv In atvStatus
			FMAuftragsverwaltung.SaveFilter(ds, "TicketStatusNum", security.CurrentUser.ID, CStr(atv), True, bereichId, True)
		Next

		For Each state In status
			FMAuftragsverwaltung.SaveFilter(ds, "AUFTRAGSSTATUS", security.CurrentUser.ID, state, True, bereichId, True)
		Next

		Return Nothing
	End Function

	''' <summary>
	''' Looks up the web or desktop filter rows in four steps: the user and Bereich, user 0 and the
	''' Bereich, the user without a Bereich, and finally user 0 without a Bereich. The last result
	''' is returned even when empty.
	''' </summary>
	Public Shared Function LoadTicketFilter(ds As TORTERIODataSource, UserID As Integer, BereichID As Integer, IsWeb As Boolean) As DataTable
		Dim strSQL As String = "SELECT * FROM ATV_Filter WHERE UserID = @uid and BereichID = @bid AND IsWeb = @isWeb"
		Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@uid", UserID), ds.GetNewParameter("@bid", BereichID), ds.GetNewParameter("@isWeb", IsWeb))
		If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
			Return dt
		End If

		dt = ds.RunQuery(strSQL, ds.GetNewParameter("@uid", 0), ds.GetNewParameter("@bid", BereichID), ds.GetNewParameter("@isWeb", IsWeb))
		If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
			Return dt
		End If

		strSQL = "SELECT * FROM ATV_Filter WHERE UserID = @uid and BereichID is NULL AND IsWeb = @isWeb"
		dt = ds.RunQuery(strSQL, ds.GetNewParameter("@uid", UserID), ds.GetNewParameter("@isWeb", IsWeb))
		If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
			Return dt
		End If

		Return ds.RunQuery(strSQL, ds.GetNewParameter("@uid", 0), ds.GetNewParameter("@isWeb", IsWeb))
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetTicketsWeb(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid, filterDates As Boolean, dateFrom As Date?, dateTo As Date?, statusFilter As List(Of String), atvstatusFilter As List(Of Integer), limitTop1000 As Boolean) As Object
		Return GetTicketsWithRechte(ds, security, type, filterDates, dateFrom, dateTo, statusFilter, atvstatusFilter, True, limitTop1000)
	End Function

	''' <summary>
	''' Builds the ticket list the user may see, with the XML fields as columns, PNRs turned into
	''' names, configured converters applied and an optional device name column added.
	''' </summary>
	Public Shared Function GetTicketsWithRechte(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid, filterDates As Boolean, dateFrom As Date?, dateTo As Date?, statusFilter As List(Of String), atvstatusFilter As List(Of Integer), Optional fromWeb As Boolean = False, Optional limitTop1000 As Boolean = False) As Object
		Dim result As New DataTable
		Dim tickets As DataTable = Nothing
		' The web path checks against the ticketing provider and the desktop path against the
		' ticket administration provider.
		Dim secPol As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicy(If(fromWeb, TicketingProvidedName, ProvidedName))
		Dim ignoreRechte As Boolean = TicketSettings.GetBool(ds, type, TicketSettings.IgnoreRechte, False)
		Dim ticketGroup As Integer = GetTicketingGroup(security)
		Dim excludeCols As New HashSet(Of String)
		Dim queryCount As Integer = 1

		If filterDates Then
			' Without date filtering both dates are passed as Nothing, so the query ignores any
			' dates the caller sent.
			tickets = GetTicketsQuery_WithStatusFilter(ds, type, dateFrom, dateTo, statusFilter, atvstatusFilter, limitTop1000, queryCount)
		Else
			tickets = GetTicketsQuery_WithStatusFilter(ds, type, Nothing, Nothing, statusFilter, atvstatusFilter, limitTop1000, queryCount)
		End If

		For Each col As DataColumn In tickets.Columns
			' Every column except the raw Ticket XML is copied, and its name is marked so
			' TicketExpandTable takes that value from the database row instead of the XML.
			If col.ColumnName.ToLower <> "ticket" Then
				result.Columns.Add(col.ColumnName, col.DataType)
				excludeCols.Add(col.ColumnName)
			End If
		Next

		For Each row As DataRow In tickets.Rows
			' With Ticket_Ignore_Rechte set for the type, every row is listed; otherwise
			' IsAllowedTicket decides per row.
			If ignoreRechte OrElse IsAllowedTicket(security, secPol, row, ticketGroup, If(fromWeb, TicketingProvidedName, ProvidedName)) Then
				Dim expandedRow As DataRow = TicketExpandTable(row, result, excludeCols)
				' Rows whose XML cannot be parsed come back as Nothing and are skipped.
				If expandedRow IsNot Nothing Then result.Rows.Add(expandedRow)
			End If
		Next

		' Added after all rows exist, so every row gets these name columns.
		result.Columns.Add("ATV_Auftraggeber_NAMES", GetType(String))
		result.Columns.Add("ATV_Bearbeiter_NAMES", GetType(String))
		result.Columns.Add("ATV_Ausfuehrende_NAMES", GetType(String))

		Dim nameConverter As New PNRNameConverter(ds)
		Dim columns As Dictionary(Of String, TicketColumn) = GetTicketColumnsProperties(ds, type, security)
		Dim convertColumns As New Dictionary(Of String, TicketColumn)

		' Only the four known converter names, compared case-insensitively, are used; other names
		' are ignored.
		For Each column In columns.Values
			If column.Converter <> String.Empty Then
				Select Case column.Converter.ToLower
					Case "PNRNameConverter".ToLower
						column.ConverterInstance = New PNRNameConverter(ds)
						convertColumns.Add(column.FieldName, column)
					Case "PrioritaetConverter".ToLower
						column.ConverterInstance = New PrioritaetConverter With {.Ds = ds}
						convertColumns.Add(column.FieldName, column)
					Case "BooleanToTextConverter".ToLower
						column.ConverterInstance = New BooleanToTextConverter With {.Ds = ds}
						convertColumns.Add(column.FieldName, column)
					Case "HIDToFullnameConverter".ToLower
						column.ConverterInstance = New HIDToFullnameConverter With {.Ds = ds}
						convertColumns.Add(column.FieldName, column)
				End Select
			End If
		Next

		For Each row As DataRow In result.Rows
			If Not row.RowState = DataRowState.Deleted Then
				row("ATV_Auftraggeber_NAMES") = nameConverter.Convert(row("ATV_Auftraggeber").ToString, Nothing, Nothing, Nothing)
				row("ATV_Bearbeiter_NAMES") = nameConverter.Convert(row("ATV_Bearbeiter").ToString, Nothing, Nothing, Nothing)
				row("ATV_Ausfuehrende_NAMES") = nameConverter.Convert(row("ATV_Ausfuehrende").ToString, Nothing, Nothing, Nothing)
			End If

			For Each column In convertColumns.Values
				If row.Table.Columns.Contains(column.FieldName) Then
					' The converted value replaces the column's original content in the result.
					row(column.FieldName) = column.ConverterInstance.Convert(row(column.FieldName).ToString, Nothing, Nothing, Nothing)
				End If
			Next
		Next

		' When a ticket XML has a geraet element, the HID is translated into the device's display
		' name from GetPrivateElektrogeraete.
		If result.Columns.Contains("geraet") Then
			Dim geraete As DataTable = GetPrivateElektrogeraete(ds, security, type)
			Dim geraetNames As New Dictionary(Of String, String)
			If geraete?.Rows?.Count > 0 Then
				For Each geraet In geraete.Rows
					' The first name seen for each HID is kept; later duplicates are ignored.
					If Not geraetNames.ContainsKey(CStr(geraet("HID"))) Then
						geraetNames.Add(CStr(geraet("HID")), CStr(geraet("FullName")))
					End If
				Next
			End If

			result.Columns.Add("geraet_name", GetType(String))
			For Each row As DataRow In result.Rows
				If Not row.RowState = DataRowState.Deleted Then
					' Rows without a known HID leave geraet_name empty.
					If Not IsDBNull(row("geraet")) AndAlso geraetNames.ContainsKey(CStr(row("geraet"))) Then
						row("geraet_name") = geraetNames(CStr(row("geraet")))
					End If
				End If
			Next
		End If

		' AcceptChanges marks all added and changed rows Unchanged before they are returned.
		result.AcceptChanges()
		Return result
	End Function

	Public Shared Function GetTypeInfo(ds As TORTERIODataSource, typeUID As Guid) As DataRow
		' First TYPES row for the GUID, or Nothing.
		Dim strSQL As String = "SELECT * FROM [TORTERIO_DOX].[TYPES] where TYPE_UID = @typeUID" & vbCrLf
		Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@typeUID", typeUID))
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetListTypeInfo(ds As TORTERIODataSource, <WebApiBase.SecurableTypeUID> type As Guid, oldStatusFilter As String, oldAuftragFilter As String, security As Secure.Interface.SecurityProviderBase) As Dictionary(Of String, Object)
		Dim result As New Dictionary(Of String, Object)
		Dim title As String = TicketSettings.GetString(ds, type, TicketSettings.ListeTitel, "WEB.ticket.Liste$Title")
		Dim useResponsiveTable As Boolean = TicketSettings.GetBool(ds, type, TicketSettings.UseResponsiveTable, False)
		Dim secPol As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)

		result.Add("title", title)
		result.Add("useResponsiveTable", useResponsiveTable)
		result.Add("status", FMWebLayer.PrepareDataTable(GetStatusFilterChecked(ds, security.CurrentUser.ID, oldStatusFilter, type)))
		result.Add("atvstatus", FMWebLayer.PrepareDataTable(GetTicketFilterStatesChecked(ds, security.CurrentUser.ID, oldAuftragFilter, type.ToString)))
		result.Add("columnProperties", GetTicketColumnsProperties(ds, type, security))
		' The admin flag is true for group levels of 100 or below on the ticket administration
		' provider.
		result.Add("isAdmin", secPol.GroupLevel <= 100)
		Return result
	End Function

	Public Shared Function GetTicketState(ds As TORTERIODataSource, typeUid As String) As DataTable
		' Distinct ticket states of one type, with 'Neu' always included through the UNION.
		Dim strSQL As String = "select distinct [Status] from torterio_dox.OT_TICKETS
                                where TYPE_UID = @typeuid
                                union select 'Neu'
                                order by [status]"
		Return ds.RunQuery(strSQL, ds.GetNewParameter("@typeuid", typeUid))
	End Function

	Public Shared Function GetStatusFilterChecked(ds As TORTERIODataSource, userid As Integer, oldFilter As String, Optional type As Guid? = Nothing) As DataTable
		' A Nullable Guid without a value turns into an empty string here, so only the added 'Neu'
		' row can come back.
		Dim states As DataTable = GetTicketState(ds, type.ToString)

		If states IsNot Nothing Then
			states.Columns.Add("IsChecked", GetType(Boolean)).DefaultValue = False

			If states?.Rows.Count > 0 Then
				Dim bereichId As Integer = GetTicketBereich(ds, type.ToString)
				' Only AUFTRAGSSTATUS values that contain a non-digit are read, so numeric values
				' stored under that column do not count as ticket states.
				Dim strSQL As String = "select * from ATV_Filter where UserID =@userid and BereichID = @bereichid and IsWeb = 1 and [Column] = 'AUFTRAGSSTATUS' and [Value] like '%[^0-9]%'"
				Dim filters As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@userid", userid), ds.GetNewParameter("@bereichid", bereichId))
				Dim checkedStates As New Dictionary(Of String, Boolean)

				If filters?.Rows.Count > 0 Then
					For Each row As DataRow In filters.Rows
						If Not checkedStates.ContainsKey(row("Value").ToString.ToLower) Then
							checkedStates.Add(row("Value").ToString.ToLower, CBool(row("Checked")))
						End If
					Next
				Else
					' Without saved filters these five states are checked by default; the list
					' differs from the desktop default in GetFilterStatesChecked.
					Dim defaultStates As String = "neu;bearbeitet;offen;auftrag erstellt;auftrag reserviert;".ToLower
					For Each state In defaultStates.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
						If Not checkedStates.ContainsKey(state) Then
							checkedStates.Add(state, True)
						End If
					Next
				End If

				' A state missing from the saved filters is unchecked.
				If checkedStates.Count > 0 Then
					For Each row As DataRow In states.Rows
						If checkedStates.ContainsKey(row("Status").ToString.ToLower) Then
							row("IsChecked") = checkedStates(row("Status").ToString.ToLower)
						Else
							row("IsChecked") = False
						End If
					Next
				End If
			End If

			states.AcceptChanges()
		End If

		Return states
	End Function

	''' <summary>
	''' Order states of the type's Bereich with IsChecked set from the saved TicketStatusNum
	''' filters. With no saved filters the rows are left as they are.
	''' </summary>
	Public Shared Function GetTicketFilterStatesChecked(ds As TORTERIODataSource, userId As Integer, atvStatus As String, typeUid As String) As DataTable
		Dim bereichId As Integer = GetTicketBereich(ds, typeUid)
		Dim states As DataTable = GetTicketStatus(ds, typeUid, bereichId)

		If states IsNot Nothing Then
			states.Columns.Add("IsChecked", GetType(Boolean)).DefaultValue = False

			If states?.Rows.Count > 0 Then
				Dim strSQL As String = "select * from ATV_Filter where UserID = @userid and BereichID = @bereichid and IsWeb = 1 and [Column] = 'TicketStatusNum'"
				Dim filters As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@userid", userId), ds.GetNewParameter("@bereichid", bereichId))

				If filters?.Rows.Count > 0 Then
					Dim checkedStates As New Dictionary(Of Integer, Boolean)
					For Each row As DataRow In filters.Rows
						If Not checkedStates.ContainsKey(CInt(row("Value"))) Then
							checkedStates.Add(CInt(row("Value")), CBool(row("Checked")))
						End If
					Next

					For Each row As DataRow In states.Rows
						If checkedStates.ContainsKey(CInt(row("StatusNum"))) Then
							row("IsChecked") = checkedStates(CInt(row("StatusNum")))
						Else
							row("IsChecked") = False
						End If
					Next
				End If
			End If

			states.AcceptChanges()
		End If

		Return states
	End Function

	Public Shared Function GetTicketBereich(ds As TORTERIODataSource, typeUid As String) As Integer
		' Bereich ID assigned to a ticket type through ATV_Bereich_Assign, or 0 when the type has
		' none.
		Dim bereichId As Integer = 0
		Dim strSQL As String = String.Format("
					select BereichId 
					from ATV_Bereich_Assign ast
					where ast.TypeName = '{0}' and ast.AssignedKeyType = '{1}' AND ast.AssignedKey = @typeuid", "CreateATV", "TickettypeId")
		Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@typeuid", typeUid))
		If dt?.Rows.Count > 0 Then
			bereichId = CInt(dt.Rows(0)("BereichId"))
		End If
		Return bereichId
	End Function

	Public Shared Function GetTicketStatus(ds As TORTERIODataSource, typeUid As String, bereichId As Integer) As DataTable
		' Order states assigned to the Bereich. The filter matches only on the Bereich; the type
		' UID parameter is sent but not used in the SQL.
		Dim strSQL As String = String.Format("
			select distinct
					ats.StatusNum, 
					ats.StatusText, 
					ats.ClosedState, 
					ats.PrintedState, 
					ats.Color,
					ats.IsClosedTechnically, 
					ats.IsClosedBusiness, 
					ats.IsTemplate  
			from ATV_Bereich_Assign ass
			inner join ATV_Status ats on ass.AssignedKey = ats.StatusNum
			where ass.TypeName = '{0}' and ass.AssignedKeyType = '{1}' AND ass.BereichId = @berid", "Status", "StatusNum")
		Return ds.RunQuery(strSQL, ds.GetNewParameter("@typeuid", typeUid), ds.GetNewParameter("@berid", bereichId))
	End Function

	Public Shared Function GetTicketStatus(ds As TORTERIODataSource, typeUid As String) As DataTable
		' Resolves the type's Bereich first, so a type without one asks for Bereich 0.
		Dim bereichId As Integer = GetTicketBereich(ds, typeUid)
		Return GetTicketStatus(ds, typeUid, bereichId)
	End Function

	Public Shared Function GetTicketColumns(ds As TORTERIODataSource, type As Guid, security As Secure.Interface.SecurityProviderBase) As Dictionary(Of String, TicketColumn)
		' Builds the list columns of a type from the ListeColumns setting or the default below. It
		' marks the saved sort column and, when a saved list view exists, reorders the columns by
		' its Index rows and sets widths from its Width rows.
		Dim userId As Integer = security.CurrentUser.ID
		' Format: field=URL-encoded display name, separated by ';'. Line breaks are removed, so
		' the literal may span lines.
		Dim defaultColumns As String = "beschr=Beschreibung;
LiegName=Liegenschaft;
ObjName=Objekt;
RaumName=Raum;
AddRooms=zus%C3%A4tzl.+R%C3%A4ume;
person=Verfasser;
sfperson=Melder;
CRDAT=Datum%2FZeit;
ATV_AuftraggeberIdent=Auftraggeber;
ATV_AusfuehrendeIdent=Ausf%C3%BChrende;
ATV_StatusBem=Statusbemerkung;
ATV_StatusText=Auftragsstatus;
ID=ID;".Replace(vbCr, "").Replace(vbLf, "")
		Dim columns As New Dictionary(Of String, TicketColumn)
		Dim displayNames As New Dictionary(Of String, String)
		Dim columnSetting As String = TicketSettings.GetString(ds, type, TicketSettings.ListeColumns, defaultColumns)
		Dim listenansicht As DataTable = FMWPFLayer.LoadListenansicht(ds, ProvidedName, WebListenPrefix & type.ToString, userId)
		Dim sortRow As DataRow = FMWPFLayer.GetSortListenAnsicht(ds, ProvidedName, WebListenPrefix & type.ToString, security.CurrentUser.ID)

		For Each columnEntry In columnSetting.Split(";"c)
			If Not String.IsNullOrWhiteSpace(columnEntry) AndAlso columnEntry.Contains("=") Then
				' Only entries with exactly one '=' are used; the field name becomes the
				' lower-case key.
				Dim parts As String() = columnEntry.Split("="c)
				If parts.Count = 2 Then
					Dim fieldName As String = parts(0).ToLower
					' UrlDecode turns '+' into a space and %C3%A4 into 'ä', so
					' "zus%C3%A4tzl.+R%C3%A4ume" becomes "zusätzl. Räume".
					Dim displayName As String = System.Net.WebUtility.UrlDecode(parts(1))
					If Not columns.ContainsKey(fieldName) Then
						Dim column As New TicketColumn With {.FieldName = fieldName, .DisplayName = displayName}
						' The column named by the saved sort row gets that row's sort direction
						' and the Sorted flag.
						If sortRow IsNot Nothing AndAlso fieldName.ToLower = sortRow("Spaltenname").ToLower Then
							column.SortOrder = sortRow("Value").ToString
							column.Sortproperty = CStr(sortRow("Spaltenname"))
							column.Sorted = True
						End If
						columns.Add(fieldName, column)
					End If
					' Maps display names back to field keys, so saved views that stored display
					' names still find their columns.
					If Not displayNames.ContainsKey(displayName.ToLower) Then
						displayNames.Add(displayName.ToLower, fieldName)
					End If
				End If
			End If
		Next

		If listenansicht Is Nothing OrElse listenansicht.Rows.Count = 0 Then
			Return columns
		Else
			Dim indexRows As DataRow() = listenansicht.Select("key='Index'")
			Dim widthRows As DataRow() = listenansicht.Select("key='Width'")
			Dim sortedColumns As New Dictionary(Of String, TicketColumn)

			' Saved columns come first, in the order their Index rows are returned; each is moved
			' out of columns so it is not added twice.
			For Each indexRow In indexRows
				Dim spaltenname As String = indexRow("spaltenname").ToString.ToLower
				If columns.ContainsKey(spaltenname) Then
					sortedColumns.Add(spaltenname, columns(spaltenname))
					columns.Remove(spaltenname)
					For Each widthRow In widthRows
						If widthRow("Spaltenname").ToString.ToLower = spaltenname AndAlso widthRow("Value").ToString <> String.Empty Then
							' The first non-empty saved width for the column is used.
							sortedColumns(spaltenname).Width = widthRow("Value").ToString
							Exit For
						End If
					Next
				ElseIf displayNames.ContainsKey(spaltenname) Then
					sortedColumns.Add(displayNames(spaltenname), columns(displayNames(spaltenname)))
					columns.Remove(displayNames(spaltenname))
					For Each widthRow In widthRows
						If widthRow("Spaltenname").ToString.ToLower = spaltenname AndAlso widthRow("Value").ToString <> String.Empty Then
							sortedColumns(displayNames(spaltenname)).Width = widthRow("Value").ToString
							Exit For
						End If
					Next
				End If
			Next

			' Configured columns not in the saved view follow in their configured order.
			For Each key In columns.Keys
				sortedColumns.Add(key, columns(key))
			Next

			Return sortedColumns
		End If
	End Function

	''' <summary>
	''' Returns a flat dictionary of field key to display name, plus sortOrder and sortProperty when
	''' a saved sort column is present. A saved list view replaces the configuration with its
	''' columns, mapped back from known display names.
	''' </summary>
	Public Shared Function GetTicketColumns__OLD(ds As TORTERIODataSource, type As Guid, security As Secure.Interface.SecurityProviderBase) As Dictionary(Of String, Object)
		Dim userId As Integer = security.CurrentUser.ID
		Dim defaultColumns As String = "beschr=Beschreibung;
LiegName=Liegenschaft;
ObjName=Objekt;
RaumName=Raum;
AddRooms=zus%C3%A4tzl.+R%C3%A4ume;
person=Verfasser;
sfperson=Melder;
CRDAT=Datum%2FZeit;
ATV_AuftraggeberIdent=Auftraggeber;
ATV_AusfuehrendeIdent=Ausf%C3%BChrende;
ATV_StatusBem=Statusbemerkung;
ATV_StatusText=Auftragsstatus;
ID=ID;".Replace(vbCr, "").Replace(vbLf, "")
		Dim result As New Dictionary(Of String, Object)
		Dim columnSetting As String = TicketSettings.GetString(ds, type, TicketSettings.ListeColumns, defaultColumns)
		Dim listenansicht As DataTable = FMWPFLayer.LoadListenansicht(ds, ProvidedName, WebListenPrefix & type.ToString, userId)
		listenansicht.Select("key='Index'")
		Dim sortRow As DataRow

		If listenansicht?.Rows?.Count > 0 Then
			Dim spalten As String = String.Empty
			For Each row As DataRow In listenansicht.Rows
				' Collects the saved column names into one ';' list and splits it again, which
				' leaves an empty last entry.
				spalten = spalten & row("Spaltenname").ToString & ";"
			Next
			Dim spaltenArray As String() = spalten.Split(";"c)
			columnSetting = String.Empty
			For Each spalte In spaltenArray
				' Only these known display names are mapped back to field keys; other saved names
				' are dropped.
				Select Case spalte
					Case "Beschreibung"
						columnSetting = columnSetting & "beschr=" & spalte & ";"
					Case "Liegenschaft"
						columnSetting = columnSetting & "LiegName=" & spalte & ";"
					Case "Objekt"
						columnSetting = columnSetting & "ObjName=" & spalte & ";"
					Case "Raum"
						columnSetting = columnSetting & "RaumName=" & spalte & ";"
					Case "zusätzl. Räume"
						columnSetting &= "AddRooms=zus%C3%A4tzl.+R%C3%A4ume;"
					Case "Verfasser"
						columnSetting = columnSetting & "person=" & spalte & ";"
					Case "Melder"
						columnSetting = columnSetting & "sfperson=" & spalte & ";"
					Case "Datum/Zeit"
						columnSetting &= "CRDAT=Datum%2FZeit;"
					Case "Auftraggeber"
						columnSetting = columnSetting & "ATV_AuftraggeberIdent=" & spalte & ";"
					Case "Ausführende"
						columnSetting &= "ATV_AusfuehrendeIdent=Ausf%C3%BChrende;"
					Case "Statusbemerkung"
						columnSetting = columnSetting & "ATV_StatusBem=" & spalte & ";"
					Case "Auftragsstatus"
						columnSetting = columnSetting & "ATV_StatusText=" & spalte & ";"
					Case "ID"
						columnSetting = columnSetting & "ID=" & spalte & ";"
				End Select
			Next
		End If

		sortRow = FMWPFLayer.GetSortListenAnsicht(ds, ProvidedName, WebListenPrefix & type.ToString, security.CurrentUser.ID)
		For Each columnEntry In columnSetting.Split(";"c)
			If Not String.IsNullOrWhiteSpace(columnEntry) AndAlso columnEntry.Contains("=") Then
				Dim parts As String() = columnEntry.Split("="c)
				If parts.Count = 2 Then
					If Not result.ContainsKey(parts(0).ToLower) Then
						result.Add(parts(0).ToLower, System.Net.WebUtility.UrlDecode(parts(1)))
					End If
					' The sort entries are added once, for the first column that matches the saved
					' sort row.
					If sortRow IsNot Nothing AndAlso parts(0).ToLower = sortRow("Spaltenname").ToLower AndAlso Not result.ContainsKey("sortOrder") Then
						result.Add("sortOrder", sortRow("Value"))
						result.Add("sortProperty", sortRow("Spaltenname"))
					End If
				End If
			End If
		Next

		Return result
	End Function

	Public Shared Function GetTicketColumnsProperties(ds As TORTERIODataSource, type As Guid, security As Secure.Interface.SecurityProviderBase) As Dictionary(Of String, TicketColumn)
		' Format: entries separated by ';', each a list of key:value pairs separated by ','.
		' fieldName selects the column, for example
		' "fieldName:beschr,autoPopinWidth:30,bold:true".
		Dim defaultProperties As String = "fieldName:beschr,autoPopinWidth:30,bold:true;
fieldName:LiegName,importance:High;
fieldName:ObjName,importance:Medium;
fieldName:RaumName,importance:Medium;
fieldName:AddRooms,importance:Low;
fieldName:person,importance:High;
fieldName:sfperson,importance:High;
fieldName:CRDAT,importance:Low;
fieldName:ATV_AuftraggeberIdent,importance:Low;
fieldName:ATV_AusfuehrendeIdent,importance:Low;
fieldName:ATV_StatusBem,importance:High;
fieldName:ATV_StatusText,importance:High;
fieldName:ID,importance:Low;".Replace(vbCr, "").Replace(vbLf, "")
		Dim propertySetting As String = TicketSettings.GetString(ds, type, TicketSettings.ListeColumnsProperties, defaultProperties)
		Dim columns As Dictionary(Of String, TicketColumn) = GetTicketColumns(ds, type, security)

		If propertySetting <> String.Empty Then
			' The decimal point is fixed to '.', so "12.5" parses the same under any culture.
			Dim numberFormat As New Globalization.NumberFormatInfo With {.NumberDecimalSeparator = "."}
			For Each columnProperty In propertySetting.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
				Dim properties As New Dictionary(Of String, String)
				For Each propertyEntry In columnProperty.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
					Dim keyValue As String() = propertyEntry.Split(":".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
					' Each pair must be key:value with unique keys in one entry; a missing value
					' or a repeated key throws here.
					properties.Add(keyValue(0), keyValue(1))
				Next

				If properties.ContainsKey("fieldName") Then
					Dim fieldName As String = properties("fieldName")
					' Properties of fields not among the list columns are ignored.
					If columns.ContainsKey(fieldName.ToLower) Then
						Dim column As TicketColumn = columns(fieldName.ToLower)
						' A width from the saved list view takes priority; the configured width
						' only fills an empty one.
						If properties.ContainsKey("width") AndAlso column.Width = String.Empty Then column.Width = properties("width")
						If properties.ContainsKey("importance") Then column.Importance = properties("importance")
						If properties.ContainsKey("i18nKey") Then column.i18nKey = properties("i18nKey")
						If properties.ContainsKey("autoPopinWidth") Then column.AutoPopinWidth = Single.Parse(properties("autoPopinWidth"), numberFormat)
						If properties.ContainsKey("bold") Then column.Bold = properties("bold")
						If properties.ContainsKey("converter") Then column.Converter = properties("converter")
					End If
				End If
			Next
		End If

		Return columns
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessTicket")>
	Public Shared Function GetTicketMask(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> Optional type As Guid? = Nothing, <WebApiBase.SecurableTicketUID> Optional ticketUID As Guid? = Nothing) As Dictionary(Of String, Object)
		Dim result As New Dictionary(Of String, Object)
		Dim ticketRow As DataRow

		If ticketUID.HasValue Then
			' The ticket's own type replaces any type passed in, and becomes Nothing when the view
			' has no such ticket.
			type = GetTypeFromTicketUID(ds, ticketUID.Value, Nothing)
			ticketRow = GetTicketDataByGUID(ds, ticketUID.Value)
			' Editable is recomputed from status and settings, overriding the stored value.
			If ticketRow IsNot Nothing Then ticketRow("Editable") = CanEditTicket(ds, ticketRow)
		Else
			ticketRow = GetInitTicketRow(ds, security.CurrentUser.ID)
			' Without a ticket UID a type must be passed, because type.Value is read here.
			Dim neuKeinRaum As Boolean = TicketSettings.GetBool(ds, type.Value, TicketSettings.Ticket_NeuKeinRaum, False)
			If neuKeinRaum Then ticketRow("raum") = ""
		End If

		Dim mask As DataRow = FMWebLayer.GetMaskForTicketType(ds, type.Value)
		Dim controls As DataTable = Nothing
		If mask IsNot Nothing Then controls = FMWebLayer.GetMaskControls(ds, CStr(mask("MASK_ID")))

		Dim maskSettings As New Dictionary(Of String, Object)
		' The flag sent to the client is the negation of CanUploadTicketDokument.
		maskSettings.Add("DisableDocuments", Not CanUploadTicketDokument(ds, type.Value, ticketUID))
		maskSettings.Add("OnSaveStatus", TicketSettings.GetInt(ds, type.Value, TicketSettings.OnSaveStatus, -1))

		result.Add("mask", FMWebLayer.PrepareDataRow(mask))
		result.Add("controls", FMWebLayer.PrepareDataTable(controls))
		result.Add("data", FMWebLayer.PrepareDataRow(ticketRow))
		result.Add("settings", maskSettings)
		result.Add("type", type)
		Return result
	End Function

	''' <summary>
	''' Uploads are blocked when documents are disabled for the type, or when an existing ticket
	''' already has an order and uploads after an order are not allowed.
	''' </summary>
	Public Shared Function CanUploadTicketDokument(ds As TORTERIODataSource, tType As Guid, ticketUID As Guid?) As Boolean
		Dim disabled As Boolean = False
		If TicketSettings.GetBool(ds, tType, TicketSettings.DisableDocuments, False) Then
			disabled = True
		ElseIf ticketUID.HasValue AndAlso Not TicketSettings.GetBool(ds, tType, TicketSettings.AllowDocUploadIfAuftrag, False) AndAlso HasTicketAuftragByGuid(ds, ticketUID.Value) Then
			disabled = True
		End If
		Return Not disabled
	End Function

	Public Shared Function GetSettingsConfigValue(ds As TORTERIODataSource, name As String) As String
		' Reads the first VALUE for the name from any KEY; empty string when none exists.
		Dim strSQL As String = "SELECT * FROM TORTERIO_DOX.SETTINGS WHERE NAME=@name"
		Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@name", name))
		Dim value As String = String.Empty
		If dt?.Rows?.Count > 0 Then
			value = CStr(dt.Rows(0)("VALUE"))
		End If
		Return value
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetDSTNRZKs(ds As TORTERIODataSource, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Distinct non-blank department codes, trimmed on the right.
		Dim strSQL As String = "Select distinct RTRIM(DSTNRZK) as DSTNRZK, RTRIM(DSTNRZK) as DST from T_FMS_PERSON where ltrim(DSTNRZK)<>'' order by dstnrzk"
		Return ds.RunQuery(strSQL)
	End Function

	''' <summary>
	''' True when the user may use the ticket's type and, for an existing ticket, passes
	''' IsAllowedTicket unless the type ignores rights. A UID that finds no ticket denies access.
	''' </summary>
	Public Shared Function CanUserAccessTicket(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> Optional type As Guid? = Nothing, <WebApiBase.SecurableTicketUID> Optional ticketUID As Guid? = Nothing) As Boolean
		Dim canAccess As Boolean = False
		Dim ignoreRechte As Boolean = False
		Dim ticketType As Guid? = type
		Dim ticketRow As DataRow = Nothing

		' When a ticket UID is given, the type read from the ticket replaces the type argument.
		If ticketUID.HasValue Then ticketType = GetTypeFromTicketUID(ds, ticketUID.Value, ticketRow)

		If ticketType.HasValue Then
			canAccess = CanUserAccessType(ds, security, ticketType.Value)
			ignoreRechte = TicketSettings.GetBool(ds, ticketType.Value, TicketSettings.IgnoreRechte, False)
		End If

		If canAccess Then
			If ticketRow IsNot Nothing Then
				If ignoreRechte Then
					canAccess = True
				Else
					Dim secPol As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicy(TicketingProvidedName)
					Dim ticketGroup As Integer = GetTicketingGroup(security)
					canAccess = IsAllowedTicket(security, secPol, ticketRow, ticketGroup, TicketingProvidedName)
				End If
			ElseIf ticketUID.HasValue Then
				canAccess = False
			End If
		End If

		Return canAccess
	End Function

	''' <summary>
	''' Decides per row by group level. Levels up to 100 allow everything. Level 150 with a ticket
	''' group needs a matching GroupID. Levels of 500 and above need read rights on the row's liegid
	''' project. Every other level allows only the ticket's creator.
	''' </summary>
	Public Shared Function IsAllowedTicket(security As Secure.Interface.SecurityProviderBase, tvSecPol As Secure.Interface.ISecurityPolicy, row As DataRow, ticketgroup As Integer, Optional secProvidedName As String = TicketingProvidedName) As Boolean
		Dim allowed As Boolean = True
		If tvSecPol.GroupLevel > 100 Then
			If tvSecPol.GroupLevel = 150 AndAlso ticketgroup > 0 Then
				' For example, ticket group 7 allows a row with GroupID "7" but not one with an
				' empty or non-numeric GroupID.
				If Not IsNumeric(row("GroupID").ToString) OrElse Not ticketgroup = CInt(row("GroupID").ToString) Then
					allowed = False
				End If
			ElseIf tvSecPol.GroupLevel >= 500 Then
				Dim liegId As String = row("liegid").ToString
				' A row without liegid is denied at these levels, because no project right can be
				' checked.
				If liegId = String.Empty Then
					allowed = False
				Else
					Dim projectSecPol As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(secProvidedName, liegId)
					If Not projectSecPol.AllowRead Then allowed = False
				End If
			Else
				' Reached for levels above 100 that are neither 150 with a group nor 500 or above,
				' including level 150 when the user has no ticket group.
				allowed = row("CRUID") = security.CurrentUser.ID
			End If
		End If
		Return allowed
	End Function

	Public Shared Function CanUserAccessType(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As Boolean
		' A type is accessible when it is among the user's types from GetTicketTypes without the
		' 'Alle' row.
		Dim types As DataTable = GetTicketTypes(ds, security.CurrentUser.ID, False)
		Dim found As Boolean = False
		If types?.Rows?.Count > 0 Then
			For Each typeRow In types.Rows
				If Not IsDBNull(typeRow("TYPE_UID")) AndAlso New Guid(typeRow("TYPE_UID").ToString) = type Then
					found = True
					Exit For
				End If
			Next
		End If
		Return found
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetTicketquickSelectKategorien(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Quick-select categories assigned to the same Bereich as the ticket type, optionally
		' limited by the type's allowed category list.
		Dim allowedCategories As String = TicketSettings.GetString(ds, type, TicketSettings.AllowedCategories, "")
		Dim strSQL As String = "SELECT kat.ID, kat.Kategorie FROM [dbo].[ATV_Kategorie] as kat" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as ber on ber.TypeName = 'Kategorie' AND ber.AssignedKeyType = 'ID' AND kat.ID = ber.AssignedKey" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as typ on typ.TypeName = 'CreateATV' AND typ.AssignedKeyType = 'TickettypeId' AND ber.BereichId = typ.BereichId" & vbCrLf
		strSQL &= "WHERE typ.AssignedKey = @type AND kat.quickSelect = '1'" & vbCrLf
		If Not String.IsNullOrWhiteSpace(allowedCategories) Then
			' The setting is inserted as written, so it must be a comma-separated ID list, for
			' example "3,7,12".
			strSQL &= "AND kat.ID IN (" & allowedCategories & ")" & vbCrLf
		End If
		' Categories without Sort come after those with one, because they sort as 'ZZZ'.
		strSQL &= "order by ISNULL(kat.Sort,'ZZZ')" & vbCrLf
		Return ds.RunQuery(strSQL, ds.GetNewParameter("@type", type))
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetUKategorienquickSelectTicket(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Quick-select subcategories: only categories with a parent and IsPos 0, sorted by parent,
		' then by their own Sort and name.
		Dim allowedCategories As String = TicketSettings.GetString(ds, type, TicketSettings.AllowedCategories, "")
		Dim strSQL As String = "SELECT  kat.ID, kat.Kategorie FROM [dbo].[ATV_Kategorie] as kat" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Kategorie] as ok on kat.OKategorie = ok.ID" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as ber on ber.TypeName = 'Kategorie' AND ber.AssignedKeyType = 'ID' AND kat.ID = ber.AssignedKey" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as typ on typ.TypeName = 'CreateATV' AND typ.AssignedKeyType = 'TickettypeId' AND ber.BereichId = typ.BereichId" & vbCrLf
		strSQL &= "WHERE typ.AssignedKey = @type AND kat.IsPos=0 AND kat.OKategorie is not NULL AND kat.quickSelect = '1'" & vbCrLf
		If Not String.IsNullOrWhiteSpace(allowedCategories) Then
			strSQL &= "AND kat.ID IN (" & allowedCategories & ")" & vbCrLf
		End If
		strSQL &= "ORDER BY ok.SORT,ok.KATEGORIE,kat.SORT,kat.KATEGORIE" & vbCrLf
		Return ds.RunQuery(strSQL, ds.GetNewParameter("@type", type))
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetTicketKategorien(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' All categories assigned to the type's Bereich, without the quick-select filter.
		Dim allowedCategories As String = TicketSettings.GetString(ds, type, TicketSettings.AllowedCategories, "")
		Dim strSQL As String = "SELECT kat.ID, kat.Kategorie FROM [dbo].[ATV_Kategorie] as kat" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as ber on ber.TypeName = 'Kategorie' AND ber.AssignedKeyType = 'ID' AND kat.ID = ber.AssignedKey" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as typ on typ.TypeName = 'CreateATV' AND typ.AssignedKeyType = 'TickettypeId' AND ber.BereichId = typ.BereichId" & vbCrLf
		strSQL &= "WHERE typ.AssignedKey = @type" & vbCrLf
		If Not String.IsNullOrWhiteSpace(allowedCategories) Then
			strSQL &= "AND kat.ID IN (" & allowedCategories & ")" & vbCrLf
		End If
		strSQL &= "order by ISNULL(kat.Sort,'ZZZ')" & vbCrLf
		Return ds.RunQuery(strSQL, ds.GetNewParameter("@type", type))
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetUKategorienTicket(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' All subcategories of the type's Bereich, same as GetUKategorienquickSelectTicket without
		' the quick-select filter.
		Dim allowedCategories As String = TicketSettings.GetString(ds, type, TicketSettings.AllowedCategories, "")
		Dim strSQL As String = "SELECT  kat.ID, kat.Kategorie FROM [dbo].[ATV_Kategorie] as kat" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Kategorie] as ok on kat.OKategorie = ok.ID" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as ber on ber.TypeName = 'Kategorie' AND ber.AssignedKeyType = 'ID' AND kat.ID = ber.AssignedKey" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as typ on typ.TypeName = 'CreateATV' AND typ.AssignedKeyType = 'TickettypeId' AND ber.BereichId = typ.BereichId" & vbCrLf
		strSQL &= "WHERE typ.AssignedKey = @type AND kat.IsPos=0 AND kat.OKategorie is not NULL" & vbCrLf
		If Not String.IsNullOrWhiteSpace(allowedCategories) Then
			strSQL &= "AND kat.ID IN (" & allowedCategories & ")" & vbCrLf
		End If
		strSQL &= "ORDER BY ok.SORT,ok.KATEGORIE,kat.SORT,kat.KATEGORIE" & vbCrLf
		Return ds.RunQuery(strSQL, ds.GetNewParameter("@type", type))
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetTicketKategorienSolriRix(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Top-level categories of the type's Bereich whose category assignment has GroupId '1000'.
		Dim allowedCategories As String = TicketSettings.GetString(ds, type, TicketSettings.AllowedCategories, "")
		Dim strSQL As String = "SELECT kat.ID, kat.Kategorie FROM [dbo].[ATV_Kategorie] as kat" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as ber on ber.TypeName = 'Kategorie' AND ber.AssignedKeyType = 'ID' AND kat.ID = ber.AssignedKey AND ber.GroupId = '1000'" & vbCrLf
		strSQL &= "INNER JOIN [dbo].[ATV_Bereich_Assign] as typ on typ.TypeName = 'CreateATV' AND typ.AssignedKeyType = 'TickettypeId' AND ber.BereichId = typ.BereichId" & vbCrLf
		strSQL &= "WHERE typ.AssignedKey = @type And kat.OKategorie Is NULL" & vbCrLf
		If Not String.IsNullOrWhiteSpace(allowedCategories) Then
			strSQL &= "AND kat.ID IN (" & allowedCategories & ")" & vbCrLf
		End If
		strSQL &= "order by ISNULL(kat.Sort,'ZZZ')" & vbCrLf
		Return ds.RunQuery(strSQL, ds.GetNewParameter("@type", type))
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetMedGeraete(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Lists MGD devices with a display name built from the PIDX name, maker, type and any of
		' three numbers that are not blank, such as " (Inv.Nr.: ...)".
		Dim strSQL As String = "select mgd.HID, pppidx.RKV_ID," & vbCrLf
		strSQL &= "pidx.NAME + ' ' + ISNULL(mgd.hersteller,'') + ' ' + ISNULL(mgd.type,'') + " & vbCrLf
		strSQL &= "case when LTRIM(RTRIM(ISNULL(mgd.fabr_nr,''))) <> '' then ' (Fab.Nr.: ' + mgd.fabr_nr + ')' else '' end +" & vbCrLf
		strSQL &= "case when LTRIM(RTRIM(ISNULL(mgd.inv_nr,''))) <> '' then ' (Inv.Nr.: ' + mgd.inv_nr + ')' else '' end +" & vbCrLf
		strSQL &= "case when LTRIM(RTRIM(ISNULL(pidx.SERIALNR,''))) <> '' then ' (Ser.Nr.: ' + pidx.SERIALNR + ')' else '' end as NAME" & vbCrLf
		strSQL &= "from torterio_dox.OT_MGD as mgd" & vbCrLf
		strSQL &= "inner join TORTERIO_DOX.PIDX as pidx on mgd.uid = pidx.UID" & vbCrLf
		' Climbs two levels up the HID tree through GetHIDParent, and the RKV_ID of that
		' grandparent is used for the rights check below.
		strSQL &= "inner join TORTERIO_DOX.PIDX as ppidx on TORTERIO_DOX.GetHIDParent(pidx.HID) = ppidx.HID" & vbCrLf
		strSQL &= "inner join TORTERIO_DOX.PIDX as pppidx on TORTERIO_DOX.GetHIDParent(ppidx.HID) = pppidx.HID" & vbCrLf
		strSQL &= "where mgd.hid like 'MGD-%' and mgd.hid is not null and TORTERIO_DOX.GetFullElementName(mgd.HID, ' - ', 0) is not null" & vbCrLf
		strSQL &= "and pppidx.RKV_ID is not NULL" & vbCrLf
		strSQL &= "order by pidx.NAME,mgd.hersteller, mgd.type,mgd.fabr_nr, mgd.inv_nr, pidx.SERIALNR" & vbCrLf
		Dim dt As DataTable = ds.RunQuery(strSQL)

		If dt?.Rows?.Count > 0 Then
			Dim removeRows As New List(Of DataRow)
			For Each row In dt.Rows
				Dim secPol As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(TicketingProvidedName, row("RKV_ID").ToString)
				' Devices are kept only when the user has both read and write rights on the
				' grandparent's RKV_ID.
				If Not secPol.AllowRead OrElse Not secPol.AllowWrite Then
					removeRows.Add(row)
				End If
			Next
			For Each row In removeRows
				dt.Rows.Remove(row)
			Next
			dt.AcceptChanges()
		End If

		Return dt
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetAnlagenTGA(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' TGA installations with a full element name; HIDs starting with '@' are excluded.
		Dim strSQL As String = "select com.HID, pidx.RKV_ID,
									TORTERIO_DOX.GetFullElementName(com.HID, ' - ', 0) as NAME
									from torterio_dox.OT_WI_COMMON as com
									inner join TORTERIO_DOX.PIDX as pidx on com.uid = pidx.UID
									--inner JOIN torterio_dox.PIDX_PARTS pp on com.UID = pp.UID	
									where com.hid is not null and TORTERIO_DOX.GetFullElementName(com.HID, ' - ', 0) is not null
									and com.HID not like '@%'
									order by pidx.HID
"
		Dim dt As DataTable = ds.RunQuery(strSQL)
		Return dt
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetAnlagenView(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Returns the whole device view, sorted by Name.
		Dim strSQL As String = "Select * From TORTERIO_DOX.Geräte order by Name" & vbCrLf
		Dim dt As DataTable = ds.RunQuery(strSQL)
		Return dt
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetAnlagenBruecken(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Prefixes each name with two dashes per level below the first: intend 3 gives "----", and
		' intend 0 or 1 gives none.
		Dim strSQL As String = "select 
					HID, RKV_ID,
					(replace(space(case when p.intend-1 < 0 then 0 else p.intend-1 end),' ','--') + p.NAME) as NAME
					,TORTERIO_DOX.GetFullElementName(HID, ' - ', 0) as FULLNAME
					from TORTERIO_dox.PIDX p
					where REF_TEMPLATE_UID in (select UID from TORTERIO_dox.PIDX where HID like '@800800%' or hid like '@01-800800%'  or hid like '@VL%')
					and p.TYPE_UID = '29B8B402-AC84-4369-B203-6BD46A06FB15' and p.STATE = 10
					order by HID
					
"
		Dim dt As DataTable = ds.RunQuery(strSQL)
		Return dt
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetPrioritaeten(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Passes through to FMAuftragsverwaltung; the type only serves the access check.
		Return FMAuftragsverwaltung.GetPrioritaeten(ds)
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetKostenstellen(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Passes false to FMAuftragsverwaltung.GetKostenstellen; the type only serves the access
		' check.
		Return FMAuftragsverwaltung.GetKostenstellen(ds, False)
	End Function

	''' <summary>
	''' Returns the ticket's type and hands back the view row through the ByRef argument; both are
	''' Nothing when no ticket has the UID.
	''' </summary>
	Public Shared Function GetTypeFromTicketUID(ds As TORTERIODataSource, uid As Guid, ByRef tTicketRow As DataRow) As Guid?
		tTicketRow = GetTicketByGUIDFromView(ds, uid)
		If tTicketRow IsNot Nothing Then
			Return New Guid(tTicketRow("TYPE_UID").ToString)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Reads the ticket by GUID from the base table and returns it expanded, with every XML field
	''' as its own column, or Nothing.
	''' </summary>
	Public Shared Function GetTicketDataByGUID(ds As TORTERIODataSource, uid As Guid) As DataRow
		Dim ticketRow As DataRow = GetTicketByGUID(ds, uid)
		If ticketRow IsNot Nothing Then
			Dim excludeCols As New HashSet(Of String)
			Dim dt As New DataTable
			For Each col As DataColumn In ticketRow.Table.Columns
				If col.ColumnName.ToLower <> "ticket" Then
					dt.Columns.Add(col.ColumnName, col.DataType)
					excludeCols.Add(col.ColumnName)
				End If
			Next
			Return TicketExpandTable(ticketRow, dt, excludeCols)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns a new row of dt holding the database columns named in excludeCols and the values of
	''' the Ticket XML child elements. New element names add columns to dt, so rows built earlier
	''' from the same table have DBNull in later columns.
	''' </summary>
	Private Shared Function TicketExpandTable(dr As DataRow, dt As DataTable, Optional excludeCols As HashSet(Of String) = Nothing) As DataRow
		Try
			Dim ticketXml As XElement = XElement.Parse(CStr(dr("Ticket")))
			For Each element In ticketXml.Elements()
				' An element with the same name as a database column adds no column, and the
				' database value wins because that name is in excludeCols.
				If Not dt.Columns.Contains(element.Name.LocalName) Then
					dt.Columns.Add(element.Name.LocalName)
				End If
			Next

			Dim newRow As DataRow = dt.NewRow
			For Each col As DataColumn In dt.Columns
				Dim colName As String = col.ColumnName
				If excludeCols IsNot Nothing AndAlso excludeCols.Contains(colName) Then
					newRow(colName) = dr(colName)
				Else
					' XElement.Element matches names case-sensitively; columns with no matching
					' element get an empty string.
					newRow(colName) = If(ticketXml.Element(colName) IsNot Nothing, ticketXml.Element(colName).Value, String.Empty)
				End If
			Next

			Return newRow
		Catch ex As Exception
			' Parse and copy errors are logged and turned into Nothing, which callers treat as a
			' row to skip.
			LogHandler.LogError(GetType(FMTicketLayer), "Fehler beim laden eines Tickets", ex)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' GID of the first ticketing policy with group level 150, or 0 when the user has none.
	''' </summary>
	Private Shared Function GetTicketingGroup(security As Secure.Interface.SecurityProviderBase) As Integer
		Dim ticketGroup As Integer = 0
		Dim policies As Dictionary(Of Integer, Secure.Interface.ISecurityPolicy) = security.GetSecurityPolicies(TicketingProvidedName)
		If policies.Count > 0 Then
			For Each secPol As Secure.Interface.ISecurityPolicy In policies.Values
				If secPol.GroupLevel = 150 Then
					ticketGroup = secPol.Group.GID
					Exit For
				End If
			Next
		End If
		Return ticketGroup
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, requestType:=WebApiBase.WebFunction.RequestTypes.Post)>
	Public Shared Function SaveTicket(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, content As Dictionary(Of String, Object), completed As Boolean, <WebApiBase.SecurableTypeUID> Optional type As Guid? = Nothing, <WebApiBase.SecurableTicketUID> Optional ticketUID As Guid? = Nothing) As Dictionary(Of String, Object)
		Dim ticketRow As DataRow
		Dim result As New Dictionary(Of String, Object)

		If ticketUID.HasValue Then
			type = GetTypeFromTicketUID(ds, ticketUID.Value, Nothing)
			ticketRow = GetTicketByGUID(ds, ticketUID.Value)
			If ticketRow IsNot Nothing Then
				Dim canEdit As Boolean = CanEditTicket(ds, ticketRow)
				ticketRow("Editable") = canEdit
				If Not canEdit Then
					' Refuses the save when CanEditTicket denies it, even if the caller passed
					' access checks.
					Throw New UnauthorizedAccessException("Das Ticket kann nicht bearbeitet werden.")
				End If
			End If
		Else
			' A new ticket starts as Unvollständig with a new GUID and no ID, so
			' SaveTicket_Internal inserts it.
			ticketRow = CreateNewTicket(security, type.Value)
		End If

		Dim mask As DataRow = FMWebLayer.GetMaskForTicketType(ds, type.Value)
		Dim controls As DataTable = Nothing
		If mask IsNot Nothing Then controls = FMWebLayer.GetMaskControls(ds, CStr(mask("MASK_ID")))

		Dim ticketXml As New XElement("Ticket")
		For Each control As DataRow In controls?.Rows
			' DATA_FIELD may list several fields separated by ';', and each is looked up in
			' content by its lower-case name.
			Dim dataFields As String() = control("DATA_FIELD").ToString.Split(";"c)
			Dim readOnlyValue As Object = control("READONLY")
			For Each dataField In dataFields
				If Not String.IsNullOrWhiteSpace(dataField) AndAlso content.ContainsKey(dataField.ToLower) Then
					' The element keeps the field's original spelling, which TicketExpandTable
					' later uses as the column name.
					ticketXml.SetElementValue(dataField, content(dataField.ToLower))
				End If
			Next
		Next

		' The stored XML is replaced as a whole, so afterwards it holds only the fields covered by
		' the mask's controls.
		ticketRow("Ticket") = ticketXml.ToString
		Dim statusCompleted As Boolean = False
		' Completing an Unvollständig ticket moves it to Neu; statusCompleted records that this
		' save is the first completion.
		If completed AndAlso ticketRow("Status") = StatusUnvollstaendig Then
			ticketRow("Status") = "Neu"
			statusCompleted = True
		End If

		' The ID is written back into the row before the events below read it.
		ticketRow("ID") = SaveTicket_Internal(ds, security, ticketRow)
		result.Add("id", ticketRow("ID"))
		result.Add("uid", ticketRow("GUID"))

		If completed Then
			' The creation event fires for new tickets or at the first completion; the general
			' ticket event fires on every completed save.
			If Not ticketUID.HasValue OrElse statusCompleted Then
				TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(ds, TicketingProvidedName, "TicketCreated_" & ticketRow("TYPE_UID").ToString, CStr(ticketRow("ID")), Nothing, security.CurrentUser.ID)
			End If
			TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(ds, TicketingProvidedName, "Ticket_" & ticketRow("TYPE_UID").ToString, CStr(ticketRow("ID")), Nothing, security.CurrentUser.ID)

			' For these two fixed types a completed ticket still in Neu moves to Freigegeben; the
			' Status = 'Neu' test leaves other states untouched.
			If ticketRow("TYPE_UID").ToString.ToLower = "E5C2810D-080A-43C7-9D42-6160E1C711CC".ToLower OrElse ticketRow("TYPE_UID").ToString = "38af0bf8-229f-4dec-a0cc-cc2a16a6986f".ToLower Then
				Dim strSQL As String = "UPDATE TORTERIO_DOX.OT_TICKETS set Status='Freigegeben', CHUID=@uid, CHDAT=GETDATE() WHERE ID=@ticketId AND Status = 'Neu'"
				Dim params As New List(Of System.Data.Common.DbParameter)
				params.Add(ds.GetNewParameter("@ticketId", ticketRow("ID")))
				params.Add(ds.GetNewParameter("@uid", security.CurrentUser.ID))
				ds.ExcecuteNonQuery(strSQL, params.ToArray)
			End If

			' Runs the configured stored procedure with the ticket ID when
			' Ticketing_ProcedureAfterSave is set.
			Dim procedureAfterSave As String = FMWebLayer.GetWebConfigProperty(ds, "Ticketing_ProcedureAfterSave", "")
			If Not String.IsNullOrWhiteSpace(procedureAfterSave) Then
				ds.ExcecuteProcedure(procedureAfterSave, New System.Data.Common.DbParameter() {ds.GetNewParameter("@TicketID", ticketRow("ID"))})
			End If
		End If

		Return result
	End Function

	''' <summary>
	''' Inserts when ID is DBNull and updates by ID otherwise, writing the XML, GUID and GroupID as
	''' well, then returns the ID.
	''' </summary>
	Private Shared Function SaveTicket_Internal(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, ticketRow As DataRow) As Integer
		Dim strSQL As String
		Dim params As New List(Of System.Data.Common.DbParameter)
		If ticketRow("ID") Is DBNull.Value Then
			strSQL = "INSERT INTO TORTERIO_DOX.OT_TICKETS (TYPE_UID, Ticket, [Status], Editable, AT_ID, Bearbeiter, CRUID, CRDAT, CHUID, CHDAT, HID, [GUID], GroupID)" & vbCrLf
			strSQL &= "Values (@tuid, @tickettext, @status, @edit, @atid, @bearb, @uid, GETDATE(), @uid, GETDATE(), @hid, @guid, @gid)"
		Else
			strSQL = "UPDATE TORTERIO_DOX.OT_TICKETS  SET TYPE_UID=@tuid, Ticket=@tickettext, Status=@status, Editable=@edit, AT_ID=@atid, Bearbeiter=@bearb, CHUID=@uid, CHDAT=GETDATE(), HID=@hid, GUID=@guid, GroupID = @gid where ID=@id"
		End If

		params.Add(ds.GetNewParameter("@id", ticketRow("ID")))
		params.Add(ds.GetNewParameter("@tuid", ticketRow("TYPE_UID")))
		params.Add(ds.GetNewParameter("@tickettext", ticketRow("Ticket")))
		params.Add(ds.GetNewParameter("@status", ticketRow("Status")))
		params.Add(ds.GetNewParameter("@edit", ticketRow("Editable")))
		params.Add(ds.GetNewParameter("@atid", ticketRow("AT_ID")))
		params.Add(ds.GetNewParameter("@bearb", ticketRow("Bearbeiter")))
		params.Add(ds.GetNewParameter("@uid", security.CurrentUser.ID))
		params.Add(ds.GetNewParameter("@hid", ticketRow("HID")))
		params.Add(ds.GetNewParameter("@guid", ticketRow("GUID")))
		params.Add(ds.GetNewParameter("@gid", ticketRow("GroupID")))

		ds.ExcecuteNonQuery(strSQL, params.ToArray)

		If ticketRow("ID") Is DBNull.Value Then
			' After an insert, the new ID is read back by the row's GUID, which CreateNewTicket
			' sets.
			ticketRow("ID") = ds.GetValue("SELECT ID FROM TORTERIO_DOX.OT_TICKETS WHERE GUID=@ticketUid", New System.Data.Common.DbParameter() {ds.GetNewParameter("@ticketUid", ticketRow("GUID"))})
		End If

		Return CInt(ticketRow("ID"))
	End Function

	''' <summary>
	''' Builds a detached row with untyped columns for a new ticket; GroupID is set only for users
	''' whose ticketing policy has group level 150.
	''' </summary>
	Private Shared Function CreateNewTicket(security As Secure.Interface.SecurityProviderBase, type As Guid) As DataRow
		Dim secPol As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicy(TicketingProvidedName)
		Dim dt As New DataTable
		dt.Columns.Add("ID")
		dt.Columns.Add("TYPE_UID")
		dt.Columns.Add("Ticket")
		dt.Columns.Add("Status")
		dt.Columns.Add("Editable")
		dt.Columns.Add("AT_ID")
		dt.Columns.Add("Bearbeiter")
		dt.Columns.Add("HID")
		dt.Columns.Add("GUID")
		dt.Columns.Add("GroupID")

		Dim ticketRow As DataRow = dt.NewRow
		ticketRow("ID") = DBNull.Value
		ticketRow("TYPE_UID") = type
		ticketRow("Ticket") = DBNull.Value
		ticketRow("Status") = StatusUnvollstaendig
		ticketRow("Editable") = True
		ticketRow("AT_ID") = DBNull.Value
		ticketRow("Bearbeiter") = DBNull.Value
		ticketRow("HID") = DBNull.Value
		ticketRow("GUID") = Guid.NewGuid()
		' For level 150 the group comes from GetTicketingGroup and may be 0; other levels store
		' NULL.
		ticketRow("GroupID") = If(secPol.GroupLevel = 150, CObj(GetTicketingGroup(security)), DBNull.Value)
		Return ticketRow
	End Function

	''' <summary>
	''' Unvollständig tickets are always editable. Neu tickets are editable unless Ticket_Editable
	''' is false. Other states are editable when listed in Ticket_EditableStatus and Ticket_Editable
	''' is not false.
	''' </summary>
	Private Shared Function CanEditTicket(ds As TORTERIODataSource, ticketRow As DataRow) As Boolean
		Dim editableStatus As String = TicketSettings.GetString(ds, New Guid(ticketRow("TYPE_UID").ToString), TicketSettings.EditableStatus, "")
		If ticketRow IsNot Nothing Then
			If ticketRow("Status") = StatusUnvollstaendig Then
				Return True
			ElseIf ticketRow("Status") = "Neu" AndAlso TicketSettings.GetBool(ds, New Guid(ticketRow("TYPE_UID").ToString), TicketSettings.Editable, True) Then
				Return True
			ElseIf editableStatus.Contains(ticketRow("Status") + ";") AndAlso TicketSettings.GetBool(ds, New Guid(ticketRow("TYPE_UID").ToString), TicketSettings.Editable, True) Then
				Return True
			Else
				Return False
			End If
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' True when the ticket with this GUID has a non-NULL AT_ID, including the lock value 0; false
	''' when no ticket matches.
	''' </summary>
	Public Shared Function HasTicketAuftragByGuid(ds As TORTERIODataSource, ticketUID As Guid) As Boolean
		Dim hasAuftrag As Boolean
		Dim strSQL As String = "SELECT AT_ID FROM [TORTERIO_DOX].[OT_TICKETS] WHERE GUID=@guid"
		Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@guid", ticketUID))
		If dt?.Rows?.Count > 0 Then
			hasAuftrag = Not IsDBNull(dt.Rows(0)("AT_ID"))
		End If
		Return hasAuftrag
	End Function

	''' <summary>
	''' Stores an uploaded file for a ticket and returns the highest document ID of that ticket, or
	''' -1 when none exists.
	''' </summary>
	Public Shared Function UploadDocument(ds As TORTERIODataSource, ticketID As Integer, bezeichnung As String, data As Byte(), userId As Integer, ticketUID As Guid, filename As String, schlagwoerter As String) As Integer
		Dim strSQL As String = "INSERT INTO TORTERIO_dox.OT_FILE_UPLOAD (TicketID, Bezeichnung, Datei, CRDAT, CRUID, Filename, GUID,  Schlagwoerter) VALUES (@tid, @bez, @file, GETDATE(), @uid, @fnam, @guid, @swort)"
		Dim params As New List(Of System.Data.Common.DbParameter)
		params.Add(ds.GetNewParameter("@tid", ticketID))
		params.Add(ds.GetNewParameter("@bez", bezeichnung))
		params.Add(ds.GetNewParameter("@file", data))
		params.Add(ds.GetNewParameter("@uid", userId))
		params.Add(ds.GetNewParameter("@fnam", filename))
		' The GUID column receives the ticket UID, so every document uploaded here for one ticket
		' shares that value.
		params.Add(ds.GetNewParameter("@guid", ticketUID))
		' Blank keywords are stored as NULL.
		params.Add(ds.GetNewParameter("@swort", If(Not String.IsNullOrWhiteSpace(schlagwoerter), CObj(schlagwoerter), DBNull.Value)))

		ds.ExcecuteNonQuery(strSQL, params.ToArray)

		' Takes the highest ID for the ticket as the new document's ID.
		strSQL = "select Max(ID) as LatestDocId from TORTERIO_DOX.OT_FILE_UPLOAD where TicketID = @ticketID" & vbCrLf
		Dim latestDocId As Object = ds.GetValue(strSQL, New System.Data.Common.DbParameter() {ds.GetNewParameter("@ticketID", ticketID)})
		Return CInt(If(IsDBNull(latestDocId), -1, latestDocId))
	End Function

	<WebApiBase.WebFunction("ticket", securityType:=WebApiBase.WebFunction.WebSecurityType.Authenticated, securityFuncName:="CanUserAccessType")>
	Public Shared Function GetPrivateElektrogeraete(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableTypeUID> type As Guid) As DataTable
		' Lists private electrical devices with a name made of device kind, owner name and number.
		' The kind is the first flag that is not 0, in the order shown, and the whole name falls
		' back to '' when any part is NULL.
		Dim strSQL As String = "select   el.HID,ISNULL(" & vbCrLf
		strSQL &= "case when elart_kaffee <> 0 then 'Kaffeemaschine' else" & vbCrLf
		strSQL &= "case when elart_wasserkocher  <> 0 then 'Wasserkocher' else" & vbCrLf
		strSQL &= "case when elart_kuehlschrank  <> 0 then 'Kühlschrank' else" & vbCrLf
		strSQL &= "case when elart_radio  <> 0 then 'Radio' else" & vbCrLf
		strSQL &= "case when elart_tischlampe <> 0 then 'Tischlampe' else" & vbCrLf
		strSQL &= "case when elart_benutzer  <> 0 then ELART_BENUTZER_TEXT else" & vbCrLf
		' The number is the text after the last '-' of the HID: for "X-PRIVAT-0042", reversing
		' gives the first '-' at position 5, so the right 4 characters "0042" are taken.
		strSQL &= "'' end end end end end end + ', ' + pers_name + ',Nummer: ' +  right(el.hid,charindex('-',reverse(el.hid))-1),'') as FullName" & vbCrLf
		strSQL &= "from torterio_dox.OT_INTERNE_ELPRUEF as el" & vbCrLf
		strSQL &= "inner join torterio_dox.PIDX as pidx on el.uid=pidx.UID" & vbCrLf
		strSQL &= "left join t_fms_person as pers on replace(PERS_PNR,';','') = pers.PNR" & vbCrLf
		strSQL &= "left join (select pers.dstnrzk from ixuser as ix" & vbCrLf
		' The derived table dst holds the current user's department code and is joined to every
		' row through 1=1.
		strSQL &= "inner join T_FMS_Person as pers on ix.pnr=pers.pnr where ix.id=@uid) as dst on 1=1  where el.hid like '%PRIVAT-%' and el.hid is not null and TORTERIO_DOX.GetFullElementName(el.HID, ' - ', 0) is not null and pidx.INTEND=3 and pidx.[state]=10  and (   TORTERIO_DOX.GetHIDPart(el.hid,1,1) in (select distinct rkv_key from fmsProject as pro" & vbCrLf
		strSQL &= "left join (" & vbCrLf
		strSQL &= vbTab & "select distinct fmsProject.Id as IDZ from fmsProject" & vbCrLf
		strSQL &= vbTab & "left join ixXTab on fmsProject.Id=ixXTab.Id1" & vbCrLf
		strSQL &= vbTab & "where (ixXTab.xid=4 and id2 in (select id2 from ixXTab where Id1=@uid and XId=1))" & vbCrLf
		strSQL &= ") as fmsAssign on pro.Id=fmsAssign.IDZ" & vbCrLf
		strSQL &= "right join T_LIEGENSCHAFT as lieg on lieg.LIEGID=pro.RKV_KEY" & vbCrLf
		' AND binds tighter than OR here: a device is listed when its first HID part is a
		' Liegenschaft of the user's groups and not one of the four excluded keys, or when its
		' owner's department equals the user's.
		strSQL &= "where fmsAssign.IDZ is not null and LEN(RKV_KEY)=6) and torterio_dox.GetHIDPart(el.hid,1,1) not in ('001111','001112','001118','001119') or pers.DSTNRZK = dst.DSTNRZK) " & vbCrLf
		strSQL &= "order by right(el.hid,charindex('-',reverse(el.hid))-1)" & vbCrLf
		Return ds.RunQuery(strSQL, ds.GetNewParameter("@uid", security.CurrentUser.ID))
	End Function

	<WebApiBase.WebFunction("ticket")>
	Public Shared Function GetPNRforPrivElektrogeraet(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, hid As String) As String
		' The owner PNR with ';' removed, or Nothing when no device has this HID.
		Dim strSQL As String = "select replace(PERS_PNR,';','') as PNR from torterio_dox.OT_INTERNE_ELPRUEF as el where el.HID = @hid"
		Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@hid", hid))
		If dt?.Rows?.Count > 0 Then
			Return dt.Rows(0)("PNR").ToString
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Describes one list column for the web client, filled by GetTicketColumns and
	''' GetTicketColumnsProperties.
	''' </summary>
	Public Class TicketColumn
		Public Property FieldName As String
		Public Property SortOrder As String
		Public Property Sortproperty As String
		Public Property Sorted As Boolean
		Public Property DisplayName As String
		Public Property i18nKey As String
		Public Property Width As String
		Public Property Importance As String
		Public Property AutoPopinWidth As Single
		Public Property Bold As String
		Public Property Converter As String
		''' <summary>
		''' Created in GetTicketsWithRechte from the Converter name and used to rewrite that
		''' column's values.
		''' </summary>
		Public Property ConverterInstance As System.Windows.Data.IValueConverter
	End Class

	''' <summary>
	''' Setting names read per ticket type from the SETTINGS table, with typed readers.
	''' </summary>
	Public Class TicketSettings
		Public Const ListeTitel As String = "Liste_Titel"
		Public Const ListeColumns As String = "Ticket_Liste_Columns"
		Public Const ListeColumnsProperties As String = "Ticket_Liste_Columns_Properties"
		Public Const AllowedCategories As String = "TicketAllowedCategories"
		Public Const IgnoreRechte As String = "Ticket_Ignore_Rechte"
		Public Const Editable As String = "Ticket_Editable"
		Public Const EditableStatus As String = "Ticket_EditableStatus"
		Public Const AllowDocUploadIfAuftrag As String = "TicketAllowDocUploadIfAuftrag"
		Public Const DisableDocuments As String = "Ticket_Disable_Documents"
		Public Const OnSaveStatus As String = "Ticket_OnSave_Status"
		Public Const Schlagwort As String = "Ticket_Schlagwort"
		Public Const NeuButtonLabelKey As String = "Ticket_NeuButtonLabelKey"
		Public Const TicketSingleButton As String = "Ticket_Single_Button"
		Public Const NoLabelDoppelpunkte As String = "Ticket_NoLabelDoppelpunkte"
		Public Const TicketIndexUntertitel As String = "Ticket_Untertitel"
		Public Const Ticketing_LiegenschaftenAusblenden As String = "Ticketing_LiegenschaftenAusblenden"
		Public Const Ticket_NeuKeinRaum As String = "Ticket_NeuKeinRaum"
		Public Const WebMask As String = "Ticket_Web_Mask"
		Public Const RedirectURL As String = "APPSPACE_URL"
		Public Const VBHTML As String = "APPSPACE_VBHTML"
		Public Const UseResponsiveTable As String = "Ticket_UseResponsiveTable"
		Public Const ShowInRoomTickets As String = "Ticket_ShowInRoomTickets"

		''' <summary>
		''' Returns the first VALUE for KEY, name and type, or defaultValue when no row exists.
		''' </summary>
		Public Shared Function GetString(ds As TORTERIODataSource, type As Guid, name As String, Optional defaultValue As String = "") As String
			Dim strSQL As String = "SELECT * FROM TORTERIO_DOX.SETTINGS WHERE [KEY]=@key AND NAME=@name AND TYPE_UID=@typeUID"
			Dim key As String = "Ticketsystem"
			' VBHTML settings are stored under a different key than the other ticket settings.
			If name = VBHTML Then key = "Ticketsystem_Maske"
			Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@key", key), ds.GetNewParameter("@name", name), ds.GetNewParameter("@typeUID", type))
			Dim value As String = defaultValue
			If dt?.Rows?.Count > 0 Then
				value = CStr(dt.Rows(0)("VALUE"))
			End If
			Return value
		End Function

		''' <summary>
		''' The default is passed as "True" or "False", so a missing row parses back to it; stored
		''' text other than true or false in any case, such as "1", also gives the default.
		''' </summary>
		Public Shared Function GetBool(ds As TORTERIODataSource, type As Guid, name As String, Optional defaultValue As Boolean = False) As Boolean
			Dim value As String = GetString(ds, type, name, CStr(defaultValue))
			Dim result As Boolean = defaultValue
			If Boolean.TryParse(value, result) Then
				Return result
			Else
				Return defaultValue
			End If
		End Function

		''' <summary>
		''' Parses as Integer; missing or non-numeric values give defaultValue, which is -1 unless
		''' given.
		''' </summary>
		Public Shared Function GetInt(ds As TORTERIODataSource, type As Guid, name As String, Optional defaultValue As Integer = -1) As Integer
			Dim value As String = GetString(ds, type, name, CStr(defaultValue))
			Dim result As Integer = defaultValue
			If Integer.TryParse(value, result) Then
				Return result
			Else
				Return defaultValue
			End If
		End Function
	End Class

End Class
