' Stores and checks saved data-search filters, their modes, group assignments and filter values. A
' filter's display name must be unique within its mode, and a mode name must be unique overall.
' The general mode is represented by a NULL or empty-Guid ModiUid, and SelectFilterModis adds it
' as an unsaved "Allgemein" row. SaveFilter writes the filter row and then replaces its group
' assignments through SaveFilterToGroup. Filter values are inserted and deleted separately.
Imports TORTERIO.XMLStructure
Imports TORTERIO.PlugInLib
Imports System.Data.Common
Imports TORTERIO.BLL.WebApiBase

Public Class FMDataSearch

	Public Shared Function ExistsFilter(ds As TORTERIODataSource, name As String, modi As Guid) As Boolean
		Dim strSQL As String = "select * from T_FM_DataSearchQuery where displayname = @name" & vbNewLine

		' An empty mode Guid matches both NULL and stored empty-Guid ModiUid values, so filters of
		' the general mode are found either way.
		If modi = Nothing OrElse modi = Guid.Empty Then strSQL &= "and (modiUid is null or modiUid = '" & Guid.Empty.ToString & "')" & vbNewLine _
		Else strSQL &= "and modiUid = '" & modi.ToString & "'" & vbNewLine
		Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@name", If(name, "")))
		If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
			Return True
		Else
			Return False
		End If
	End Function

	Public Shared Function AllowFilterEdit(ds As TORTERIODataSource, filterUid As Guid, name As String, modi As Guid) As Boolean
		' Editing is allowed when no filter in the mode has this name yet. Otherwise it is allowed
		' only when that name belongs to the filter itself, e.g. renaming filter A to the name of
		' another filter B in the same mode is refused.
		Dim allowEdit As Boolean = Not ExistsFilter(ds, name, modi)

		If filterUid <> Nothing AndAlso filterUid <> Guid.Empty AndAlso Not allowEdit Then
			Dim strSQL As String = "select * from T_FM_DataSearchQuery where uid = '" & filterUid.ToString & "'" & vbNewLine
			strSQL &= "and displayname = @name" & vbNewLine
			If modi = Nothing OrElse modi = Guid.Empty Then strSQL &= "and (modiUid is null or modiUid = '" & Guid.Empty.ToString & "')" & vbNewLine _
			Else strSQL &= "and modiUid = '" & modi.ToString & "'" & vbNewLine
			Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@name", If(name, "")))
			If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
				allowEdit = True
			End If
		End If

		Return allowEdit
	End Function

	Public Shared Function SelectFilterModis(ds As TORTERIODataSource) As DataView
		Dim strSQL As String = "select * from T_FM_DataSearchModi"
		Dim dtModis As DataTable = ds.RunQuery(strSQL)
		If dtModis IsNot Nothing Then
			Dim dr As DataRow = dtModis.NewRow
			' This row exists only in the returned view and is never saved. Its empty UID matches
			' the general-mode convention used by ExistsFilter and SaveFilter.
			dr("UID") = Guid.Empty
			dr("Name") = "Allgemein"
			dtModis.Rows.InsertAt(dr, 0)
			Return dtModis.DefaultView
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function AllowModusSave(ds As TORTERIODataSource, id As Guid, name As String) As Boolean
		Dim allow As Boolean = False
		Dim strSQL As String = "select * from T_FM_DataSearchModi where name = @name" & vbNewLine
		Dim dt As DataTable = ds.RunQuery(strSQL, ds.GetNewParameter("@name", If(name, "")))
		If dt IsNot Nothing Then
			If dt.Rows.Count = 0 Then
				allow = True
			Else
				' Only the first row with the name is compared, so an existing name is accepted
				' only when the mode being saved already owns it.
				If id <> Nothing AndAlso id <> Guid.Empty Then
					If dt.Rows(0)("UID").ToString = id.ToString Then
						allow = True
					End If
				End If
			End If
		End If
		Return allow
	End Function

	Public Shared Function SaveFilter(ds As TORTERIODataSource, uid As Guid, providerName As String, displayName As String, description As String,
								exactSearch As Boolean, Optional groups As List(Of Integer) = Nothing, Optional color As String = Nothing, Optional modi As Guid = Nothing) As Guid
		' An empty uid inserts a new filter with a fresh Guid and creator fields. Any other uid
		' updates the row with that UID. The returned Guid is the key for SaveFilterToGroup and
		' the filter values.
		Dim retGuid As Guid = uid
		Dim iuManager = New InsertUpateManager(ds, "T_FM_DataSearchQuery")
		iuManager.AddDataParameter("Provider", providerName)
		iuManager.AddDataParameter("DisplayName", If(displayName IsNot Nothing, displayName, DBNull.Value))
		iuManager.AddDataParameter("Description", If(description IsNot Nothing, description, DBNull.Value))
		iuManager.AddDataParameter("ExactSearch", exactSearch)
		iuManager.AddDataParameter("Color", color)
		iuManager.AddDataParameter("CHUID", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
		iuManager.AddDataParameter("CHDAT", Now)
		iuManager.AddDataParameter("ModiUid", If(modi <> Nothing AndAlso modi <> Guid.Empty, modi, DBNull.Value))
		If retGuid = Nothing OrElse retGuid = Guid.Empty Then
			retGuid = Guid.NewGuid
			iuManager.AddDataParameter("UID", retGuid)
			iuManager.AddDataParameter("CRUID", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
			iuManager.AddDataParameter("CRDAT", Now)
			iuManager.PerformInsert()
		Else
			iuManager.AddWhereParameter("UID", retGuid)
			' Runs before PerformUpdate so the subquery still finds the name currently stored for
			' this UID. Every filter sharing that old name then gets the new color and display
			' name; after PerformUpdate it would match the new name instead.
			Dim strSQL As String = "update [dbo].[T_FM_DataSearchQuery]" & vbNewLine
			strSQL &= "Set Color = @color, DisplayName = @displayName" & vbNewLine
			strSQL &= "where DisplayName in (select DisplayName from [dbo].[T_FM_DataSearchQuery] where UID = '" & retGuid.ToString & "')"
			ds.RunQuery(strSQL, ds.GetNewParameter("@color", If(color, "")), ds.GetNewParameter("@displayName", If(displayName, "")))
			iuManager.PerformUpdate()
		End If
		' Called on both paths, so passing no groups clears every existing assignment of the
		' filter.
		SaveFilterToGroup(ds, retGuid, groups)

		Return retGuid
	End Function

	Public Shared Function SaveModus(ds As TORTERIODataSource, uid As Guid, name As String) As Guid
		Dim retGuid As Guid = uid
		Dim iuManager = New InsertUpateManager(ds, "T_FM_DataSearchModi")
		iuManager.AddDataParameter("Name", name)
		If retGuid = Nothing OrElse retGuid = Guid.Empty Then
			retGuid = Guid.NewGuid
			iuManager.AddDataParameter("UID", retGuid)
			iuManager.PerformInsert()
		Else
			iuManager.AddWhereParameter("UID", retGuid)
			iuManager.PerformUpdate()
		End If
		Return retGuid
	End Function

	Public Shared Sub SaveFilterToGroup(ds As TORTERIODataSource, uid As Guid, groups As List(Of Integer))
		' Assignments are fully replaced: all existing rows for the filter are deleted before the
		' new list is inserted.
		Dim strSql As String = "delete from T_STP_ASSIGNS where DataSearchId = '" & uid.ToString & "'"
		ds.RunQuery(strSql)

		If groups?.Count > 0 Then
			Dim iuManager = New InsertUpateManager(ds, "T_STP_ASSIGNS")

			For Each group In groups
				' One manager is reused, so the parameters of the previous group are cleared
				' before each insert.
				iuManager.DataParameters.Clear()
				' A negative id marks a Dox group, e.g. -7 is stored as Group 7 with IsDoxGroup
				' True.
				iuManager.AddDataParameter("Group", Math.Abs(group))
				iuManager.AddDataParameter("DataSearchId", uid)
				iuManager.AddDataParameter("IsDoxGroup", group < 0)
				iuManager.PerformInsert()
			Next
		End If
	End Sub

	Public Shared Sub SaveFilterValue(ds As TORTERIODataSource, filterUid As Guid, name As String, value As Object, isInverted As Boolean, orConnected As Boolean)
		Dim strSQL As String = "insert into T_FM_DataSearchQueryValues (FilterUID, Name, Value,Inverted,OrConnected) values (@fuid, @name, @value,@invert,@or)"
		Dim params As New List(Of DbParameter)
		params.Add(ds.GetNewParameter("@fuid", filterUid))
		params.Add(ds.GetNewParameter("@name", name))
		params.Add(ds.GetNewParameter("@value", value))
		params.Add(ds.GetNewParameter("@invert", isInverted))
		params.Add(ds.GetNewParameter("@or", orConnected))
		ds.RunQuery(strSQL, params.ToArray)
	End Sub

	Public Shared Sub DeleteFilterValue(ds As TORTERIODataSource, filterUid As Guid)
		' Deletes every value row of the filter; SaveFilterValue adds one row per call.
		Dim strSQL As String = "delete from T_FM_DataSearchQueryValues where FilterUID = @fuid"
		Dim params As New List(Of DbParameter)
		params.Add(ds.GetNewParameter("@fuid", filterUid))
		ds.RunQuery(strSQL, params.ToArray)
	End Sub

End Class
