Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure

''' <summary>
''' Start of the desktop program: reads its settings (App.config), opens the project's data sources
''' (XMLProject.ActiveProject), logs a user in through the security provider, sets PlugInManager.Instance
''' and shows the main window.
''' "--setup-db &lt;password&gt;" creates the database of the default data source from the scripts in db/
''' and gives the first login user (admin) that password.
''' </summary>
Public Module Program

    <STAThread>
    Public Sub Main(args As String())
        Dim ds As TORTERIODataSource = XMLProject.ActiveProject.DefaultDataSource
        If args.Length = 2 AndAlso args(0) = "--setup-db" Then
            SetupDatabase(ds, args(1))
            Return
        End If
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' An error in a screen is shown and logged, as the product's LogHandler does, and the program goes on.
        AddHandler Application.ThreadException, Sub(sender, e) LogHandler.ShowError(GetType(Program), e.Exception.Message, e.Exception)
        Using login As New LoginForm(ds)
            If login.ShowDialog() <> DialogResult.OK Then Return
            PlugInManager.Instance = New PlugInManager() With {.SecurityProvider = login.SecurityProvider}
        End Using
        Application.Run(New MainForm())
    End Sub

    ''' <summary>Runs db/schema.sql, functions.sql and firstlogin.sql, then sets the password of the first user.</summary>
    Public Sub SetupDatabase(ds As TORTERIODataSource, adminPassword As String)
        Dim folder = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db")
        For Each script In {"schema.sql", "functions.sql", "firstlogin.sql"}
            ' Batch by batch (a batch ends at a line "GO"), so that SQL Server's own provider runs them too.
            For Each batch In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(IO.Path.Combine(folder, script)), "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                If batch.Trim() <> "" Then ds.ExcecuteNonQuery(batch)
            Next
        Next
        TORTERIO.BLL.FMWebLayer.SetPassword(ds, 1, adminPassword)
        Console.WriteLine("Datenbank angelegt; Benutzer admin")
    End Sub

End Module
