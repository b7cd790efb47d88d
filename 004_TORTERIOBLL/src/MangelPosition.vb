' Reads and writes the positions that tie a Mangel to a spot in a drawing or a photo. Insert
' splits full DWG and DWF paths into folder and file name, then hands off to the outer
' FMBauDoku.InsertPosition, while Update simply forwards to the outer FMBauDoku.UpdatePosition.
' Delete and every select run their SQL directly. The selects derive REF_TYPE with the same CASE
' expression: no DOC_ID and no DATEINAME gives 'Zeichnungsreferenz', else IS360 = 1 gives '360°
' Fotoreferenz', else 'Fotoreferenz'. The refType filter compares that text with
' GetEnumDescription(refType), so enum descriptions must match these literals exactly.
Imports TORTERIO.Lib.Interface
Imports TORTERIO.BLL.FMBauDoku
Imports System.IO
Imports System.Data.Common

Partial Public Class FMBauDoku

   Partial Public Class MangelPosition

      ''' <summary>
      ''' An empty DWG or DWF path leaves both its folder and name as empty strings; Guid.Empty is
      ''' passed as the last argument to the outer InsertPosition.
      ''' </summary>
      Public Shared Sub InsertPosition(ds As TORTERIO.XMLStructure.TORTERIODataSource, mangelUid As Guid, dwgFullPath As String, dwfFullPath As String, x As Double, y As Double, zrel As Double, coordSystem As String, docID As Integer, dateiName As String, dateiPath As String, rkvId As String, Optional z As Double = 0, Optional is360 As Boolean = False)
         Dim dwgPath As String = String.Empty
         Dim dwgName As String = String.Empty
         Dim dwfPath As String = String.Empty
         Dim dwfName As String = String.Empty

         If Not IsDBNull(dwgFullPath) AndAlso Not dwgFullPath = String.Empty Then
            ' GetDirectoryName returns the folder part, e.g. "C:\plans\a.dwg" gives "C:\plans";
            ' the stored name comes from DwgFileNameFromPath.
            dwgPath = Path.GetDirectoryName(dwgFullPath)
            dwgName = DwgFileNameFromPath(dwgFullPath)
         End If

         If Not IsDBNull(dwfFullPath) AndAlso Not dwfFullPath = String.Empty Then
            dwfPath = Path.GetDirectoryName(dwfFullPath)
            dwfName = DwfFileNameFromPath(dwfFullPath)
         End If

         FMBauDoku.InsertPosition(ds, mangelUid, dwgPath, dwgName, dwfPath, dwfName, x, y, zrel, coordSystem, docID, dateiName, dateiPath, rkvId, z, is360, Guid.Empty)
      End Sub

      Public Shared Sub UpdatePosition(ds As TORTERIO.XMLStructure.TORTERIODataSource, posUid As Guid, x As Double, y As Double, zrel As Double, coordSystem As String, Optional z As Double = 0, Optional is360 As Boolean = False)
         FMBauDoku.UpdatePosition(ds, posUid, x, y, zrel, coordSystem, z, is360)
      End Sub

      Public Shared Sub DeletePosition(ds As TORTERIO.XMLStructure.TORTERIODataSource, posUid As Guid)
         ' Löschen --------------------------------------------------------------------------------------------------------
         Dim sql As String = "DELETE FROM DBO.T_FM_BAUDOKU_POSITION where pos_uid=@posid"
         Dim pars As DbParameter() = New DbParameter() {ds.GetNewParameter("posid", posUid)}

         ' Removes one position row by its uid; the Mangel row itself is left untouched.
         ds.ExcecuteNonQuery(sql, pars)
      End Sub

      Public Shared Function SelectPositionsByDwgName(ds As XMLStructure.TORTERIODataSource, dwgName As String, handlerName As String, refType As FMBauDoku.MangelPosRefType, Optional loadDeleted As Boolean = False) As DataTable
         Dim sqlQuery = "select *" & vbCrLf
         sqlQuery += ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
         sqlQuery += "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
         sqlQuery += "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf
         sqlQuery += "where pos.dwg_name=@dwgname" & vbCrLf
         ' The enum description is inserted as a literal into the SQL text, while the drawing name
         ' is bound as a parameter.
         sqlQuery += "and REF_TYPE = '" & GetEnumDescription(refType) & "'" & vbCrLf
         If Not loadDeleted Then
            ' Unless loadDeleted is True, positions whose Mangel has Status 30 are left out.
            sqlQuery += "and man.Status <> 30" & vbCrLf
         End If

         Return ds.RunQuery(sqlQuery, ds.GetNewParameter("@dwgname", dwgName))
      End Function


      Public Shared Function SelectPositionsByDwfName(ds As XMLStructure.TORTERIODataSource, dwfName As String, handlerName As String, refType As FMBauDoku.MangelPosRefType, Optional loadDeleted As Boolean = False) As DataTable
         ' Left joins keep positions whose Mangel has no order; their ATV_STATUS columns are then
         ' null. A Mangel assigned to several orders returns one row per order.
         Dim sql = "select pos.*,man.*,astat.StatusNum ATV_STATUS_NUM,astat.StatusText ATV_STATUS_TEXT,astat.Color ATV_STATUS_COLOR" & vbCrLf
         ' ATV_STATUS_Closed is the bitwise OR of three flags with nulls read as 0, so it is 1
         ' when any of them is set.
         sql += ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE, isnull(ClosedState,0) | isnull(IsClosedTechnically,0) | isnull(IsClosedBusiness,0) ATV_STATUS_Closed" & vbCrLf
         sql += "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
         sql += "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf
         ' The Mangel uid is lower-cased before comparison, so assignment VALUEs must be stored in
         ' lower case to match.
         sql += "left join ATV_Auftrag_Zuw zuw on lower(man.MANGEL_UID)=zuw.[VALUE] and zuw.[KEY]='MANGEL_UID'" & vbCrLf
         sql += "left join ATV_Auftrag a on zuw.AuftragID = a.ID" & vbCrLf
         sql += "left join ATV_Status astat on a.StatusNum = astat.StatusNum" & vbCrLf
         sql += "where pos.dwf_name=@dwfname " & vbCrLf

         ' refType 0 means no type filter; the CASE is repeated because the REF_TYPE alias cannot
         ' be referenced in WHERE.
         If refType <> 0 Then
            sql += "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(refType) & "'" & vbCrLf
         End If

         If Not loadDeleted Then
            ' "a.Id is null" keeps Mangel without an order, which the status-70 test would
            ' otherwise drop.
            sql += "and (man.Status <> 30 and (a.Id is null or a.StatusNum <> 70))" & vbCrLf 'ATV-BA 70= Mangel erledigt
         End If

         Return ds.RunQuery(sql, ds.GetNewParameter("@dwfname", dwfName))
      End Function

      ''' <summary>
      ''' Returns every DWF-placed position of one Mangel, with no type or status filter, sorted so
      ''' positions on the same drawing sit together.
      ''' </summary>
      Public Shared Function SelectPosition(ds As XMLStructure.TORTERIODataSource, mangelUID As Guid) As DataTable
         Dim sql = "select *" & vbCrLf
         sql += ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
         sql += "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
         sql += "where pos.MANGEL_UID=@pidxuid and DWF_NAME is not null and DWF_PATH is not null" & vbCrLf
         sql += "order by DWF_PATH, DWF_NAME" & vbCrLf

         Return ds.RunQuery(sql, ds.GetNewParameter("@pidxuid", mangelUID))
      End Function

      ''' <summary>
      ''' dwfPath is reduced by DwfFileNameFromPath before it is compared with dwf_name, so callers
      ''' may pass a full path.
      ''' </summary>
      Public Shared Function SelectPosition(ds As XMLStructure.TORTERIODataSource, dwfPath As String, mangelUID As Guid, refType As FMBauDoku.MangelPosRefType, Optional loadDeleted As Boolean = False) As DataTable
         Dim sql = "select *" & vbCrLf
         sql += ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
         sql += "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
         sql += "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf

         sql += "where pos.dwf_name=@dwfname" & vbCrLf
         sql += "and pos.MANGEL_UID=@pidxuid" & vbCrLf

         If refType <> 0 Then
            sql += "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(refType) & "'" & vbCrLf
         End If

         If Not loadDeleted Then
            sql += "and man.Status <> 30" & vbCrLf
         End If

         Return ds.RunQuery(sql, ds.GetNewParameter("@dwfname", DwfFileNameFromPath(dwfPath)), ds.GetNewParameter("@pidxuid", mangelUID))
      End Function

      ''' <summary>
      ''' Narrows the previous overload to one photo file, matching DATEINAME and DATEIPATH exactly;
      ''' rows with null file fields never match.
      ''' </summary>
      Public Shared Function SelectPosition(ds As XMLStructure.TORTERIODataSource, dwfPath As String, mangelUID As Guid, dateiPath As String, dateiName As String, refType As FMBauDoku.MangelPosRefType, Optional loadDeleted As Boolean = False) As DataTable
         Dim sql = "select *" & vbCrLf
         sql += ",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbCrLf
         sql += "from DBO.T_FM_BAUDOKU_POSITION As pos" & vbCrLf
         sql += "inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbCrLf

         sql += "where pos.dwf_name=@dwfname" & vbCrLf
         sql += "and pos.MANGEL_UID=@pidxuid" & vbCrLf
         sql += "and pos.DATEINAME=@docname" & vbCrLf
         sql += "and pos.DATEIPATH=@docpath" & vbCrLf

         If refType <> 0 Then
            sql += "and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '" & GetEnumDescription(refType) & "'" & vbCrLf
         End If

         If Not loadDeleted Then
            sql += "and man.Status <> 30" & vbCrLf
         End If

         Return ds.RunQuery(sql, ds.GetNewParameter("@dwfname", DwfFileNameFromPath(dwfPath)), ds.GetNewParameter("@pidxuid", mangelUID), ds.GetNewParameter("@docname", dateiName), ds.GetNewParameter("@docpath", dateiPath))
      End Function

   End Class

End Class
