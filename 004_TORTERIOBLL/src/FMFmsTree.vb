' Static data-access helpers for a web-plan tree, with no state kept between calls. One pair of
' methods stores which tree nodes a user has expanded in fmsprojectNodes and reads them back as a
' set. Another query loads web plans joined to property, object and latest transfer-log data. The
' remaining methods create, read, update and delete additional layers and their name/value
' parameters. Both are keyed by GUIDs generated on the client. A parameter is tied to its layer
' only by the LAYER_ID string the caller passes, and AddNewAdditional returns that identifier as a
' Guid.
Imports TORTERIO.XMLStructure

Public Class FMFmsTree

    Public Const ProvidedName As String = "FMSBaum"

    ''' <summary>
    ''' With delete=True the (NodeId, BenutzerID) row is removed; otherwise a new row is inserted
    ''' through InsertUpateManager. No lookup comes before the insert, so a second call with
    ''' delete=False for the same pair issues a second insert.
    ''' </summary>
    Public Shared Sub InsertOrDeleteExpandedNode(ds As TORTERIODataSource, nodeId As Integer, userId As Integer, delete As Boolean)
        If delete Then
            Dim sql As String = "Delete from fmsprojectNodes where NodeId=@nodeid AND BenutzerID = @userid"
            ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@nodeid", nodeId), ds.GetNewParameter("@userid", userId)})
        Else
            Dim iUMan As New InsertUpateManager(ds, "fmsprojectNodes")
            iUMan.AddDataParameter("BenutzerID", userId)
            iUMan.AddDataParameter("NodeID", nodeId)
            iUMan.PerformInsert()
        End If
    End Sub

    ''' <summary>
    ''' Builds a HashSet from the stored rows, so duplicate rows collapse into one entry and callers
    ''' can test membership cheaply. When nothing is stored for the user, the set is empty.
    ''' </summary>
    Public Shared Function SelectExpandedNodes(ds As TORTERIODataSource, userId As Integer) As IEnumerable(Of Integer)
        Dim sql As String = "Select NodeID from fmsprojectNodes where BenutzerID = " & userId
        Dim dt = ds.RunQuery(sql)
        Dim ret As New HashSet(Of Integer)
        For Each row In dt.Rows
            ' Each row is typed Object in this loop, so row("NodeID") is late bound and converted
            ' to Integer when it is added.
            ret.Add(row("NodeID"))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns one row per web plan with the property name, object description, plan name, RKV_KEY
    ''' and latest transfer time, ordered by LIEGID.
    ''' </summary>
    Public Shared Function LoadDataFMSWebPlaene(ds As TORTERIODataSource) As DataTable
        Dim sql As String = ""
        sql = sql & "Select lieg.Wirtschaftskoerper, obj.BEZ, Name, webplan.RKV_KEY, dwf, dbo.FromX14Date( isnull(rkvlog.UEB_DATE,'') + isnull(rkvlog.UEB_TIME,'')) AS UebDateTime, webplan.CHDAT, webplan.ID, End_Date, webplan.PLAN_ID " & vbNewLine
        ' The derived table webplan first takes projects matched to web plans by PROJECT_ID. It
        ' then adds DWF-name matches only for projects with no PROJECT_ID match at all, and UNION
        ' also drops exact duplicate rows.
        sql = sql & "from (select * from fmsProject fms" & vbNewLine
        sql = sql & "inner join fmsProjectWebPlan fmsPlanProjId on fms.Id = fmsPlanProjId.PROJECT_ID" & vbNewLine
        sql = sql & "union" & vbNewLine
        sql = sql & "select * from fmsProject fms" & vbNewLine
        ' isnull swaps a NULL DWF for a fixed literal before it is compared with DWF_NAME, so the
        ' comparison is never against NULL.
        sql = sql & "inner join fmsProjectWebPlan fmsPlanDwf on isnull(fms.DWF,'xx') = fmsPlanDwf.DWF_NAME" & vbNewLine
        sql = sql & "where Id not in (" & vbNewLine
        sql = sql & "select id from fmsProject fms" & vbNewLine
        sql = sql & "inner join fmsProjectWebPlan fmsPlanProjId on fms.Id = fmsPlanProjId.PROJECT_ID" & vbNewLine
        sql = sql & ")) webplan " & vbNewLine
        ' ROW_NUMBER numbers each drawing's log entries, sorted descending by the concatenated
        ' date and time string. Keeping rownum = 1 leaves at most one entry per drawing, so the
        ' left join cannot multiply plan rows, and plans without any log entry still appear.
        sql = sql & "LEFT JOIN (SELECT ROW_NUMBER() OVER (PARTITION BY dwg_name ORDER BY ueb_date + ueb_time DESC) rownum, * FROM rkv.T_UEBERNAHME_LOG) rkvlog " & vbNewLine
        sql = sql & "ON webplan.DWG_NAME = rkvlog.DWG_NAME AND rkvlog.rownum = 1" & vbNewLine
        ' LIEGID is matched to characters 1 to 6 of RKV_KEY and OBJID to characters 8 to 10
        ' (SUBSTRING start 8, length 3); character 7 is not used. The inner join drops plans whose
        ' prefix matches no property, while the left join keeps plans that have no matching
        ' object.
        sql = sql & "Inner Join T_LIEGENSCHAFT lieg On lieg.LIEGID = LEFT(webplan.RKV_KEY, 6)" & vbNewLine
        sql = sql & "left Join T_OBJEKT obj On obj.OBJID = SUBSTRING(RKV_KEY, 8, 3) And lieg.LIEGID = obj.LIEGID" & vbNewLine
        sql = sql & "Order by lieg.LIEGID"
        Dim data = ds.RunQuery(sql)
        Return data
    End Function

    Public Shared Function LoadAdditionalData(ds As TORTERIODataSource, Optional ByVal planId As String = "", Optional ByVal column As String = "") As DataTable
        Dim sql As String = "SELECT "

        If Not String.IsNullOrEmpty(planId) Then
            sql &= "*"
        Else
            sql &= "DISTINCT " & column
        End If

        sql &= " FROM fmsProjectWebPlanLayerAdditional"

        If Not String.IsNullOrEmpty(planId) Then
            sql &= " WHERE PLAN_ID = @planId"
        End If

        Dim data As DataTable
        If String.IsNullOrEmpty(planId) Then
            data = ds.RunQuery(sql)
        Else
            data = ds.RunQuery(sql, {ds.GetNewParameter("@planId", planId)})
        End If
        Return data
    End Function

    Public Shared Function LoadAdditionalParams(ds As TORTERIODataSource, Optional ByVal layerId As String = "") As DataTable
        ' A layerId of ten characters or fewer returns a DataTable with no columns and runs no
        ' query, so the empty default yields no rows. A 36-character GUID string passes the check.
        If layerId.Length > 10 Then
            Dim sql As String = "SELECT ROW_ID, LAYER_ID, PARAM_NAME, PARAM_VALUE FROM fmsProjectWebPlanLayerAdditionalParams WHERE LAYER_ID = @layerId"

            Dim data = ds.RunQuery(sql, {ds.GetNewParameter("@layerId", layerId)})
            Return data
        Else
            Return New DataTable
        End If


    End Function

    ''' <summary>
    ''' Removes every additional-layer row with this LAYER_ID. It does nothing when layerId has five
    ''' or fewer characters, including the empty default. Rows in
    ''' fmsProjectWebPlanLayerAdditionalParams for that layer are not deleted here.
    ''' </summary>
    Public Shared Sub deleteAdditional(ds As TORTERIODataSource,
                                       Optional ByVal layerId As String = "")
        If layerId.Length > 5 Then
            Dim sql As String = "DELETE FROM fmsProjectWebPlanLayerAdditional WHERE LAYER_ID = @layerId"
            ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@layerId", layerId)})
        End If
    End Sub

    ''' <summary>
    ''' Removes one parameter row by ROW_ID under the same guard: IDs of five characters or fewer
    ''' are ignored without error.
    ''' </summary>
    Public Shared Sub deleteAdditionalParam(ds As TORTERIODataSource,
                                       Optional ByVal rowId As String = "")
        If rowId.Length > 5 Then
            Dim sql As String = "DELETE FROM fmsProjectWebPlanLayerAdditionalParams WHERE ROW_ID = @rowId"
            ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@rowId", rowId)})
        End If
    End Sub


    ''' <summary>
    ''' Sets END_DATE to the server's current time on all web plans of the given project IDs. The ?.
    ''' test skips both a Nothing list and an empty one, because Nothing?.Count is Nothing and
    ''' comparing Nothing &gt; 0 is not True.
    ''' </summary>
    Public Shared Sub SetWebPlaeneEndDate(ByVal iDsList As List(Of Integer), ByVal ds As TORTERIODataSource)
        If iDsList?.Count > 0 Then
            ' The IDs travel as one parameter, for example {3, 17, 42} becomes "3;17;42". That
            ' string is handed to dbo.spSplitString with ';' as the separator, and its PNR column
            ' feeds the IN list, however many IDs there are.
            Dim ids = String.Join(";", iDsList)
            Dim sql = "UPDATE fmsProjectWebPlan SET END_DATE = GETDATE() WHERE PROJECT_ID IN (select PNR from dbo.spSplitString(@ids,';'))"
            ds.RunQuery(sql, {ds.GetNewParameter("@ids", ids)})
        End If
    End Sub

    ''' <summary>
    ''' Appends "PlanView?project=" and the ID directly to the configured RKVView_URL, so the
    ''' configured value must end with its own slash. For a base "X/" and project 12 the result is
    ''' "X/PlanView?project=12". A missing or blank setting yields an empty string rather than a
    ''' partial link.
    ''' </summary>
    Public Shared Function GetWebPlanLink(ds As TORTERIODataSource, projID As Integer) As String
        Dim RKVView_URL As String = FMWebLayer.GetWebConfigProperty(ds, "RKVView_URL", Nothing)

        If Not String.IsNullOrWhiteSpace(RKVView_URL) Then
            Return RKVView_URL & "PlanView?project=" & projID.ToString
        Else
            Return ""
        End If
    End Function

    Public Shared Sub UpdateAdditionalRow(ds As TORTERIODataSource, layerId As String, values As Dictionary(Of String, Object))

        Dim params As New List(Of Common.DbParameter)
        Dim columns As New List(Of String)
        For Each v In values
            If v.Key <> "" Then
                columns.Add($"{v.Key} = @{v.Key}")
            End If
        Next

        Dim col = String.Join(", ", columns)
        Dim sql As String = String.Format("UPDATE fmsProjectWebPlanLayerAdditional SET {0} WHERE LAYER_ID = @LayerId", col)
        For Each v In values
            ' Parameters are built as SqlClient.SqlParameter directly rather than through
            ' ds.GetNewParameter, which ties this statement to the SQL Server provider.
            params.Add(New SqlClient.SqlParameter($"@{v.Key}", v.Value))
        Next
        params.Add(New SqlClient.SqlParameter("@LayerId", layerId))

        ds.ExcecuteNonQuery(sql, params.ToArray)

    End Sub


    ''' <summary>
    ''' Follows the same pattern as UpdateAdditionalRow for one parameter row keyed by ROW_ID, but
    ''' empty keys are not skipped, so every key becomes a SET entry.
    ''' </summary>
    Public Shared Sub UpdateAdditionalParamsRow(ds As TORTERIODataSource, rowId As String, values As Dictionary(Of String, Object))

        Dim params As New List(Of Common.DbParameter)
        Dim columns As New List(Of String)
        For Each v In values
            columns.Add($"{v.Key} = @{v.Key}")
        Next

        Dim col = String.Join(", ", columns)
        Dim sql As String = String.Format("UPDATE fmsProjectWebPlanLayerAdditionalParams SET {0} WHERE ROW_ID = @rowId", col)
        For Each v In values
            params.Add(New SqlClient.SqlParameter($"@{v.Key}", v.Value))
        Next
        params.Add(New SqlClient.SqlParameter("@rowId", rowId))

        ds.ExcecuteNonQuery(sql, params.ToArray)

    End Sub

    Public Shared Function AddNewAdditional(ds As TORTERIODataSource,
                                    planId As String,
                                    displayName As String,
                                    layerName As String,
                                    layerGroupName As String,
                                    layerTypeName As String,
                                    layerProjection As String,
                                    viewLeft As Double,
                                    viewBottom As Double,
                                    viewRight As Double,
                                    viewTop As Double
                                    ) As Guid

        Dim sql As String = "INSERT INTO fmsProjectWebPlanLayerAdditional (LAYER_ID, PLAN_ID, LAYERNAME, LAYER_DISPLAYNAME, LAYER_GROUPNAME, LAYER_TYPENAME, LAYER_PROJECTION, VIEW_LEFT, VIEW_BOTTOM, VIEW_RIGHT, VIEW_TOP, IS_VISIBLE) VALUES (@layerId, @planId, @layerName, @layerDisplayName, @layerGroupName, @layerTypeName, @layerProjection, @viewLeft, @viewBottom, @viewRight, @viewTop, @isVisible)"
        ' The key is generated on the client, so the caller gets it back without a second query.
        ' Every new layer is stored with IS_VISIBLE 1.
        Dim layerId As Guid = Guid.NewGuid()
        Dim param As New List(Of Common.DbParameter)
        param.Add(ds.GetNewParameter("@layerId", layerId))
        param.Add(ds.GetNewParameter("@planId", planId))
        param.Add(ds.GetNewParameter("@layerName", layerName))
        param.Add(ds.GetNewParameter("@layerDisplayName", displayName))
        param.Add(ds.GetNewParameter("@layerGroupName", layerGroupName))
        param.Add(ds.GetNewParameter("@layerTypeName", layerTypeName))
        param.Add(ds.GetNewParameter("@layerProjection", layerProjection))
        param.Add(ds.GetNewParameter("@viewLeft", viewLeft))
        param.Add(ds.GetNewParameter("@viewBottom", viewBottom))
        param.Add(ds.GetNewParameter("@viewRight", viewRight))
        param.Add(ds.GetNewParameter("@viewTop", viewTop))
        param.Add(ds.GetNewParameter("@isVisible", 1))

        ds.ExcecuteNonQuery(sql, param.ToArray)
        Return layerId
    End Function


    Public Shared Sub AddNewAdditionalParam(ds As TORTERIODataSource, layerId As String, paramName As String, paramValue As String)
        Dim sql As String = "INSERT INTO fmsProjectWebPlanLayerAdditionalParams (ROW_ID, LAYER_ID, PARAM_NAME, PARAM_VALUE) VALUES (@rowID, @layerId, @paramName, @paramValue)"
        Dim param As New List(Of Common.DbParameter)
        ' ROW_ID is passed as the GUID's string form, whereas AddNewAdditional binds the Guid
        ' value itself.
        param.Add(ds.GetNewParameter("@rowID", Guid.NewGuid.ToString))
        param.Add(ds.GetNewParameter("@layerId", layerId))
        param.Add(ds.GetNewParameter("@paramName", paramName))
        param.Add(ds.GetNewParameter("@paramValue", paramValue))

        ds.ExcecuteNonQuery(sql, param.ToArray)
    End Sub


    ''' <summary>
    ''' Reads the four view extents of one layer. When found, it appends a Double column Bereich,
    ''' whose cells start as DBNull, for callers to fill. With no match it returns a DataTable
    ''' without any columns, so callers must check Rows.Count before reading columns.
    ''' </summary>
    Public Shared Function LoadAdditionalsViewValue(ds As TORTERIODataSource, layerId As String) As DataTable
        Dim additionalViewValue = ds.RunQuery("SELECT LAYER_ID, VIEW_LEFT, VIEW_BOTTOM, VIEW_RIGHT, VIEW_TOP FROM fmsProjectWebPlanLayerAdditional WHERE LAYER_ID = @layerId", {ds.GetNewParameter("@layerId", layerId)})
        If additionalViewValue.Rows.Count > 0 Then
            additionalViewValue.Columns.Add("Bereich", GetType(Double))
            Return additionalViewValue
        Else
            Return New DataTable
        End If
    End Function
End Class
