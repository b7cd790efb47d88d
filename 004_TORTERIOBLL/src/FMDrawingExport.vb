' Selects drawings from the take-over log that still wait for web export, keeping one entry per
' DWG_NAME, and marks entries as handled by setting WebPlanExportDate. A NULL WebPlanExportDate
' marks an entry as pending, so every update here removes the rows it stamps from later
' selections. GetNodeIdFromDwfPath maps a DWF path to the Id of its fmsProject row.
Imports TORTERIO.XMLStructure
Imports System.Data.Common

Public Class FMDrawingExport

    Public Shared Function GetPlaeneToExport(ds As TORTERIODataSource) As DataTable
        'Weitere Konsolidierung, um nicht zwei mal den selben Panen uns WebApi zu schicken
        Dim sql As String = "select * from" & vbNewLine
        sql &= "(" & vbNewLine
        sql &= "select" & vbNewLine
        ' Rows are numbered per DWG_NAME among the pending entries that have FMSAnlegen "JA" and a
        ' non-empty DWF_PATH. Only number 1 is returned, so each drawing name appears once even
        ' when it is logged several times.
        sql &= "ROW_NUMBER() OVER(PARTITION BY DWG_NAME ORDER BY UEB_DATE,UEB_TIME DESC) AS Row#" & vbNewLine
        sql &= ",*" & vbNewLine
        sql &= "from [RKV].[T_UEBERNAHME_LOG]" & vbNewLine
        sql &= "where WebPlanExportDate is NULL and FMSAnlegen = 'JA' and isnull(DWF_PATH,'') <> ''" & vbNewLine
        sql &= ") x" & vbNewLine
        sql &= "where Row# = 1" & vbNewLine
        sql &= "order by DWG_NAME" & vbNewLine
        Dim dt As DataTable = ds.RunQuery(sql)
        Return dt
    End Function


    ''' <summary>
    ''' Stamps every pending entry except number 1 per DWG_NAME. Unlike GetPlaeneToExport, this
    ''' numbering runs over all pending rows, without the FMSAnlegen and DWF_PATH filters.
    ''' </summary>
    Public Shared Function SetDuplicatePlaeneExported(ds As TORTERIODataSource) As DataTable
        Dim sql As String = "update [RKV].[T_UEBERNAHME_LOG]" & vbNewLine
        sql &= "set WebPlanExportDate = GETDATE()" & vbNewLine
        sql &= "where autoid in (" & vbNewLine
        sql &= "select autoid from" & vbNewLine
        sql &= "(" & vbNewLine
        sql &= "select" & vbNewLine
        sql &= "ROW_NUMBER() OVER(PARTITION BY DWG_NAME ORDER BY UEB_DATE,UEB_TIME DESC) AS Row#" & vbNewLine
        sql &= ",*" & vbNewLine
        sql &= "from [RKV].[T_UEBERNAHME_LOG]" & vbNewLine
        sql &= "where WebPlanExportDate is NULL" & vbNewLine
        sql &= ") x" & vbNewLine
        sql &= "where Row# > 1" & vbNewLine
        sql &= ")" & vbNewLine
        Dim dt As DataTable = ds.RunQuery(sql)
        Return dt
    End Function

    ''' <summary>
    ''' Stamps every row that is still pending, whatever its FMSAnlegen or DWF_PATH, and leaves
    ''' WebPlanExported untouched.
    ''' </summary>
    Public Shared Sub SetPlaeneToExportAsExported(ds As TORTERIODataSource)
        Dim sql As String = "update [RKV].[T_UEBERNAHME_LOG]" & vbNewLine
        sql &= "set WebPlanExportDate = GETDATE()" & vbNewLine
        sql &= "where WebPlanExportDate is NULL" & vbNewLine
        Dim dt As DataTable = ds.RunQuery(sql)
    End Sub

    ''' <summary>
    ''' Also sets WebPlanExported to 1, which sets rows exported this way apart from those only
    ''' stamped by the other updates.
    ''' </summary>
    Public Shared Sub SetPlanExported(ds As TORTERIODataSource, id As Integer)
        Dim sql As String = "update [RKV].[T_UEBERNAHME_LOG]" & vbNewLine
        sql &= "set WebPlanExportDate = GETDATE(), WebPlanExported = 1" & vbNewLine
        sql &= "where AutoID = @id" & vbNewLine
        Dim dt As DataTable = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@id", id)})
    End Sub

    ''' <summary>
    ''' Returns the Id of the first fmsProject row whose DWF equals the path. If no row matches, or
    ''' the table is Nothing, the lifted comparison is not True and Nothing is returned.
    ''' </summary>
    Public Shared Function GetNodeIdFromDwfPath(ds As TORTERIODataSource, dwfPath As String) As Integer?
        Dim sql As String = "select * from fmsProject" & vbNewLine
        sql &= "where DWF =  @dwf" & vbNewLine
        Dim dt As DataTable = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("dwf", dwfPath)})
        Dim retVal As New Integer?
        If dt?.Rows.Count > 0 Then
            retVal = CType(dt.Rows(0)("Id"), Integer?)
        End If
        Return retVal

    End Function
End Class
