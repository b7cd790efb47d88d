' Builds the JsonMaengel result for the "baudoku" web function and maintains camera positions in
' DBO.T_FM_BAUDOKU_FOTOPOSITION. Rows from SelectMaengelForDokumentation are first trimmed by
' GetMangelBerechtigt. Each remaining row becomes a JsonMangel keyed by its MANGEL_UID string.
' Documents and, when configured, history rows are then attached by recovering that UID from each
' result row. In the Mobile App region, the insert overloads resolve file paths and an RKV ID
' before one shared insert, and the update overloads rewrite a row by POS_UID and stamp the
' current user as changer.
Imports System.Data.Common
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.BLL.WebAPI
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.Localization
Imports TORTERIO.XMLStructure
Partial Public Class FMBauDoku
	''' <summary>
	''' Security policy names read by GetMangelBerechtigt. When this policy allows reading, results
	''' are limited to rows whose FIRMA matches the user's own company.
	''' </summary>
	Public Const ProvidedNameRestrictToCompany As String = "Baudokumentation_RestrictToCompany"
	''' <summary>
	''' When readable, a row that has a Bereich is kept only if
	''' FMAuftragsverwaltung.IsAllowedBereich allows that Bereich.
	''' </summary>
	Public Const ProvidedNameRestrictToAuftragBereich As String = "Baudokumentation_RestrictToAuftragBereich"


	<WebFunction("baudoku")>
	Public Shared Function Get360DokuMaengelOnline(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, 'atv 
																  atvStatus As List(Of Integer), 'status
																  projectNr As List(Of Integer), 'projekt filter
																  art As List(Of Guid), 'mangelart
																  firma As List(Of Integer), 'firma filter
																  DateFrom As Date?, 'veranlassungs datum / createdon
																  DateTo As Date?, 'veranlassungs datum / createdon
																  gefaehrdung As List(Of Guid),
																  createUsers As List(Of Integer),
																  Optional showOpen As Boolean = True, Optional showDeleted As Boolean = False, Optional showClosed As Boolean = False, Optional showAusgbldt As Boolean = False, Optional viewInfo As String = Nothing, Optional additionalMangelUID As Guid = Nothing) As JsonMaengel
		' Rows are trimmed by permission before any JsonMangel is built, so documents and history
		' are only fetched for visible rows.
		Dim mangelTable As DataTable = SelectMaengelForDokumentation(ds, atvStatus, projectNr, art, firma, DateFrom, DateTo, gefaehrdung, createUsers, showOpen, showDeleted, showClosed, showAusgbldt, viewInfo, additionalMangelUID)
		mangelTable = GetMangelBerechtigt(ds, security, mangelTable)
		Dim ausgabe As New JsonMaengel
		' If the table is Nothing, the null-conditional comparison is not True, and an empty
		' JsonMaengel is returned.
		If mangelTable?.Rows.Count > 0 Then
			Dim idsRKVIDs As New List(Of String)
			Dim idsUids As New List(Of String)
			Dim project360 As Boolean = FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_VeranlassungsDatumAusATV", False)
			Dim historie As Boolean = FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_ShowMangelHistorie", False)

			For Each r As DataRow In mangelTable.Rows
				Dim mangel As New JsonMangel(r, project360)
				mangel.Documents = New Dictionary(Of Integer, String)
				mangel.IsOnline = True
				' Documents can be filed under two keys, so both are queried. For RKVID
				' "123456789" and UID g, the keys are "123456_g" and plain "g"; a shorter RKVID
				' adds only "g".
				If mangel.RKVID <> String.Empty AndAlso mangel.RKVID.Length >= 6 Then idsRKVIDs.Add(mangel.RKVID.Substring(0, 6) & "_" & mangel.UID.ToString)
				idsRKVIDs.Add(mangel.UID.ToString)
				idsUids.Add(mangel.UID.ToString)
				' Dictionary.Add throws if two rows share a MANGEL_UID.
				ausgabe.Maengel.Add(r("MANGEL_UID").ToString, mangel)
			Next
			Dim documents As DataTable = SelectMangelDocuments(ds, idsRKVIDs)
			If documents?.Rows.Count > 0 Then
				For Each r1 As Object In documents.Rows
					Dim rkv = r1.Item("RKVID").ToString
					' The UID is taken after the last underscore. For "123456_g" this gives "g".
					' For a plain "g", LastIndexOf returns -1, so the substring starts at 0 and
					' yields the whole string.
					Dim uid = rkv.Substring(rkv.LastIndexOf("_") + 1)
					If ausgabe.Maengel.ContainsKey(uid) = True Then
						Dim exMangel = ausgabe.Maengel.Item(uid)
						' A document ID is attached at most once per Mangel, even if it matched
						' under both key forms.
						If exMangel.Documents.ContainsKey(r1.Item("ID")) = False Then exMangel.Documents.Add(r1.Item("ID"), r1.Item("Name"))
					End If
				Next
			End If

			If historie Then
				Dim hTable As DataTable = QueryMangelHistory(ds, String.Join(",", idsUids))
				If hTable?.Rows.Count > 0 Then
					For Each r1 As Object In hTable.Rows
						' Parsing into a Guid and back normalises the text to the same format as
						' the dictionary key, so case or brace differences still match.
						Dim muid = New Guid(r1.Item("PrimaryKeyValue").ToString)
						Dim m = muid.ToString
						If ausgabe.Maengel.ContainsKey(m) = True Then
							Dim exMangel = ausgabe.Maengel.Item(m)
							exMangel.Historie.Add(FMWebLayer.PrepareDataRow(r1))
						Else
							' History rows without a matching Mangel are only logged and do not
							' stop the loop.
							LogHandler.LogError(GetType(FMBauDoku), "Mangel nicht gefunden: " & r1.Item("PrimaryKeyValue").ToString)
						End If

					Next

				End If
			End If
		End If

		Return ausgabe
	End Function


	Private Shared Function SelectMangelDocuments(ds As TORTERIODataSource, IDs As List(Of String)) As DataTable
		' A missing LaufzeitBis is replaced by tomorrow, so undated documents always pass. Dated
		' ones pass only while LaufzeitBis is later than now.
		Dim sqlstring = "select doc.id, doc.Name, doc.RKVID from ixDoc doc
			inner join T_DOC_EXT ext on ext.DocID = doc.ID
			where doc.RKVID in (select pnr from dbo.spSplitString(@ids,',')) and ext.CategoryID = " & 4000 & " and ext.WID = " & 1 & " and isnull(LaufzeitBis,DATEADD(DAY, 1, GETDATE())) > @patafix"
		' All IDs go in as one comma-joined parameter, which spSplitString splits on the server.
		Return ds.RunQuery(sqlstring, {ds.GetNewParameter("@patafix", Date.Now), ds.GetNewParameter("@ids", String.Join(",", IDs))})
	End Function

	Private Shared Function SelectMangelHistorien(ds As TORTERIODataSource, IDs As List(Of String)) As DataTable
		' Runs exactly the same query and parameters as SelectMangelDocuments.
		Dim sqlstring = "select doc.id, doc.Name, doc.RKVID from ixDoc doc
			inner join T_DOC_EXT ext on ext.DocID = doc.ID
			where doc.RKVID in (select pnr from dbo.spSplitString(@ids,',')) and ext.CategoryID = " & 4000 & " and ext.WID = " & 1 & " and isnull(LaufzeitBis,DATEADD(DAY, 1, GETDATE())) > @patafix"
		Return ds.RunQuery(sqlstring, {ds.GetNewParameter("@patafix", Date.Now), ds.GetNewParameter("@ids", String.Join(",", IDs))})
	End Function

	''' <summary>
	''' Removes rows from the passed table in place and returns that same table. Rows are left
	''' untouched when the table is empty or Nothing.
	''' </summary>
	Public Shared Function GetMangelBerechtigt(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, ByRef mangelData As DataTable) As DataTable

		If mangelData?.Rows.Count > 0 Then

			' Testing rights

			Dim secPolicy = security.GetInheritedSecPolicy(ProvidedName)
			Dim secPolicyComp = security.GetInheritedSecPolicy(ProvidedNameRestrictToCompany)
			Dim secPolAuftragBereich = security.GetInheritedSecPolicy(ProvidedNameRestrictToAuftragBereich)


			' Only users with GroupLevel above 100 are filtered; at 100 or below, every row is
			' kept.
			If secPolicy.GroupLevel > 100 Then
				Dim removeRows As New List(Of DataRow)
				' The company restriction takes precedence; when it applies, the project and
				' Bereich checks below are skipped entirely.
				If secPolicyComp.AllowRead = True Then
					' If no company is found for the user's PNR, every row is removed.
					Dim userFirma = FMFirmen.SelectFirmaByPNR(ds, security.CurrentUser.PNR)

					For Each c In mangelData.Rows
						If userFirma IsNot Nothing Then
							If Information.IsDBNull(c("FIRMA")) = False AndAlso c("FIRMA") = userFirma("AutoId") Then

							Else
								removeRows.Add(c)
							End If
						Else
							removeRows.Add(c)
						End If
					Next
				Else
					' Member projects are loaded once here but only consulted for GroupLevel 600
					' and above.
					Dim allprojects = FMProjektDigitaleBaustelle.GetProjectsMitglied(ds, security, Nothing)

					' Caches one IsAllowedBereich result per distinct Bereich, so each value is
					' checked only once per call.
					Dim bereichsRights As New Dictionary(Of Integer, Boolean)

					For Each c In mangelData.Rows
						Dim rkvid = c("RKV_ID").ToString

						Dim remove As Boolean = False
						' The first six characters of RKV_ID select the project-dependent policy.
						' Rows with a shorter RKV_ID are always removed.
						If rkvid.Length >= 6 Then
							rkvid = rkvid.Substring(0, 6)
							Dim bereich As Integer? = If(Information.IsDBNull(c("Bereich")), Nothing, c("Bereich"))

							Dim policy = security.GetInheritedSecPolicyProjectDependend(ProvidedName, rkvid)
							If policy.AllowRead Then
								If bereich.HasValue AndAlso secPolAuftragBereich.AllowRead Then
									If bereichsRights.ContainsKey(bereich.Value) = False Then bereichsRights.Add(bereich.Value, FMAuftragsverwaltung.IsAllowedBereich(ds, security, bereich.Value))
									If bereichsRights(bereich.Value) = False Then remove = True
								End If

								' Levels 101 to 599 need only the project policy and Bereich
								' check. From 600 upward, the row's Projektid must also be among
								' the member projects.
								If secPolicy.GroupLevel < 600 Then

								Else
									If Information.IsDBNull(c("Projektid")) = True Then
										remove = True
									Else
										' Builds a DataTable.Select filter from Projektid; no
										' match means the user is not a member, and the row is
										' removed.
										If allprojects.Select("AutoID = '" & c("Projektid").ToString & "'").Length = 0 Then
											remove = True
										End If
									End If

								End If
							Else
								remove = True
							End If
						Else
							remove = True
						End If
						If remove = True Then removeRows.Add(c)
					Next
				End If

				' Rows are collected first and removed afterwards, because removing them from Rows
				' inside the For Each would break the enumeration.
				If removeRows.Count > 0 Then
					For Each d In removeRows
						mangelData.Rows.Remove(d)
					Next
				End If

				' Commits the row states, so the returned table carries no pending changes.
				mangelData.AcceptChanges()
			End If
		End If

		Return mangelData

	End Function

#Region "Mobile App"

	''' <summary>
	''' Takes paths from the XMLDoc and the creator from the current user. The next RKV ID is
	''' derived from the document, point and 360 flag.
	''' </summary>
	Public Shared Function InsertKameraPosition(ds As XMLStructure.TORTERIODataSource, doc As XMLStructure.XMLDocument.XMLDoc,
										  x As Double, y As Double, rotation As Double, scale As Integer,
										  is360 As Boolean,
										  zuRKVID As String, gewerk As Integer?) As Guid
		Return InsertKameraPosition(ds, x, y, rotation, scale, is360, zuRKVID, gewerk, doc.DWGPath, doc.XMLPath, GetNextRkvId(doc, New TORTERIOPoint(x, y), is360), PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

	End Function


	''' <summary>
	''' Web variant: paths and creator ID are passed in explicitly, and the RKV ID is derived from
	''' floorID.
	''' </summary>
	Public Shared Function InsertKameraPositionWeb(ds As XMLStructure.TORTERIODataSource,
								  x As Double, y As Double, rotation As Double, scale As Integer,
								  is360 As Boolean,
								  zuRKVID As String, gewerk As Integer?,
								  dwgFullPath As String, dwfFullPath As String, floorID As String, cruid As Integer) As Guid
		Return InsertKameraPosition(ds, x, y, rotation, scale, is360, zuRKVID, gewerk, dwgFullPath, dwfFullPath, GetNextRkvId(ds, is360, floorID), cruid)

	End Function

	''' <summary>
	''' Shared insert that generates a new POS_UID and returns it, so callers can update the row
	''' later without querying it again.
	''' </summary>
	Public Shared Function InsertKameraPosition(ds As XMLStructure.TORTERIODataSource,
								  x As Double, y As Double, rotation As Double, scale As Integer,
								  is360 As Boolean,
								  zuRKVID As String, gewerk As Integer?,
								  dwgFullPath As String, dwfFullPath As String, rkvID As String, cruid As Integer) As Guid

		Dim dwgpath As String = String.Empty
		Dim xmlpath As String = String.Empty
		Dim dwgfile As String = String.Empty
		Dim xmlfile As String = String.Empty


		' Empty paths leave the path and name columns as empty strings.
		If dwgFullPath <> String.Empty Then
			dwgpath = IO.Path.GetDirectoryName(dwgFullPath)
			' The stored name always ends in ".dwg", whatever extension the input had.
			dwgfile = IO.Path.GetFileNameWithoutExtension(dwgFullPath) & ".dwg"
		End If

		If dwfFullPath <> String.Empty Then
			xmlpath = IO.Path.GetDirectoryName(dwfFullPath)
			' Two extensions are stripped, so "plan.dwf.xml" becomes "plan" and is stored as
			' "plan.dwf".
			xmlfile = IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(dwfFullPath)) & ".dwf"
		End If

		Dim symbolname = ""
		If is360 Then
			symbolname = Symbol360KameraName
		Else
			symbolname = SymbolKameraName
		End If

		' New UID
		Dim uid = Guid.NewGuid

		' Z and Z_REL are always 0, COORD_SYSTEM is "GG" and TEXTSCALE is 1; only the remaining
		' values come from the caller.
		Dim insertUp As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_FOTOPOSITION")
		insertUp.AddDataParameter("POS_UID", uid)
		insertUp.AddDataParameter("DWG_PATH", dwgpath)
		insertUp.AddDataParameter("DWG_NAME", dwgfile)
		insertUp.AddDataParameter("DWF_PATH", xmlpath)
		insertUp.AddDataParameter("DWF_NAME", xmlfile)
		insertUp.AddDataParameter("X", x)
		insertUp.AddDataParameter("Y", y)
		insertUp.AddDataParameter("Z", 0)
		insertUp.AddDataParameter("COORD_SYSTEM", "GG")
		insertUp.AddDataParameter("ZU_RKV_ID", zuRKVID)
		insertUp.AddDataParameter("RKV_ID", rkvID)
		insertUp.AddDataParameter("ZU_RKV_GEWERK_ID", gewerk)
		insertUp.AddDataParameter("Z_REL", 0)
		insertUp.AddDataParameter("ROTATION", rotation)
		insertUp.AddDataParameter("SYMBOL_NAME", symbolname)
		insertUp.AddDataParameter("SCALE", scale)
		insertUp.AddDataParameter("TEXTSCALE", 1)
		insertUp.AddCRParameters(cruid)
		insertUp.AddDataParameter("is360", is360)
		insertUp.PerformInsert()
		Return uid

	End Function

	''' <summary>
	''' Changes only the rotation of the row with posUID.
	''' </summary>
	Public Shared Sub UpdateKameraPosition(ds As XMLStructure.TORTERIODataSource, posUID As Guid, rotation As Double)
		Dim insertUp As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_FOTOPOSITION")
		insertUp.AddDataParameter("ROTATION", rotation)
		insertUp.AddCHParameters(PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
		insertUp.AddWhereParameter("POS_UID", posUID)
		insertUp.PerformUpdate()
	End Sub

	''' <summary>
	''' Moves the position and relinks it to another RKV ID and trade group, leaving rotation and
	''' its own RKV_ID unchanged.
	''' </summary>
	Public Shared Sub UpdateKameraPosition(ds As XMLStructure.TORTERIODataSource, posUID As Guid, x As Double, y As Double, zuRKVID As String, zuGewerkID As Integer?)
		Dim insertUp As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_FOTOPOSITION")
		insertUp.AddDataParameter("X", x)
		insertUp.AddDataParameter("Y", y)
		insertUp.AddDataParameter("ZU_RKV_ID", zuRKVID)
		insertUp.AddDataParameter("ZU_RKV_GEWERK_ID", zuGewerkID)
		insertUp.AddCHParameters(PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
		insertUp.AddWhereParameter("POS_UID", posUID)
		insertUp.PerformUpdate()
	End Sub


	''' <summary>
	''' Combines both updates and also rewrites the position's own RKV_ID.
	''' </summary>
	Public Shared Sub UpdateKameraPosition(ds As XMLStructure.TORTERIODataSource, posUID As Guid,
										   x As Double, y As Double, rotation As Double, RKVID As String,
										   zuRKVID As String, zuGewerkID As Integer?)
		Dim insertUp As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_FOTOPOSITION")
		insertUp.AddDataParameter("X", x)
		insertUp.AddDataParameter("Y", y)
		insertUp.AddDataParameter("ROTATION", rotation)
		insertUp.AddDataParameter("RKV_ID", RKVID)
		insertUp.AddDataParameter("ZU_RKV_ID", zuRKVID)
		insertUp.AddDataParameter("ZU_RKV_GEWERK_ID", zuGewerkID)
		insertUp.AddCHParameters(PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
		insertUp.AddWhereParameter("POS_UID", posUID)
		insertUp.PerformUpdate()
	End Sub

	Public Shared Function Get360KameraPositions(ds As XMLStructure.TORTERIODataSource, dwfName As String) As DataTable

		' There is no is360 filter, so both 360 and normal camera positions for the DWF name are
		' returned.
		Dim sql As String = "
													select * from T_FM_BAUDOKU_FOTOPOSITION
													where [DWF_NAME] = @dwfname
"
		Return ds.RunQuery(sql, {ds.GetNewParameter("@dwfname", dwfName)})

	End Function

	Public Shared Function Get360KameraPosition(ds As XMLStructure.TORTERIODataSource, posUid As Guid) As DataRow

		Dim sql As String = "select * from T_FM_BAUDOKU_FOTOPOSITION where POS_UID = @posuid"
		Dim tab = ds.RunQuery(sql, {ds.GetNewParameter("@posUid", posUid)})
		' Returns Nothing when no row matches or the query returns Nothing.
		If tab IsNot Nothing AndAlso tab.Rows.Count > 0 Then
			Return tab.Rows(0)
		End If
		Return Nothing
	End Function

#End Region

End Class
