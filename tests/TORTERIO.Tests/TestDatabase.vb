Imports TORTERIO.PlugInLib
Imports TORTERIO.SecurityService
Imports TORTERIO.XMLStructure

''' <summary>
''' A fresh database per call: the schema of db/ (schema, functions, first login) on the SQL Server stand-in,
''' as the active project's data source "DRARALIO_SQLServer" (004's My.Settings.DataSource), with
''' PlugInManager.Instance set up for the first login user (admin, Id 1), as the desktop program does.
''' </summary>
Public NotInheritable Class TestDatabase

    Public Const Provider As String = "TORTERIO.SqlServerStandIn"
    Public Const Name As String = "DRARALIO_SQLServer"

    Private Shared ReadOnly Template As New Lazy(Of String)(AddressOf CreateTemplate)

    Private Shared Function NewFileName() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "torterio-test-" & Guid.NewGuid().ToString("N") & ".db")
    End Function

    Private Shared Function CreateTemplate() As String
        Dim file = NewFileName()
        Dim ds As New TORTERIODataSource("template", Provider, "Data Source=" & file)
        TORTERIO.WebHost.Program.CreateDatabase(ds, IO.Path.Combine(IO.Path.GetDirectoryName(GetType(TestDatabase).Assembly.Location), "db"))
        ds.CloseConnection()
        Return file
    End Function

    Public Shared Function Create() As TORTERIODataSource
        Dim file = NewFileName()
        IO.File.Copy(Template.Value, file)
        Dim project As New XMLProject()
        Dim ds = project.AddDataSource(Name, Provider, "Data Source=" & file)
        XMLProject.ActiveProject = project
        PlugInManager.Instance = New PlugInManager() With {.SecurityProvider = New SecurityProvider(ds, 1)}
        Return ds
    End Function

End Class
