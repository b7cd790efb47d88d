Imports TORTERIO.XMLStructure

''' <summary>
''' Main window: a menu that opens the program's screens, and the plan drawing.
''' </summary>
Partial Public Class MainForm
    Inherits Form

    Friend WithEvents mnuMain As New MenuStrip()
    ''' <summary>Die Plandarstellung (Teil 003) mit ihrem Menü "Plan".</summary>
    Friend WithEvents Plan As New PlanView() With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "TORTERIO"
        Size = New Size(1024, 768)
        Dim mnuDatei As New ToolStripMenuItem("Datei")
        mnuDatei.DropDownItems.Add("Beenden", Nothing, Sub() Close())
        mnuMain.Items.Add(mnuDatei)
        mnuMain.Items.Add(Plan.PlanMenu)
        mnuMain.Items.Add(CreateDocumentsMenu())
        mnuMain.Items.Add(CreateFacilityMenu())
        Controls.Add(Plan)
        Controls.Add(mnuMain)
        MainMenuStrip = mnuMain
    End Sub

    ''' <summary>The data source of the active project, which the screens of the menus get.</summary>
    Private ReadOnly Property DataSource As TORTERIODataSource
        Get
            Return XMLProject.ActiveProject.DefaultDataSource
        End Get
    End Property

    ''' <summary>Shows a screen modally over the main window and disposes it.</summary>
    Private Sub ShowScreen(frm As Form)
        Using frm
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
