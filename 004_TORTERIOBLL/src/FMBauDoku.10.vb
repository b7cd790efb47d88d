' Reads defect positions (Mangelpositionen) joined to their defects, filtered by plan file,
' document id, zu_rkv_id, file name or defect UID, and tags each row with a computed REF_TYPE
' label. Every SelectPosition overload builds the same query: position joined to defect, a key
' filter, then an optional reference-type filter that repeats the REF_TYPE CASE, and an optional
' exclusion of status 30. The web functions read a project's web plan row to list non-360 defect
' positions as Cam360 hot spots, to report plan paths for the 360 viewer, and to store a
' per-document angle correction. The enums supply the German labels that the SQL compares against.
#Region "Imports"

Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports TORTERIO.Localization
Imports TORTERIO.XMLStructure
Imports Microsoft.WindowsAPICodePack.Shell
Imports TORTERIO.BLL.WebApiBase

#End Region ' Imports

Partial Public Class FMBauDoku

	Partial Public Class MangelPosition
#Region "Selects"

		''' <summary>
		''' Matches positions by plan file name, defect UID and document id. dwfPath is first
		''' reduced to a bare .dwf name, so a path like "plans\A.dwg.dwf" is looked up as "A.dwf".
		''' </summary>
		Public Shared Function SelectPosition(ds As TORTERIODataSource, dwfPath As String, mangelUID As Guid, docid As Integer, refType As MangelPosRefType,
											  Optional loadDeleted As Boolean = False) As DataTable
			Dim sql As String = "select *" & vbCrLf
			' REF_TYPE gives 'Zeichnungsreferenz' when both DOC_ID and DATEINAME are null.
			' Otherwise IS360 = 1 gives '360° Fotoreferenz', and an IS360 of 0 or null gives
			' 'Fotoreferenz'. These strings equal the Description attributes of MangelPosRefType.
			sql &= ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
			sql &= "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
			sql &= "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf
			sql &= "where pos.dwf_name=@dwfname" & vbCrLf
			sql &= "and pos.MANGEL_UID=@pidxuid" & vbCrLf
			sql &= "and pos.DOC_ID=@docid" & vbCrLf

			' The CASE is repeated here because the REF_TYPE alias from the select list cannot be
			' referenced in the WHERE clause. Alle skips the filter. Punktwolke matches no row,
			' since the CASE never yields its label.
			If refType <> MangelPosRefType.Alle Then
				sql &= "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(Of MangelPosRefType)(refType) & "'" & vbCrLf
			End If
			' Status 30 is MangelStatus.Geloescht, so deleted defects are hidden unless
			' loadDeleted is set.
			If Not loadDeleted Then
				sql &= "and man.Status <> 30" & vbCrLf
			End If

			Return ds.RunQuery(sql, ds.GetNewParameter("@dwfname", DwfFileNameFromPath(dwfPath)), ds.GetNewParameter("@pidxuid", mangelUID), ds.GetNewParameter("@docid", docid))
		End Function

		''' <summary>
		''' Selects all positions of one zu_rkv_id and also returns the defect's measure text from
		''' the BGH.RG_LOOKUP row whose ID equals MASSNAHME_TEXT. The left join keeps defects that
		''' have no lookup row; their MANGELTEXT is then null.
		''' </summary>
		Public Shared Function SelectPosition(ds As TORTERIODataSource, rkvid As String, refType As MangelPosRefType,
											  Optional loadDeleted As Boolean = False) As DataTable
			Dim sql As String = "select pos.*, man.*,mtext.VALUE_STR as MANGELTEXT" & vbCrLf
			sql &= ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
			sql &= "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
			sql &= "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf
			sql &= "left join BGH.RG_LOOKUP As mtext on man.MASSNAHME_TEXT = mtext.ID" & vbCrLf
			sql &= "where pos.zu_rkv_id=@rkvid" & vbCrLf

			If refType <> MangelPosRefType.Alle Then
				sql &= "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(Of MangelPosRefType)(refType) & "'" & vbCrLf
			End If
			If Not loadDeleted Then
				sql &= "and man.Status <> 30" & vbCrLf
			End If

			Return ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvid))
		End Function

		''' <summary>
		''' Narrows the zu_rkv_id match to a single document id.
		''' </summary>
		Public Shared Function SelectPosition(ds As TORTERIODataSource, rkvid As String, docId As Integer, refType As MangelPosRefType,
											  Optional loadDeleted As Boolean = False) As DataTable
			Dim sql As String = "select *" & vbCrLf
			sql &= ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
			sql &= "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
			sql &= "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf
			sql &= "where pos.zu_rkv_id=@rkvid" & vbCrLf
			sql &= "and pos.DOC_ID=@docid" & vbCrLf

			If refType <> MangelPosRefType.Alle Then
				sql &= "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(Of MangelPosRefType)(refType) & "'" & vbCrLf
			End If
			If Not loadDeleted Then
				sql &= "and man.Status <> 30" & vbCrLf
			End If

			Return ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvid), ds.GetNewParameter("@docid", docId))
		End Function

		''' <summary>
		''' Narrows the zu_rkv_id match to one file, requiring both DATEINAME and DATEIPATH to equal
		''' the given values.
		''' </summary>
		Public Shared Function SelectPosition(ds As TORTERIODataSource, rkvid As String, dateiPath As String, dateiName As String, refType As MangelPosRefType,
											  Optional loadDeleted As Boolean = False) As DataTable
			Dim sql As String = "select *" & vbCrLf
			sql &= ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
			sql &= "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
			sql &= "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf
			sql &= "where pos.zu_rkv_id=@rkvid" & vbCrLf
			sql &= "and pos.DATEINAME=@docname" & vbCrLf
			sql &= "and pos.DATEIPATH=@docpath" & vbCrLf

			If refType <> MangelPosRefType.Alle Then
				sql &= "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(Of MangelPosRefType)(refType) & "'" & vbCrLf
			End If
			If Not loadDeleted Then
				sql &= "and man.Status <> 30" & vbCrLf
			End If

			Return ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvid), ds.GetNewParameter("@docname", dateiName), ds.GetNewParameter("@docpath", dateiPath))
		End Function

		''' <summary>
		''' Matches by zu_rkv_id and a defect UID that is passed to the database as a string
		''' parameter rather than a Guid.
		''' </summary>
		Public Shared Function SelectPosition(ds As TORTERIODataSource, rkvid As String, mangelUid As String, refType As MangelPosRefType,
											  Optional loadDeleted As Boolean = False) As DataTable
			Dim sql As String = "select *" & vbCrLf
			sql &= ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
			sql &= "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
			sql &= "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf
			sql &= "where pos.zu_rkv_id=@rkvid" & vbCrLf
			sql &= "and pos.MANGEL_UID=@mangelUid" & vbCrLf

			If refType <> MangelPosRefType.Alle Then
				sql &= "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(Of MangelPosRefType)(refType) & "'" & vbCrLf
			End If
			If Not loadDeleted Then
				sql &= "and man.Status <> 30" & vbCrLf
			End If

			Return ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvid), ds.GetNewParameter("@mangelUid", mangelUid))
		End Function

		''' <summary>
		''' Combines the zu_rkv_id, defect UID, file name and file path filters of the overloads
		''' above into one query.
		''' </summary>
		Public Shared Function SelectPosition(ds As TORTERIODataSource, rkvid As String, mangelUid As String, dateiPath As String, dateiName As String, refType As MangelPosRefType,
											  Optional loadDeleted As Boolean = False) As DataTable
			Dim sql As String = "select *" & vbCrLf
			sql &= ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
			sql &= "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
			sql &= "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf
			sql &= "where pos.zu_rkv_id=@rkvid" & vbCrLf
			sql &= "and pos.MANGEL_UID=@mangelUid" & vbCrLf
			sql &= "and pos.DATEINAME=@docname" & vbCrLf
			sql &= "and pos.DATEIPATH=@docpath" & vbCrLf

			If refType <> MangelPosRefType.Alle Then
				sql &= "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(Of MangelPosRefType)(refType) & "'" & vbCrLf
			End If
			If Not loadDeleted Then
				sql &= "and man.Status <> 30" & vbCrLf
			End If

			Return ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvid), ds.GetNewParameter("@mangelUid", mangelUid), ds.GetNewParameter("@docname", dateiName), ds.GetNewParameter("@docpath", dateiPath))
		End Function

		''' <summary>
		''' Forwards to the enclosing FMBauDoku's SelectPosition for a single position UID, passing
		''' refType and loadDeleted unchanged.
		''' </summary>
		Public Shared Function SelectPosition(ds As TORTERIODataSource, posUid As Guid, refType As MangelPosRefType, Optional loadDeleted As Boolean = False) As DataTable
			Return FMBauDoku.SelectPosition(ds, posUid, refType, loadDeleted)
		End Function
#End Region ' Selects

		''' <summary>
		''' Strips up to two extensions and the directory before appending ".dwf". For
		''' "C:\p\A.dwg.dwf", the steps give "A.dwg", then "A", and the result is "A.dwf". For
		''' "C:\p\A.dwf", both steps give "A", so the result is also "A.dwf".
		''' </summary>
		Public Shared Function DwfFileNameFromPath(path As String) As String ' THIS FUNCTION IS USED FOR MANGELPOSITIONEN. DWG is not needed here!
			Return String.Concat(System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetFileNameWithoutExtension(path)), ".dwf")
		End Function

		''' <summary>
		''' Strips the directory and one extension, so "C:\p\A.dwf" gives "A.dwg".
		''' </summary>
		Public Shared Function DwgFileNameFromPath(path As String) As String
			Return String.Concat(System.IO.Path.GetFileNameWithoutExtension(path), ".dwg")
		End Function

		''' <summary>
		''' Returns an empty list when the project has no web plan row or no position matches.
		''' </summary>
		Public Shared Function GetWebPlanMaengel(ds As TORTERIODataSource, projectId As Integer) As List(Of TORTERIO.BLL.Baudoku.Cam360)
			Dim dr As DataRow = FMWebPlan.SelectWebPlanByProjectId(ds, projectId)

			Dim cams As New List(Of TORTERIO.BLL.Baudoku.Cam360)

			If dr IsNot Nothing Then
				' Takes the file-name part of the plan's DWG_NAME, which is then compared with the
				' positions' own DWG_NAME column.
				Dim dwfName As String = System.IO.Path.GetFileName(dr("DWG_NAME").ToString())
				Dim mangelFotoFilter As New System.Text.StringBuilder

				' The blank BL_NAME, GEWERK_ID and ATTRIBUTES columns give each row those fields
				' next to the position and defect columns before the row is turned into a Cam360.
				mangelFotoFilter.Append("select *, '' BL_NAME, 0 GEWERK_ID, '' ATTRIBUTES from T_FM_BAUDOKU_POSITION p" & vbNewLine)
				mangelFotoFilter.Append("inner join T_FM_BAUDOKU_MANGEL m on p.MANGEL_UID = m.MANGEL_UID" & vbNewLine)
				' isnull treats a missing IS360 as 0, so only non-360 positions become defect hot
				' spots. Deleted defects are not filtered out here.
				mangelFotoFilter.Append("where isnull(p.IS360,0) = 0" & vbNewLine)
				mangelFotoFilter.Append("and p.DWG_NAME = @dname" & vbNewLine)

				Dim dtCam360Mangelposition As DataTable = ds.RunQuery(mangelFotoFilter.ToString(), ds.GetNewParameter("@dname", dwfName))

				If dtCam360Mangelposition?.Rows?.Count > 0 Then
					For Each r As DataRow In dtCam360Mangelposition.Rows
						Dim cam360 As New Baudoku.Cam360(r, Baudoku.HotSpotType.MANGEL)
						cams.Add(cam360)
					Next
				End If
			End If

			Return cams
		End Function

		''' <summary>
		''' Updates the first stored correction for docId, or inserts a new one when none exists.
		''' standpunkt is written only on insert, and the result is always True.
		''' </summary>
		<WebFunction("baudoku", requestType:=WebFunction.RequestTypes.ISHOBJ)>
		Public Shared Function SetWinkelkorrekturWebPlan(ds As TORTERIODataSource, standpunkt As String, docId As Integer, winkel As Double)
			Dim standpunktKorrektur As DataTable = SelectWinkelKorrektur(ds, docId)

			If standpunktKorrektur IsNot Nothing AndAlso standpunktKorrektur.Rows.Count > 0 Then
				UpdateWinkelKorrektur(ds, standpunktKorrektur.Rows(0)("UID"), winkel)
			Else
				InsertWinkelKorrektur(ds, docId, "", "", standpunkt, winkel)
			End If

			Return True
		End Function

		''' <summary>
		''' Access is checked through FMWebPlan.IsAllowedProject against the project id marked
		''' SecurableProjectID.
		''' </summary>
		<WebFunction("baudoku", SecurityFuncName:=NameOf(FMWebPlan.IsAllowedProject), SecurityFuncType:=GetType(FMWebPlan))>
		Public Shared Function GetDoku360Info(ds As TORTERIODataSource, Security As Secure.Interface.SecurityProviderBase, <SecurableProjectID> projectId As Integer) As Doku360Info
			Dim doku360Info As New Doku360Info
			doku360Info.IsWeb = True
			doku360Info.IsDoorNav = True
			doku360Info.ProjectID = projectId
			' False is passed as the fallback value for the rotation block setting.
			doku360Info.RotationBlock = FMWebLayer.GetWebConfigBoolean(ds, "PlanView_RotationBlockButton", False)
			Dim dr As DataRow = FMWebPlan.SelectWebPlanByProjectId(ds, projectId)

			If dr IsNot Nothing Then
				Dim dwfName As String = dr("DWF_NAME").ToString()
				Dim dwgName As String = dr("DWG_NAME").ToString()

				' Path and name stay unset when the plan has no file of that kind. For example,
				' "plans\A.dwf" gives DWFPath "plans" and DWFName "A.dwf".
				If dwfName <> "" Then
					doku360Info.DWFPath = System.IO.Path.GetDirectoryName(dwfName)
					doku360Info.DWFName = System.IO.Path.GetFileName(dwfName)
				End If

				If dwgName <> "" Then
					doku360Info.DWGPath = System.IO.Path.GetDirectoryName(dwgName)
					doku360Info.DWGName = System.IO.Path.GetFileName(dwgName)
				End If
			End If

			Return doku360Info
		End Function

	End Class

#Region "Enums & Structs"
	''' <summary>
	''' The descriptions of Plan, Foto and Foto360 are the exact REF_TYPE strings that the
	''' SelectPosition queries compare against.
	''' </summary>
	<WebDataType>
	Public Enum MangelPosRefType
		<Description("Alle")> Alle = 0
		<Description("Zeichnungsreferenz")> Plan = 1
		<Description("Fotoreferenz")> Foto = 2
		<Description("360° Fotoreferenz")> Foto360 = 3
		<Description("Punktwolkenreferenz")> Punktwolke = 4

		NONE = 5
	End Enum

	''' <summary>
	''' These values are compared with the defect Status column. 30 is the value excluded when
	''' loadDeleted is False.
	''' </summary>
	Public Enum MangelStatus
		<Description("Alle")> Alle = 0
		<Description("Offen")> Offen = 10
		<Description("Geschlossen")> Geschlossen = 20
		<Description("Gelöscht")> Geloescht = 30
	End Enum

	Public Enum MangelView
		<Description("Alle")> All = 0
		<Description("Foto")> Foto = 1
		<Description("Keine")> None = 2
	End Enum

	Public Enum Export360Type
		<Description("Distanz")> Distance = 0
		<Description("Direkte Sicht")> DirectView = 1
		<Description("Dir. Sicht/Distanz (Kameras)")> DirectViewCamDistance = 2
	End Enum

	Public Structure BauDokuUniTableNames
		Public Const Mangel = "Mangel"
	End Structure
#End Region ' Enums & Structs

End Class
