' Serves order (Auftrag) data to web callers and decides who may open an order. It groups orders
' into planning calendar rows, returns an order's mask, data and controls, and adds positions.
' When no order ID is given and the area allows it, it creates a new order from a template.
' GetBereichFromAuftrag resolves an order's area from the order itself, then from the row given by
' GetAuftragGrandParentId, then from the caller's default. GetAuftragDetails and
' IsAllowedAuftragsMaskeAllowNew both rely on it, so area checks use the order's stored area
' whenever the order has one. For area 6000 under one configured customer name, GetAuftragDetails
' also picks a scroll group from the first sub-order the user may write.
Partial Public Class FMAuftragsverwaltung

	''' <summary>
	''' Loads orders through GetAuftraegeWeb with the same filters and returns one
	''' PlanningCalendarRow per group key, with each order becoming one appointment in every group
	''' it belongs to. For Keine, or any value the Select does not list, groupColumn stays Nothing.
	''' In VB, Nothing = String.Empty is True, so every row then lands in the single "$empty" group.
	''' </summary>
	<WebApiBase.WebFunction("auftrag")>
	Public Shared Function GetAuftraegForCalendarWeb(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableBereichID()> Optional bereich As Integer = -1, Optional ausfuehrende As List(Of String) = Nothing, Optional status As List(Of Integer) = Nothing, Optional jahre As List(Of Integer) = Nothing, Optional liegIds As List(Of String) = Nothing, Optional dateFrom As String = "", Optional dateTo As String = "", Optional rollStatusList As List(Of String) = Nothing, Optional KategorieListIds As List(Of Integer) = Nothing, Optional includeSubAtv As Boolean = False, Optional calendarResourceGroup As CalendarResourceGroupEnum = CalendarResourceGroupEnum.Keine) As List(Of PlanningCalendarRow)

		Dim tmpDict As Dictionary(Of String, Object) = GetAuftraegeWeb(ds, security, bereich, ausfuehrende, status, jahre, liegIds, dateFrom, dateTo, rollStatusList, KategorieListIds, includeSubAtv)
		Dim auftragsDaten As DataTable = tmpDict("AuftragsDaten")
		Dim retList As New List(Of PlanningCalendarRow)
		Dim retDict As New Dictionary(Of String, PlanningCalendarRow)
		Dim isMultiValue As Boolean
		Dim groupColumn As String = Nothing

		Select Case calendarResourceGroup
			Case CalendarResourceGroupEnum.Standort
				groupColumn = "Standort"
			Case CalendarResourceGroupEnum.Auftraggeber
				groupColumn = "Auftraggeber"
				' Multi-value columns hold semicolon-separated keys, so an order whose cell is
				' "A;B" appears under both A and B. Single-value columns use the whole cell as one
				' key.
				isMultiValue = True
			Case CalendarResourceGroupEnum.Bearbeiter
				groupColumn = "Bearbeiter"
				isMultiValue = True
			Case CalendarResourceGroupEnum.Ausfuehrende
				groupColumn = "Ausfuehrende"
				isMultiValue = True
			Case CalendarResourceGroupEnum.Kurztitel
				groupColumn = "Kurztitel"
				isMultiValue = False
		End Select

		Dim groupDict As New Dictionary(Of String, List(Of DataRow))
		Dim tmpGroupedStrings As New List(Of String)

		For Each row As DataRow In auftragsDaten.Rows
			Dim keys As String = If(groupColumn = String.Empty, String.Empty, row(groupColumn).ToString())
			tmpGroupedStrings.Clear()
			If keys <> String.Empty Then
				If isMultiValue Then
					Dim splitted() As String = keys.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
					tmpGroupedStrings.AddRange(splitted)
				Else
					tmpGroupedStrings.Add(keys)
				End If
			Else
				' Rows with an empty group cell are collected under this fixed key and get no
				' title below.
				tmpGroupedStrings.Add("$empty")
			End If
			For Each part As String In tmpGroupedStrings
				If groupDict.ContainsKey(part) = False Then groupDict.Add(part, New List(Of DataRow))
				groupDict(part).Add(row)
			Next
		Next

		For Each key As String In groupDict.Keys
			Dim newRow As New PlanningCalendarRow
			Select Case calendarResourceGroup
				Case CalendarResourceGroupEnum.Standort
					' The key must be at least six characters long, because its first six
					' characters are passed to GetLiegDaten; a shorter key makes Substring throw.
					newRow.Title = FMRKVLayer.GetRoomName(ds, key, True, "")
					newRow.Text = FMLiegenschaftsLayer.GetLiegDaten(ds, key.Substring(0, 6), False, True)
				Case CalendarResourceGroupEnum.Auftraggeber, CalendarResourceGroupEnum.Ausfuehrende, CalendarResourceGroupEnum.Bearbeiter
					' Kurztitel and "$empty" groups match no case here, so their rows have neither
					' Title nor Text set.
					newRow.Title = FMPerson.PNRs2Names(ds, key, ";")


			End Select
			Dim stConv As New StatusTextConverter(ds)
			Dim kategorieDict As New Dictionary(Of Integer, String)
			' Category rows are indexed by ID, and the first row wins if an ID repeats. The lookup
			' turns each order's Kategorie into a colour.
			Dim kategorieAllRowsDict As New Dictionary(Of Integer, DataRow)
			Dim kategorien As DataTable = GetKategorien(ds, bereich)
			For Each kItem In kategorien.Rows
				If Not kategorieAllRowsDict.ContainsKey(kItem("ID")) Then
					kategorieAllRowsDict.Add(kItem("ID"), kItem)
				End If
			Next

			For Each row As DataRow In groupDict(key)
				Dim newCalendarAppointment As New CalendarAppointment
				Dim startDate As Date? = If(IsDBNull(row("Beginndatum")), Nothing, row("Beginndatum"))
				Dim endDate As Date? = If(IsDBNull(row("Endedatum")), Nothing, row("Endedatum"))
				Dim crdat As Date? = If(IsDBNull(row("CRDAT")), Nothing, row("CRDAT"))
				' A missing start date falls back to the creation date. If both are DB null,
				' startDate.Value throws.
				If Not startDate.HasValue Then startDate = crdat
				newCalendarAppointment.StartDate = startDate.Value
				' Without an end date, each view gets its own default length. For a start of 1
				' March, the week view ends 3 March, the month view 9 March and the year view 15
				' April.
				newCalendarAppointment.EndDateWeek = If(endDate.HasValue, endDate, startDate.Value.AddDays(2)).Value
				newCalendarAppointment.EndDateMonth = If(endDate.HasValue, endDate, startDate.Value.AddDays(8)).Value
				newCalendarAppointment.EndDateYear = If(endDate.HasValue, endDate, startDate.Value.AddDays(45)).Value


				Dim statusText = stConv.Convert(row("StatusNum"), Nothing, Nothing, Nothing)


				Dim kat As Object = row("Kategorie")

				' Appointments are white unless the order's category exists in the lookup and has
				' a non-null Color.
				Dim handlcolor As String = "#FFFFFF"
				If Not IsDBNull(kat) Then
					Dim katItem As DataRow = Nothing
					If kategorieAllRowsDict.TryGetValue(CInt(kat), katItem) Then

						If Not IsDBNull(katItem("Color")) Then
							handlcolor = katItem("Color")
						End If
					End If
				End If
				' The title reads as the order number, a comma, then the converted status text.
				newCalendarAppointment.Title = row("Auftragsnummer") & ", " & statusText

				newCalendarAppointment.Text = row("Kurztitel").ToString()

				newCalendarAppointment.Description = row("Langtitel").ToString()
				newCalendarAppointment.Type = row("StatusNum").ToString()
				newCalendarAppointment.BaseElementType = "Auftrag"
				newCalendarAppointment.BaseElementID = CInt(row("ID").ToString())
				newCalendarAppointment.StatusColor = handlcolor

				newRow.Appointments.Add(newCalendarAppointment)
			Next
			retList.Add(newRow)
		Next

		Return retList
	End Function

	''' <summary>
	''' Returns the order's own Bereich when it is set. If it is null and the order has a ParentID,
	''' it returns the Bereich of the row from GetAuftragGrandParentId. In every other case it
	''' returns defaultBereich. The auftrag argument receives the order row in both found branches,
	''' even when the grandparent has no area. It is left unchanged when the ID is -1 or less, when
	''' the order is missing, or when both Bereich and ParentID are null.
	''' </summary>
	Private Shared Function GetBereichFromAuftrag(ds As XMLStructure.TORTERIODataSource, auftragid As Integer, defaultBereich As Integer, Optional ByRef auftrag As DataRow = Nothing) As Integer
		If auftragid > -1 Then
			Dim atvDt As DataRow = GetAuftragFromID(ds, auftragid)?.Row
			If Not atvDt Is Nothing AndAlso IsDBNull(atvDt("Bereich")) = False Then
				auftrag = atvDt
				Return atvDt("Bereich")
			ElseIf Not atvDt Is Nothing AndAlso IsDBNull(atvDt("Bereich")) AndAlso IsDBNull(atvDt("ParentID")) = False Then
				Dim parAuftragId As Integer = GetAuftragGrandParentId(ds, auftragid)
				Dim parRow As DataRow = GetAuftragFromID(ds, parAuftragId)?.Row
				auftrag = atvDt
				If Not parRow Is Nothing AndAlso IsDBNull(parRow("Bereich")) = False Then
					Return parRow("Bereich")
				End If
			End If
		End If
		Return defaultBereich
	End Function


	''' <summary>
	''' Returns the first five characters of the current user's external person number. It returns
	''' "" when no value is found, when the value is DB null, or when it starts with the fixed
	''' prefix checked here.
	''' </summary>
	Private Shared Function GetVELDALIXUserKostFilter(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As String
		Dim KostObj As Object = ds.GetValue("select LEFT(pers.PNRExtern, 5) from ixUser ixu
			inner join T_FMS_Person pers on ixu.PNR = pers.PNR
			where ixu.Id = @id", ds.GetNewParameter("@id", security.CurrentUser.ID))
		If Not IsNothing(KostObj) AndAlso Not IsDBNull(KostObj) AndAlso Not KostObj.ToString().StartsWith("00034") Then Return KostObj.ToString()
		Return ""

	End Function

	<WebApiBase.WebFunction("liegenschaftsuebersicht")>
	Public Shared Function GetLiegenschaftForLiegenschafgtsuebersicht(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, liegId As String)
		Dim query As String = "Select * from T_LIEGENSCHAFT where LIEGID = @liegid"
		Dim result As DataTable = ds.RunQuery(query, ds.GetNewParameter("@liegid", liegId))
		' Returns the first matching property row; an ID with no row makes Rows.Item(0) throw.
		Return result.Rows.Item(0)
	End Function


	''' <summary>
	''' With an order ID, this resolves the order's area and row. Without one, it creates, saves and
	''' then uses a new order, but only if the area allows new orders and has at least one template
	''' order; the first template's ID is the source. If neither path runs, AtvDaten stays Nothing
	''' and the mask is chosen by area.
	''' </summary>
	<WebApiBase.WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaskeAllowNew")>
	Public Shared Function GetAuftragDetails(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableBereichID()> Optional bereich As Integer = -1, <WebApiBase.SecurableAuftragID()> Optional auftragid As Integer = -1) As Dictionary(Of String, Object)

		Dim AtvDaten As DataRow = Nothing
		Dim retVal As New Dictionary(Of String, Object)

		Dim customerName As String = FMWebLayer.GetWebConfigProperty(ds, "RKVView_CustomerName", "")

		If auftragid > -1 Then
			bereich = GetBereichFromAuftrag(ds, auftragid, bereich, AtvDaten)
		Else
			'prüfen, ob bereich AllowNew hat
			Dim bereichDT = GetBereich(ds, bereich)
			If Not bereichDT Is Nothing AndAlso bereichDT.Rows.Count > 0 AndAlso bereichDT.Rows(0)("AllowNewAuftrag") Then
				'Template Auftrag suchen
				Dim auftragTemplateParentId As Integer = -1
				Dim TemplateAuftraege As DataTable = GetTemplateAuftraege(ds, bereich)
				If TemplateAuftraege?.Rows?.Count > 0 Then
					auftragTemplateParentId = TemplateAuftraege.Rows(0)("ID")
				End If
				If auftragTemplateParentId > -1 Then
					Dim statusNum As Integer? = GetBereichAssignedKey(ds, "NewStatus", "StatusNum", bereich)
					' A Nothing from GetBereichAssignedKey makes this comparison Nothing, which If
					' treats as False, so Nothing is passed on. A value of -1 or less is also
					' turned into Nothing.
					If statusNum <= -1 Then statusNum = Nothing
					auftragid = CreateAuftragFromTemplate(ds, auftragTemplateParentId, statusNum, security.CurrentUser.ID)
					bereich = GetBereichFromAuftrag(ds, auftragid, bereich, AtvDaten)
					' For area 6000 under the configured customer name, the new order is
					' pre-filled before saving: the current user becomes the client, the short
					' title is emptied, and anweisungen gets the user's cost filter.
					If bereich = 6000 AndAlso customerName = "VELDALIX" Then
						AtvDaten("auftraggeber") = security.CurrentUser.PNR
						AtvDaten("kurztitel") = ""
						AtvDaten("anweisungen") = GetVELDALIXUserKostFilter(ds, security)
					End If
					SaveAuftrag(ds, AtvDaten, security.CurrentUser.ID)
				End If
			End If
		End If

		Dim mask As DataRow
		If auftragid > -1 Then
			mask = FMWebLayer.GetMaskForAuftrag(ds, auftragid)
		Else
			mask = FMWebLayer.GetMaskForAuftragsBereich(ds, bereich)
		End If
		Dim retMask As Dictionary(Of String, Object) = FMWebLayer.PrepareDataRow(mask)
		Dim controls As DataTable = Nothing
		Dim scrollGroup_tw As String = ""

		If Not mask Is Nothing Then
			controls = FMWebLayer.GetMaskControls(ds, mask("MASK_ID"))


			Dim retparams As New Dictionary(Of String, Object)
			Dim maskParams As DataTable = FMWebLayer.GetMaskParams(ds, mask("MASK_ID"))

			If maskParams?.Rows?.Count > 0 Then
				For Each tmpRow In maskParams.Rows
					' Duplicate mask parameter keys keep their first value.
					If retparams.ContainsKey(tmpRow("Key")) = False Then
						retparams.Add(tmpRow("Key"), tmpRow("Value"))
					End If
				Next
			End If
			retMask.Add("params", retparams)
			retMask.Add("groupparams", FMWebLayer.GetMaskGroupParameters(ds, mask("MASK_ID").ToString()))

			' When the mask names a read-tracking column, opening the order records the current
			' user as a reader.
			If Not IsNothing(mask("ReadUsersColumn")) AndAlso Not String.IsNullOrWhiteSpace(mask("ReadUsersColumn").ToString()) Then
				MarkATVAsRead(ds, AtvDaten, security.CurrentUser.ID, mask("ReadUsersColumn").ToString())
			End If
		End If

		' The scroll group is only chosen when the user lacks write rights on the order itself.
		' Each control of type VELDALIX_BASubAuftrag maps its DATA_FIELD to the first three
		' characters of its CTRL_GROUP. A duplicate DATA_FIELD makes Add throw, and a CTRL_GROUP
		' shorter than three characters makes Substring throw.
		If Not controls Is Nothing AndAlso bereich = 6000 AndAlso customerName = "VELDALIX" AndAlso auftragid > -1 Then
			Dim gruppenZuordnung As New Dictionary(Of String, String)
			Dim atvUserRechte = GetBAWriteRechteList(ds, security, auftragid)

			If atvUserRechte.ContainsKey(auftragid) = False OrElse atvUserRechte(auftragid) = False Then
				For Each cRow In controls.Rows
					If cRow("CTRL_TYPE") = "VELDALIX_BASubAuftrag" Then
						gruppenZuordnung.Add(cRow("DATA_FIELD"), cRow("CTRL_GROUP").ToString().Substring(0, 3))
					End If
				Next

				Dim subAtvs As DataTable = GetAuftragSubAuftraege(ds, security, auftragid)

				Dim selectorStr As String = ""

				' The first sub-order the user may write, either directly or through any of its
				' positions, supplies the text after the last "." of its order number. For
				' example, "A1.B2.07" gives "07". If no control has "07" as its DATA_FIELD, or no
				' sub-order qualifies, scrollGroup stays "".
				If subAtvs?.Rows.Count > 0 Then
					For Each sRow In subAtvs.Rows
						Dim writeRight As Boolean = (atvUserRechte.ContainsKey(sRow("ID")) AndAlso atvUserRechte(sRow("ID")) = True)
						If writeRight = False Then
							'check ob scrollgroup user rechte hat
							'check if any position has write rights
							Dim positionsDt As DataTable = GetPositions(ds, sRow("ID").ToString())
							If positionsDt?.Rows.Count > 0 Then
								For Each pRow In positionsDt.Rows
									If atvUserRechte.ContainsKey(pRow("ID")) AndAlso atvUserRechte(pRow("ID")) = True Then
										writeRight = True
										Exit For
									End If
								Next
							End If
						End If
						If writeRight = True Then
							selectorStr = sRow("Auftragsnummer").ToString().Substring(sRow("Auftragsnummer").ToString().LastIndexOf(".") + 1)
							Exit For
						End If
					Next
				End If
				If gruppenZuordnung.ContainsKey(selectorStr) Then
					scrollGroup_tw = gruppenZuordnung(selectorStr)
				End If
			End If
		End If

		' The inherited policy's group level drives two flags below: a level of 100 or less counts
		' as admin, and 200 or less may reopen a closed status.
		Dim vPolly As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)
		Dim retData As Dictionary(Of String, Object) = FMWebLayer.PrepareDataRow(AtvDaten)

		' A configured column can supply the mask title; it is used only when the order data
		' contains that column.
		Dim auftragTitleColumn As String = FMWebLayer.GetWebConfigProperty(ds, "RKVView_PropertyValueAsAuftragTitle", String.Empty)
		If auftragTitleColumn <> String.Empty AndAlso retData.ContainsKey(auftragTitleColumn) Then
			retMask("title_key") = retData(auftragTitleColumn)
		End If

		Dim u = TORTERIO.BLL.Documents.Comments.GetCommentAssignKeyForAuftrag(ds, retData("auftragsnummer"))
		retData.Add("commentAssignKey", u.Assignkey)
		retData.Add("commentAssignType", u.Assigntype)

		retVal.Add("data", retData)
		retVal.Add("mask", retMask)
		retVal.Add("status", FMWebLayer.PrepareDataTable(GetStatus(ds, bereich, False)))

		retVal.Add("controls", FMWebLayer.PrepareDataTable(controls))

		retVal.Add("isAdmin", Not IsNothing(vPolly) AndAlso vPolly.GroupLevel <= 100)
		retVal.Add("canClosedStatusOpen", Not IsNothing(vPolly) AndAlso vPolly.GroupLevel <= 200)

		retVal.Add("scrollGroup", scrollGroup_tw)

		Return retVal

	End Function


	<WebApiBase.WebFunction("auftrag")>
	Public Shared Function GetAuftragCommentTypesKeys(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, auftragNummer As String)

		Dim xt = TORTERIO.BLL.Documents.Comments.GetCommentAssignKeyForAuftrag(ds, auftragNummer)
		Return New With {.commentAssignKey = xt.Assignkey, .commentAssignType = xt.Assigntype}
	End Function

	<WebApiBase.WebFunction("auftrag", securityFuncName:="IsAllowedAuftragsMaskeAllowNew")>
	Public Shared Function SaveAuftragPosition(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase,
											   <WebApiBase.SecurableBereichID()> bereich As Integer,
											   <WebApiBase.SecurableAuftragID()> auftragid As Integer, bemerkung As String, statusNum As Integer,
											   kurztitel As String) As Integer
		'problem bereich ist der bereich des ParentAuftrags, nicht der der position

		Dim posNr As String = NextPosNr(ds, auftragid)
		' Numbers the position with NextPosNr under auftragid, inserts it with mostly empty
		' fields, and returns the new position ID.
		Dim posId = InsertPosition(ds, posNr, kurztitel, bemerkung, "", "", statusNum, "", security.CurrentUser.ID, Nothing, "", "", Nothing, auftragid)
		Return posId

	End Function


	''' <summary>
	''' Appends the user ID and a ";" to the semicolon-separated list in readColumn, then writes the
	''' list back to ATV_Auftrag by ID. A row whose list is "12;" and user 7 becomes "12;7;". A user
	''' already in the list causes no write, so repeated opens add no duplicates.
	''' </summary>
	Private Shared Sub MarkATVAsRead(ds As XMLStructure.TORTERIODataSource, atvRow As DataRow, userId As Integer, readColumn As String)
		If String.IsNullOrWhiteSpace(readColumn) Then
			Return
		End If

		Dim atvId As Object = atvRow("ID")

		Dim assignedReadUsers As Object = atvRow(readColumn)

		Dim currentReadUsers As String = ""

		If Not IsNothing(assignedReadUsers) Then
			currentReadUsers = assignedReadUsers.ToString()
		End If

		If atvId > -1 AndAlso
			Not currentReadUsers.Split(";"c).Contains(userId.ToString()) Then
			currentReadUsers += userId & ";"
			Dim intMgr As New InsertUpateManager(ds, "ATV_Auftrag")
			intMgr.AddDataParameter(readColumn, currentReadUsers)
			intMgr.AddWhereParameter("ID", atvId)
			intMgr.PerformUpdate()
		End If

	End Sub

	''' <summary>
	''' Checks permission on the row returned for GetAuftragGrandParentId rather than on auftragid
	''' itself, and denies access when that row is not found.
	''' </summary>
	Public Shared Function IsAllowedAuftrag(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableAuftragID()> Optional auftragid As Integer = -1) As Boolean
		Dim parAuftragId As Integer = GetAuftragGrandParentId(ds, auftragid)
		Dim row As DataRow = GetAuftragFromID(ds, parAuftragId)?.Row
		If row Is Nothing Then Return False
		Return IsAllowedAuftragInternal(ds, security, row, Nothing)
	End Function

	''' <summary>
	''' The checks run in a fixed order. StatusNum 999 denies access even to admins, and a group
	''' level of 100 or less then allows it. Otherwise the user passes as last changer or creator,
	''' or, for levels 200 to 699 with a location, through read or write rights on the location's
	''' project. As a last step the user passes if assigned to the order or its children.
	''' </summary>
	Private Shared Function IsAllowedAuftragInternal(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, row As DataRow, pnrAssignedPreCache As Dictionary(Of Integer, HashSet(Of String))) As Boolean
		If row("StatusNum") = 999 Then Return False
		Dim writeRights = (row("CHUID") = security.CurrentUser.ID OrElse row("CRUID") = security.CurrentUser.ID)

		Dim secpol = security.GetInheritedSecPolicy(ProvidedName)
		If secpol.GroupLevel <= 100 Then Return True

		If Not writeRights AndAlso row("Standort").ToString() <> String.Empty Then
			If secpol.GroupLevel >= 200 AndAlso secpol.GroupLevel < 700 Then
				'PIDs
				Dim Standort As String = row("Standort").ToString()
				' The project-dependent policy is looked up with at most the first 14 characters
				' of the location.
				If Standort.Length > 14 Then
					Standort = Left(Standort, 14)
				End If
				Dim piSecPol As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(ProvidedName, Standort)
				writeRights = writeRights OrElse (piSecPol.AllowRead OrElse piSecPol.AllowWrite)

			End If

		End If


		If Not writeRights Then
			If Not pnrAssignedPreCache Is Nothing Then
				' With a pre-cache, an order ID absent from it means no assignment, and the
				' database is not asked.
				writeRights = pnrAssignedPreCache.ContainsKey(row("id")) AndAlso pnrAssignedPreCache(row("id")).Contains(security.CurrentUser.PNR)
			Else
				writeRights = IsPNRAssignedInAuftragOrChilds(ds, row("ID"), security.CurrentUser.PNR)
			End If
		End If

		Return writeRights
	End Function

	''' <summary>
	''' Replaces the caller's area with the order's stored area before checking it. The order itself
	''' is checked only when an ID is given.
	''' </summary>
	Public Shared Function IsAllowedAuftragsMaskeAllowNew(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <WebApiBase.SecurableBereichID()> Optional bereich As Integer = -1, <WebApiBase.SecurableAuftragID()> Optional auftragid As Integer = -1) As Boolean
		bereich = GetBereichFromAuftrag(ds, auftragid, bereich)
		Return (IsAllowedBereich(ds, security, bereich) AndAlso (auftragid = -1 OrElse IsAllowedAuftrag(ds, security, auftragid)))
	End Function
End Class
