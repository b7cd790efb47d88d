' Static helpers that read rooms, drawings, plan elements, green areas and door/window room links
' from the RKV schema through a TORTERIODataSource. Values reach the SQL as parameters from
' ds.GetNewParameter. The room, plan-element and door/window lookups then check read rights
' through an ISecurityProvider, keyed by an object id: either the first ten characters of an RKV
' id or the RKV_OBJID column. The methods keep no state and share only the security area names
' below. One routine reads an Excel workbook with EPPlus and passes each old/new pair to a stored
' procedure.
Imports System.Data.Common
Imports System.Windows.Forms
Imports TORTERIO.XMLStructure
Imports OfficeOpenXml
Imports Secure.Interface

Public Class FMRKVLayer

    ''' <summary>
    ''' Area names passed to GetInheritedSecPolicyProjectDependend; a room is kept if either area
    ''' grants read.
    ''' </summary>
    Private Const ProvidedNameObj As String = "Objektmanagement"
    Private Const ProvidedNameFMSTree As String = "FMSBaum"

    ''' <summary>
    ''' With fallback the SQL takes TUERSNR, then RAUMBUCHNUMMER if that is empty, then RKV_ID if
    ''' both are empty. For example, TUERSNR '' and RAUMBUCHNUMMER 'R12' gives 'R12'. Without
    ''' fallback only TUERSNR is read.
    ''' </summary>
    Public Shared Function GetRoomName(ds As TORTERIODataSource, rkvId As String, fallback As Boolean, defaultText As String) As String
        Dim sql1 As String = "select " & vbNewLine
        sql1 &= "case when len(tuersnr)=0 then " & vbNewLine
        sql1 &= "case when len(raumbuchnummer)=0 then" & vbNewLine
        sql1 &= "rkv_id  " & vbNewLine
        sql1 &= "else" & vbNewLine
        sql1 &= "raumbuchnummer  " & vbNewLine
        sql1 &= "End" & vbNewLine
        sql1 &= "else" & vbNewLine
        sql1 &= "		tuersnr  " & vbNewLine
        sql1 &= "End" & vbNewLine
        sql1 &= "from qrr_raum  where rkv_id=@rkvid" & vbNewLine

        Dim sql2 As String = "select tuersnr from qrr_raum  where rkv_id=@rkvid"

        Dim tmpText As String = ds.GetValue(If(fallback, sql1, sql2), ds.GetNewParameter("@rkvid", rkvId))
        ' VB string equality treats Nothing as equal to String.Empty, so both a missing row and an
        ' empty value return defaultText.
        Return If(tmpText = String.Empty, defaultText, tmpText)
    End Function

    ''' <summary>
    ''' Ermittelt die rkv_id des Raumes der tuersnr entspricht. Wenn mehrere Raume denselben tuersnr haben, wird TUERSNR_not_unique zurückgegeben.
    ''' </summary>
    ''' <param name="ds">Datasource des Hauptdatenbank</param>
    ''' <param name="tuerSNR">Der Tuersnr eines gesuchte Raumes</param>
    ''' <returns></returns>
    Public Const TUERSNR_not_unique As String = "TUERSNR_not_unique"
    ''' <summary>
    ''' The LEFT/LEN prefix test limits the search to rooms whose RKV_ID starts with objID. A door
    ''' number can therefore repeat across objects and still resolve to one room.
    ''' </summary>
    Public Shared Function GetRoomRkvIDByTuerSNR(ds As TORTERIODataSource, tuerSNR As String, objID As String) As String
        Dim tmpSQL As String = "select RKV_ID from rkv.qrr_raum where TUERSNR=@tsn and LEFT(RKV_ID,LEN(@objid)) = @objid"
        Dim tmpTable As DataTable = ds.RunQuery(tmpSQL, ds.GetNewParameter("@tsn", tuerSNR), ds.GetNewParameter("@objid", objID))
        If tmpTable IsNot Nothing AndAlso tmpTable.Rows.Count = 1 Then
            Return tmpTable.Rows(0).Item("RKV_ID").ToString
        ElseIf tmpTable IsNot Nothing AndAlso tmpTable.Rows.Count > 1 Then
            ' Callers must test for this marker before using the result as an RKV id, because it
            ' is returned in the same string slot.
            Return TUERSNR_not_unique
        Else
            Return Nothing
        End If
    End Function


    Public Shared Function GetGeschossName(ByVal ds As TORTERIODataSource, rkvid As String) As String
        ' Returns whatever GetValue yields for the fmsProject row whose RKV_KEY equals the id,
        ' with no default applied.
        Dim Geschoss As String = ds.GetValue("SELECT Name FROM fmsProject where RKV_KEY=@rkvid", ds.GetNewParameter("@rkvid", rkvid))
        Return Geschoss
    End Function

    Public Shared Function GetDwfNames(ds As TORTERIODataSource, rkvId As String) As String()
        ' The expression keeps the text after the last backslash. For 'C:\plans\A1.dwf', reverse
        ' puts '\' at position 7, so right(...,6) gives 'A1.dwf'. GROUP BY then removes duplicate
        ' file names.
        Dim sql As String = "select right(dwf_name,charindex('\',reverse(dwf_name))-1) as dwf" & vbNewLine
        sql &= "from rkv.t_items_drawing_ref" & vbNewLine
        ' Only rows with end_date set, gewerk_id 49 and an rkv_id starting with the given id are
        ' listed.
        sql &= "where Not end_date Is null And gewerk_id = 49 and left(rkv_id,len(@rkvid))=@rkvid" & vbNewLine
        sql &= "group by right(dwf_name,charindex('\',reverse(dwf_name))-1)" & vbNewLine
        sql &= "order by dwf" & vbNewLine

        Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvId))
        Dim lst As New List(Of String)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each rw As DataRow In dt.Rows
                lst.Add(rw.Item("dwf").ToString)
            Next
        End If
        ' No rows or a Nothing table yields an empty array, not Nothing.
        Return lst.ToArray
    End Function

    Public Shared Function GetGravesDwfNames(ds As TORTERIODataSource, rkvId As String) As String()
        Dim sql As String = "select right(dwf_name,charindex('\',reverse(dwf_name))-1) as dwf" & vbNewLine
        sql &= "from rkv.t_items_drawing_ref" & vbNewLine
        ' Same file-name extraction as GetDwfNames, but it takes rows whose end_date is null and
        ' whose gewerk_id is 500.
        sql &= "where end_date Is null And gewerk_id = 500 and left(rkv_id,len(@rkvid))=@rkvid" & vbNewLine
        sql &= "group by right(dwf_name,charindex('\',reverse(dwf_name))-1)" & vbNewLine
        sql &= "order by dwf" & vbNewLine

        Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvId))
        Dim lst As New List(Of String)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each rw As DataRow In dt.Rows
                lst.Add(rw.Item("dwf").ToString)
            Next
        End If
        Return lst.ToArray
    End Function

    Public Shared Function GetRoomList(ds As TORTERIODataSource, rkvId As String, SecProvider As ISecurityProvider) As DataTable
        ' RAUM uses the same fallback order as GetRoomName and appends NUTZUNG. For example,
        ' TUERSNR '', RAUMBUCHNUMMER 'R12' and NUTZUNG 'Büro' give 'R12 - Büro'.
        Dim sql = "select left(RKV_ID,10) as RKV_OBJID, RKV_ID, case when TUERSNR<>'' then TUERSNR else case when RAUMBUCHNUMMER<>'' then RAUMBUCHNUMMER else RKV_ID end end + ' - ' + NUTZUNG as RAUM,* from QRR_RAUM" & vbNewLine
        ' An empty id lists every room. Otherwise the LIKE matches ids that start with the id
        ' followed by '-'.
        If rkvId <> String.Empty Then sql &= "WHERE RKV_ID like @rkvid + '-%'" & vbNewLine
        sql &= "ORDER BY RAUM"
        Dim tmpTable As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvId))
        ' tmpTable is enumerated without a Nothing check. With no provider, every row is returned.
        For Each rw As DataRow In tmpTable.Rows
            If SecProvider IsNot Nothing Then
                Dim secPolicyOBJ = SecProvider.GetInheritedSecPolicyProjectDependend(ProvidedNameObj, rw("RKV_OBJID").ToString)
                Dim secPolicyFMSTree = SecProvider.GetInheritedSecPolicyProjectDependend(ProvidedNameFMSTree, rw("RKV_OBJID").ToString)
                ' A row is removed only when both areas deny read, checked against the
                ' ten-character object id.
                If Not secPolicyOBJ.AllowRead AndAlso Not secPolicyFMSTree.AllowRead Then
                    rw.Delete()
                End If
            End If
        Next
        ' AcceptChanges commits the Delete calls, so the returned table holds only readable rows.
        tmpTable.AcceptChanges()
        Return tmpTable
    End Function

    Public Shared Function GetPlanElements(ds As TORTERIODataSource, rkvId As String, secProvider As ISecurityProvider) As DataTable
        Dim sql As String = "select * from RKV.QRR_PLANELEMENTE" & vbNewLine
        ' Here the filter is an exact RKV_OBJID match, not a prefix. Rights come only from the
        ' Objektmanagement area.
        If rkvId <> String.Empty Then sql &= "WHERE RKV_OBJID = @rkvid" & vbNewLine
        sql &= "ORDER BY GEWERK_ID, [Text]"
        Dim tmpTable As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvId))
        For Each rw As DataRow In tmpTable.Rows
            If secProvider IsNot Nothing Then
                Dim secPolicy = secProvider.GetInheritedSecPolicyProjectDependend(ProvidedNameObj, rw("RKV_OBJID").ToString)
                If Not secPolicy.AllowRead Then
                    rw.Delete()
                End If
                secPolicy = Nothing
            End If
        Next
        tmpTable.AcceptChanges()
        Return tmpTable
    End Function

    Public Shared Function SelectGruenflaechenByLiegId(ByVal ds As TORTERIODataSource, rkvId As String) As DataTable

        Dim sqlQuery As String = "select * from QRR_AUSSENANLAGE_GRUENFLAECHEN where rkv_id like @rkvid"

        ' The appended '%' turns the LIKE into a prefix match on rkv_id.
        Dim resDt = ds.RunQuery(sqlQuery, ds.GetNewParameter("@rkvid", rkvId & "%"))

        Return resDt

    End Function

    ''' <summary>
    ''' Ersetzt die RkvID's in den Tabellen, die in der Connection definiert sind.
    ''' Dabei wird eine Excel hochgeladen. Die erste Spalte enthält den alten Wert und die neue Spalte den neuen Wert
    ''' </summary>
    ''' <param name="ds"></param>
    Public Shared Sub ReplaceRkvIDInDB(ds As TORTERIODataSource)

        Dim ofd As New OpenFileDialog
        ofd.Filter = "Excel (*.xlsx)|*.xlsx"
        ' The first worksheet of the chosen file is read. Row 1 is skipped as a header, column A
        ' holds the old value and column B the new one.
        If CBool(ofd.ShowDialog()) Then
            Dim path = ofd.FileName
            Dim fileInfo As New IO.FileInfo(path)

            Dim package As New ExcelPackage(fileInfo)
            Dim ws As ExcelWorksheet = package.Workbook.Worksheets.FirstOrDefault

            Dim rowCount As Integer = ws.Dimension.Rows
            Dim colCount As Integer = ws.Dimension.Columns

            ' Anything but exactly two used columns aborts before any database change.
            If colCount <> 2 Then Throw New Exception("Die Excel muss 2 Spalten enthalten!" & vbNewLine & "Spalte A = alter Wert und Spalte B = neuer Wert.")

            For r As Integer = 2 To rowCount
                ' An empty cell has a Nothing Value, so ToString throws and stops the loop at that
                ' row.
                Dim rkv_Old = ws.Cells(r, 1).Value.ToString
                Dim rkv_New = ws.Cells(r, 2).Value.ToString

                ' Each pair is a separate procedure call, passing a fixed comma-separated list of
                ' two change-tracking table names as the third argument. Pairs run top to bottom,
                ' so rows handled before an exception stay replaced.
                Dim sqlCommand = "exec [dbo].[spReplaceInTables] @oldValue, @newValue, 'T_FM_CHANGETRACKING_DEFERRED,T_FM_CHANGETRACKING'"
                ds.RunQuery(sqlCommand, ds.GetNewParameter("@oldValue", rkv_Old), ds.GetNewParameter("@newValue", rkv_New))
            Next

        End If

    End Sub

    Public Shared Sub SearchRKVID_Test(ds As TORTERIODataSource)
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@Tablenames", "%"))
        params.Add(ds.GetNewParameter("@SearchStr", "000091%"))
        params.Add(ds.GetNewParameter("@GenerateSQLOnly", 0))
        params.Add(ds.GetNewParameter("@AdditionalWhereClause", ""))
        params.Add(ds.GetNewParameter("@SelectColumns", "*"))
        params.Add(ds.GetNewParameter("@CountOnly", 0))
        params.Add(ds.GetNewParameter("@searchViews", 0))
        params.Add(ds.GetNewParameter("@excludeTables", "''"))
        params.Add(ds.GetNewParameter("@excludeViews", "''"))


        ' The timeout is 10 * 60 * 1000 = 600000 ms, ten minutes, for a search across all tables
        ' matching '%'.
        Dim tmpDS As DataSet = ds.ExcecuteProcedureQuerySetTimeOut("dbo.spSearchInTables", 10 * 60 * 1000, params.ToArray)

        Dim tmpResTable As New DataTable
        tmpResTable.Columns.Add("Tablename")
        tmpResTable.Columns.Add("FoundColumns")


        ' Each result table is folded into one row: its table name plus its distinct FoundColumns
        ' values joined without a separator.
        For Each tmpDt As DataTable In tmpDS.Tables
            Dim tmpRw As DataRow = tmpResTable.NewRow
            ' Rows(0) requires every returned table to hold at least one row.
            tmpRw("Tablename") = tmpDt.Rows(0).Item("Tablename")
            For Each tmpColRw In tmpDt.DefaultView.ToTable(True, "FoundColumns").Rows
                tmpRw("FoundColumns") &= tmpColRw("FoundColumns")
            Next
            tmpResTable.Rows.Add(tmpRw)
        Next
    End Sub

    Public Shared Function SelectRkvElementsByRkvId(ds As TORTERIODataSource, rkvId As String) As DataTable
        ' Active area and point items are combined, then matched exactly on rkv_id. One id can
        ' yield several rows with different gewerk_id values.
        Dim sql = "
select rkv_id,gewerk_id from
(
	select rkv_id,gewerk_id from rkv.T_ITEMS_AREA a where a.END_DATE is null
	union all
	select rkv_id,gewerk_id from rkv.T_ITEMS_POINT p where p.END_DATE is null
) as rkvElements
where rkvElements.RKV_ID=@rkvid
"
        Return ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvId))

    End Function

    <WebApiBase.WebFunction("plan")>
    Public Shared Function SelectTuerFensterRaumInnenAussen(ds As TORTERIODataSource, secProvider As Secure.Interface.ISecurityProvider, rkvId As String, gewerkId As Integer) As DataTable
        ' Door rows get GEWERK_ID 47 and window rows 46, so gewerkId chooses which source table
        ' can match. LEFT JOINs keep an element whose inner or outer room is missing, with null
        ' room columns.
        Dim sql As String = "

select * from 
(
select 
rkvTuer.RKV_ID,
47 GEWERK_ID,
qrrInnen.RKV_ID as INNEN_RKV_ID,
qrrInnen.TUERSNR as INNEN_TUERSNR,
qrrInnen.NUTZUNG as INNEN_NUTZUNG,
qrrAussen.RKV_ID as  AUSSEN_RKV_ID,
qrrAussen.TUERSNR as AUSSEN_TUERSNR,
qrrAussen.NUTZUNG as AUSSEN_NUTZUNG
from rkv.QRR_TUER rkvTuer
left join rkv.QRR_RAUM qrrInnen on rkvTuer.ZU_RAUM_INNEN = qrrInnen.RKV_ID
left join rkv.QRR_RAUM qrrAussen on rkvTuer.ZU_RAUM_AUSSEN = qrrAussen.RKV_ID

union all

select 
rkvFenster.RKV_ID,
46 GEWERK_ID,
qrrInnen.RKV_ID as INNEN_RKV_ID,
qrrInnen.TUERSNR as INNEN_TUERSNR,
qrrInnen.NUTZUNG as INNEN_NUTZUNG,
qrrAussen.RKV_ID as  AUSSEN_RKV_ID,
qrrAussen.TUERSNR as AUSSEN_TUERSNR,
qrrAussen.NUTZUNG as AUSSEN_NUTZUNG
from rkv.QRR_FENSTER rkvFenster
left join rkv.QRR_RAUM qrrInnen on rkvFenster.ZU_RAUM_INNEN = qrrInnen.RKV_ID
left join rkv.QRR_RAUM qrrAussen on rkvFenster.ZU_RAUM_AUSSEN = qrrAussen.RKV_ID
) as rkvElements
where rkvElements.RKV_ID = @rkvid and rkvElements.GEWERK_ID=@gewerkid
"

        ' Ids shorter than ten characters skip the query entirely. secProvider is used without a
        ' Nothing check. Read access on any one of the three areas is enough.
        If rkvId <> String.Empty AndAlso rkvId.Length >= 10 Then
            Dim secPolicyOBJ = secProvider.GetInheritedSecPolicyProjectDependend(ProvidedNameObj, rkvId.Substring(0, 10))
            Dim secPolicyFMSTree = secProvider.GetInheritedSecPolicyProjectDependend(ProvidedNameFMSTree, rkvId.Substring(0, 10))
            Dim secPolicyTicketing = secProvider.GetInheritedSecPolicyProjectDependend("Ticketing", rkvId.Substring(0, 10))
            If secPolicyOBJ.AllowRead OrElse secPolicyFMSTree.AllowRead OrElse secPolicyTicketing.AllowRead Then
                Dim tmpTable As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvId), ds.GetNewParameter("@gewerkid", gewerkId))
                If tmpTable IsNot Nothing AndAlso tmpTable.Rows.Count > 0 Then Return tmpTable
            End If
        End If
        ' Denied access, too short an id and no matching rows all return a column-less empty
        ' table, so callers should check Rows.Count rather than read columns.
        Return New DataTable
    End Function

    Public Shared Function SelectRkvIdFromElementGuid(ds As TORTERIODataSource, guid As String) As Tuple(Of String, Integer)
        ' object_id yields NULL when the table does not exist, so the item lookup runs only when
        ' the check returns a value.
        Dim versionCheck = ds.GetValue("select object_id('[RKV].[T_ITEMS_ELEMENT_UID]')")
        If versionCheck IsNot Nothing Then
            Dim dt = ds.RunQuery("select rkv_id, GEWERK_ID from [RKV].[T_ITEMS_ELEMENT_UID] where ITEM_UID=@itemuid", ds.GetNewParameter("@itemuid", guid))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Only the first matching row is used. The row items are converted implicitly to
                ' String and Integer.
                Return New Tuple(Of String, Integer)(dt.Rows(0).Item("rkv_id"), dt.Rows(0).Item("GEWERK_ID"))
            End If
        End If
        Return Nothing
    End Function

    Public Shared Function GetAreaRowByPoint(ds As TORTERIODataSource, x As Double, y As Double, dwgName As String) As DataRow
        Dim dtRowPosInArea As DataRow = Nothing
        ' TOP 1 with ORDER BY AREA picks the smallest active area on the drawing that contains the
        ' point. With nested areas this is the innermost one.
        Dim sqlQuery = "
														select top 1 * from rkv.t_items_area ar
														where ar.DWG_NAME = @dwgname
														and ar.end_date is null
														and rkv.IsPointInArea(ar.id,@x,@y) <> 0
														order by ar.AREA"
        Dim dtPosInArea = ds.RunQuery(sqlQuery, ds.GetNewParameter("@x", x), ds.GetNewParameter("@y", y), ds.GetNewParameter("@dwgname", dwgName))
        ' If RunQuery returns Nothing, the ?. comparison evaluates to Nothing, which If treats as
        ' False, so the method returns Nothing.
        If dtPosInArea?.Rows.Count > 0 Then
            dtRowPosInArea = dtPosInArea.Rows(0)
        End If
        Return dtRowPosInArea
    End Function

End Class
