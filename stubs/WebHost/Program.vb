' Stand-in for the product's web server (it is not in the checkout): starts WebServer on the configured port.
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

Public Module Program

    ''' <summary>
    ''' TORTERIO.WebHost.exe [--admin-password kennwort]: opens the data source of the settings (connectionStrings,
    ''' appSettings DefaultDataSource), creates its tables from the scripts of appSettings DatabaseScripts when it has
    ''' none (first run), sets the password of the first user (admin, Id 1) when asked to, and serves until stopped.
    ''' </summary>
    Public Sub Main(args As String())
        Dim project = XMLProject.ActiveProject
        If project Is Nothing Then
            Console.Error.WriteLine("Keine Datenquelle in den Einstellungen (connectionStrings).")
            Environment.Exit(1)
        End If
        Dim ds = project.DefaultDataSource
        CreateDatabase(ds, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(ConfigurationManager.AppSettings("DatabaseScripts"), "db")))
        Dim pw = Array.IndexOf(args, "--admin-password")
        If pw >= 0 AndAlso pw + 1 < args.Length Then FMWebLayer.SetPassword(ds, 1, args(pw + 1))

        Dim port = CInt(If(ConfigurationManager.AppSettings("Port"), "8090"))
        Dim server As New WebServer(ds, port)
        server.Start()
        Console.WriteLine("TORTERIO web host: http://localhost:" & port & "/api/<bereich>/<method> (" & server.Functions.Count & " web functions)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' First run: a database without the table ixUser gets schema.sql, functions.sql and firstlogin.sql, batch by batch
    ''' (batches end at a line "GO"), through the data source, whatever its provider.
    ''' </summary>
    Public Sub CreateDatabase(ds As TORTERIODataSource, folder As String)
        Try
            ds.GetValue("SELECT COUNT(*) FROM ixUser")
            Return
        Catch ex As Exception
        End Try
        Console.WriteLine("Lege die Datenbank an aus " & folder)
        For Each script In {"schema.sql", "functions.sql", "firstlogin.sql"}
            Dim sql = IO.File.ReadAllText(IO.Path.Combine(folder, script))
            For Each batch In Regex.Split(sql, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If batch.Trim() <> "" Then ds.ExcecuteNonQuery(batch)
            Next
        Next
    End Sub

End Module
