' Provides shared data-access helpers for IFC projects, their models and model files, and for
' assigning IFC projects to numeric FMS project ids. Each insert generates its Guid key in code
' and returns it, so callers chain the ids: AddIfcProject feeds AddIfcModel and AssignIfcProject,
' and AddIfcModel feeds AddIfcFile. Writes to models and files stamp CHUID/CHDAT. Model and file
' removals only set END_DATE, whereas assignments are physically deleted. GetIfcProjectData reads
' the hierarchy back as one flat table, skipping any row that has an END_DATE.
Imports TORTERIO.XMLStructure

Public Class FMWebPlanIfc
    ''' <summary>
    ''' The creation and change stamps get the same user, and each takes its own Date.Now, so the
    ''' two timestamps can differ by a few ticks.
    ''' </summary>
    Public Shared Function AddIfcProject(ds As TORTERIODataSource, name As String, description As String, userId As Integer) As Guid
        Dim ifcProjectId As Guid = Guid.NewGuid
        Dim insert As New InsertUpateManager(ds, "fmsProjectIfcProject")
        insert.AddDataParameter("IFC_PROJECT_ID", ifcProjectId)
        insert.AddDataParameter("NAME", name)
        insert.AddDataParameter("DESCRIPTION", description)
        insert.AddDataParameter("CRUID", userId)
        insert.AddDataParameter("CRDAT", Date.Now)
        insert.AddDataParameter("CHUID", userId)
        insert.AddDataParameter("CHDAT", Date.Now)
        insert.PerformInsert()
        Return ifcProjectId
    End Function

    ''' <summary>
    ''' Only name, description and the change stamp are rewritten; CRUID/CRDAT stay as they were
    ''' when the row was inserted.
    ''' </summary>
    Public Shared Sub UpdateIfcProject(ds As TORTERIODataSource, ifcProjectId As Guid, name As String, description As String, userId As Integer)
        Dim update As New InsertUpateManager(ds, "fmsProjectIfcProject")
        update.AddDataParameter("NAME", name)
        update.AddDataParameter("DESCRIPTION", description)
        update.AddDataParameter("CHUID", userId)
        update.AddDataParameter("CHDAT", Date.Now)
        update.AddWhereParameter("IFC_PROJECT_ID", ifcProjectId)
        update.PerformUpdate()
    End Sub

    ''' <summary>
    ''' A fresh IFC_MODEL_ID is generated for every call, so each call creates a new model row
    ''' rather than a new version of an existing one.
    ''' </summary>
    Public Shared Function AddIfcModel(ds As TORTERIODataSource, ifcProjectId As Guid, name As String, displayName As String, description As String, isVisible As Boolean, version As Integer, userId As Integer) As Guid
        Dim ifcModelId As Guid = Guid.NewGuid
        Dim insert As New InsertUpateManager(ds, "fmsProjectIfcModel")
        insert.AddDataParameter("IFC_MODEL_ID", ifcModelId)
        insert.AddDataParameter("IFC_PROJECT_ID", ifcProjectId)
        insert.AddDataParameter("NAME", name)
        insert.AddDataParameter("DISPLAY_NAME", displayName)
        insert.AddDataParameter("DESCRIPTION", description)
        insert.AddDataParameter("IS_VISIBLE", isVisible)
        insert.AddDataParameter("VERSION_NUM", version)
        insert.AddDataParameter("CRUID", userId)
        insert.AddDataParameter("CRDAT", Date.Now)
        insert.AddDataParameter("CHUID", userId)
        insert.AddDataParameter("CHDAT", Date.Now)
        insert.PerformInsert()
        Return ifcModelId
    End Function

    ''' <summary>
    ''' VERSION_NUM is overwritten in place on the existing row; no history row is kept.
    ''' </summary>
    Public Shared Sub UpdateIfcModel(ds As TORTERIODataSource, ifcModelId As Guid, name As String, displayName As String, description As String, isVisible As Boolean, version As Integer, userId As Integer)
        Dim update As New InsertUpateManager(ds, "fmsProjectIfcModel")
        update.AddDataParameter("NAME", name)
        update.AddDataParameter("DISPLAY_NAME", displayName)
        update.AddDataParameter("DESCRIPTION", description)
        update.AddDataParameter("IS_VISIBLE", isVisible)
        update.AddDataParameter("VERSION_NUM", version)
        update.AddDataParameter("CHUID", userId)
        update.AddDataParameter("CHDAT", Date.Now)
        update.AddWhereParameter("IFC_MODEL_ID", ifcModelId)
        update.PerformUpdate()
    End Sub

    ''' <summary>
    ''' This is a soft removal: the row stays in the table, but GetIfcProjectData ignores it. The
    ''' model's files are not ended here, yet they drop out of that query too, because models are
    ''' inner-joined.
    ''' </summary>
    Public Shared Sub RemoveIfcModel(ds As TORTERIODataSource, ifcModelId As Guid, userId As Integer)
        Dim update As New InsertUpateManager(ds, "fmsProjectIfcModel")
        update.AddDataParameter("END_DATE", Date.Now)
        update.AddDataParameter("CHUID", userId)
        update.AddDataParameter("CHDAT", Date.Now)
        update.AddWhereParameter("IFC_MODEL_ID", ifcModelId)
        update.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Only the file name and path are stored; the file content itself is not handled here.
    ''' </summary>
    Public Shared Function AddIfcFile(ds As TORTERIODataSource, ifcModelId As Guid, fileName As String, filePath As String, userId As Integer) As Guid
        Dim fileId As Guid = Guid.NewGuid
        Dim insert As New InsertUpateManager(ds, "fmsProjectIfcModelFile")
        insert.AddDataParameter("IFC_FILE_ID", fileId)
        insert.AddDataParameter("IFC_MODEL_ID", ifcModelId)
        insert.AddDataParameter("FILE_NAME", fileName)
        insert.AddDataParameter("FILE_PATH", filePath)
        insert.AddDataParameter("CRUID", userId)
        insert.AddDataParameter("CRDAT", Date.Now)
        insert.AddDataParameter("CHUID", userId)
        insert.AddDataParameter("CHDAT", Date.Now)
        insert.PerformInsert()
        Return fileId
    End Function

    ''' <summary>
    ''' Soft removal as for models: END_DATE hides the file from GetIfcProjectData while the row
    ''' remains.
    ''' </summary>
    Public Shared Sub RemoveIfcFile(ds As TORTERIODataSource, ifcFileId As Guid, userId As Integer)
        Dim update As New InsertUpateManager(ds, "fmsProjectIfcModelFile")
        update.AddDataParameter("END_DATE", Date.Now)
        update.AddDataParameter("CHUID", userId)
        update.AddDataParameter("CHDAT", Date.Now)
        update.AddWhereParameter("IFC_FILE_ID", ifcFileId)
        update.PerformUpdate()
    End Sub

    ''' <summary>
    ''' No duplicate check is made, so callers can use IsIfcProjectAssigned first. Assignment rows
    ''' carry only creation stamps, never CHUID/CHDAT.
    ''' </summary>
    Public Shared Function AssignIfcProject(ds As TORTERIODataSource, ifcProjectId As Guid, fmsProjectId As Integer, userId As Integer) As Guid
        Dim assignId As Guid = Guid.NewGuid
        Dim insert As New InsertUpateManager(ds, "fmsProjectIfcProjectAssign")
        insert.AddDataParameter("ASSIGN_UID", assignId)
        insert.AddDataParameter("IFC_PROJECT_ID", ifcProjectId)
        insert.AddDataParameter("FMS_PROJECT_ID", fmsProjectId)
        insert.AddDataParameter("CRUID", userId)
        insert.AddDataParameter("CRDAT", Date.Now)
        insert.PerformInsert()
        Return assignId
    End Function

    ''' <summary>
    ''' The scalar COUNT(*) comes back as Object, and the comparison with 0 relies on VB late-bound
    ''' conversion.
    ''' </summary>
    Public Shared Function IsIfcProjectAssigned(ds As TORTERIODataSource, ifcProjectId As Guid, fmsProjectId As Integer) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM fmsProjectIfcProjectAssign WHERE IFC_PROJECT_ID = @ifcProjectId AND FMS_PROJECT_ID = @fmsProjectId"
        Dim count As Object = ds.GetValue(sql, {ds.GetNewParameter("@ifcProjectId", ifcProjectId), ds.GetNewParameter("@fmsProjectId", fmsProjectId)})
        Return count > 0
    End Function

    ''' <summary>
    ''' This is a hard delete, and it removes every row for the pair, including any duplicates
    ''' created by repeated AssignIfcProject calls.
    ''' </summary>
    Public Shared Sub RemoveIfcProjectAssignment(ds As TORTERIODataSource, ifcProjectId As Guid, fmsProjectId As Integer)
        Dim sql As String = "DELETE FROM fmsProjectIfcProjectAssign WHERE IFC_PROJECT_ID = @ifcProjectId AND FMS_PROJECT_ID = @fmsProjectId"
        ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@ifcProjectId", ifcProjectId), ds.GetNewParameter("@fmsProjectId", fmsProjectId)})
    End Sub

    ''' <summary>
    ''' Returns one row per active file of each active model. A model without files appears once,
    ''' with null file columns, because of the LEFT JOIN. A project without active models returns no
    ''' rows at all, because of the INNER JOIN. For example, two active models with 3 files and 0
    ''' files give 4 rows. The row-number subquery keeps, per project and model id, only the
    ''' non-ended row with the highest VERSION_NUM.
    ''' </summary>
    Public Shared Function GetIfcProjectData(ds As TORTERIODataSource, ifcProjectId As Guid) As DataTable
        Dim sql As String = "
        SELECT 
            p.IFC_PROJECT_ID, 
            p.NAME AS ProjectName, 
            p.DESCRIPTION AS ProjectDescription, 
            rm.IFC_MODEL_ID, 
            rm.NAME AS ModelName, 
            rm.DISPLAY_NAME AS ModelDisplayName, 
            rm.DESCRIPTION AS ModelDescription, 
            rm.VERSION_NUM AS ModelVersion, 
            rm.IS_VISIBLE AS ModelIsVisible,
            f.IFC_FILE_ID, 
            f.FILE_NAME AS FileName, 
            f.FILE_PATH AS FilePath
        FROM fmsProjectIfcProject p
        INNER JOIN 
        (
            select *, ROW_NUMBER() OVER (PARTITION BY IFC_PROJECT_ID,IFC_MODEL_ID ORDER BY [VERSION_NUM] DESC) rownum
            from fmsProjectIfcModel m
            where m.END_DATE is null
        ) rm ON p.IFC_PROJECT_ID = rm.IFC_PROJECT_ID and rm.rownum = 1
        LEFT JOIN fmsProjectIfcModelFile f ON rm.IFC_MODEL_ID = f.IFC_MODEL_ID AND f.END_DATE IS NULL
        WHERE p.IFC_PROJECT_ID = @ifcProjectId AND p.END_DATE IS NULL
    "
        Return ds.RunQuery(sql, {ds.GetNewParameter("@ifcProjectId", ifcProjectId)})
    End Function

End Class
