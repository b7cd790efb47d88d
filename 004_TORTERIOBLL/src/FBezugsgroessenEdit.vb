' Lets the user view, add, rename and delete the Bezugsgroessen records of one module in a grid.
' On load, the grid first gets a text column bound to the field bezugsgroesse and a delete column.
' The module's rows are then fetched into a DataTable and bound to the grid. Adding and deleting
' go straight to the data layer and reload the whole table, while edits in the grid stay in the
' DataTable until saving sends each modified row with the current user's ID. Every handler catches
' its own exceptions and reports them through LogHandler.ShowError.
Imports TORTERIO.XMLStructure

Public Class FBezugsgroessenEdit

    ''' <summary>
    ''' Passed to every data layer call.
    ''' </summary>
    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' The table bound to the grid, replaced by a fresh one on each LoadDaten.
    ''' </summary>
    Private m_dt As DataTable
    ''' <summary>
    ''' Its ToString value filters which rows are loaded and tags newly inserted rows.
    ''' </summary>
    Private m_Modulname As EnumModulname

    Sub New(ByVal ds As TORTERIODataSource, ByVal Modulname As EnumModulname)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds
        m_Modulname = Modulname
        ' Without this, binding would add a column for every table field, such as autoid, beside
        ' the columns built in LoadStruktur.
        dgBezugsgroessen.AutoGenerateColumns = False
    End Sub

    Private Sub fbezugsgroessenedit_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' The columns must exist before the DataSource is set so that binding fills them and
            ' no others.
            LoadStruktur()
            LoadDaten()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FBezugsgroessenEdit), "Fehler beim Laden " & ex.Message, ex)
        End Try
    End Sub


    Private Sub LoadStruktur()
        Try
            FMCommon.AddTextboxColumnToDG(dgBezugsgroessen, "colbezugsgroessen", "Bezugsgroessen", "bezugsgroesse", 250, 50, DataGridViewAutoSizeColumnsMode.Fill, False, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            FMCommon.AddDeleteColumnToDG(dgBezugsgroessen)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FBezugsgroessenEdit), "Fehler beim Laden der Struktur " & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoadDaten()
        Try
            ' A freshly fetched table starts with unchanged row states, so changes made in the
            ' previous table are not carried over.
            m_dt = FMLiegenschaftsLayer.GetAlleBezugsgroessen(m_ds, m_Modulname.ToString())
            dgBezugsgroessen.DataSource = m_dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FBezugsgroessenEdit), "Fehler beim Laden der Daten " & ex.Message, ex)
        End Try
    End Sub

    Private Sub dgbezugsgroessen_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgBezugsgroessen.CellContentClick
        Try
            Dim dv As DataRowView

            ' Header clicks give negative indexes and have no bound row behind them.
            If e.RowIndex < 0 Then
                Exit Sub
            End If

            If e.ColumnIndex < 0 Then
                Exit Sub
            End If

            ' Only the column named colDelete deletes; clicks in the text column are ignored.
            If Me.dgBezugsgroessen.Columns.Item(e.ColumnIndex).Name = "colDelete" Then
                If MsgBox("Wollen Sie die Bezugsgröße wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    dv = CType(dgBezugsgroessen.Rows(e.RowIndex).DataBoundItem, DataRowView)
                    ' The record is removed by its autoid, and the grid is reloaded rather than
                    ' the row being dropped locally.
                    FMLiegenschaftsLayer.DeleteBezugsgroesseByAutoid(m_ds, CInt(dv("autoid")))
                    LoadDaten()
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FBezugsgroessenEdit), "Fehler" & ex.Message, ex)
        End Try
    End Sub


    Private Sub dgbezugsgroessen_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgBezugsgroessen.CellValueChanged
        ' Any edit in the grid makes saving available again.
        cmdSave.Enabled = True
    End Sub

    Private Sub Speichern()
        Try
            For Each dr As DataRow In m_dt.Rows
                ' RowState comes from the bound DataTable, so only rows edited since the last load
                ' are written.
                If dr.RowState = DataRowState.Modified Then
                    FMLiegenschaftsLayer.UpdateBezugsgroesseByAutoid(m_ds, CInt(dr.Item("autoid")), CStr(dr.Item("bezugsgroesse")), PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                End If
            Next
            MsgBox("Speichern erfolgreich", MsgBoxStyle.Information)
            cmdSave.Enabled = False
        Catch ex As Exception
            LogHandler.ShowError(GetType(FBezugsgroessenEdit), "Fehler beim Speichern " & ex.Message, ex)
        End Try
    End Sub


    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Speichern()
    End Sub

    Private Sub cmdAbschliessen_Click(sender As Object, e As EventArgs) Handles cmdAbschliessen.Click
    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
        Try
            If tbBez.Text.ToString <> String.Empty Then
                ' The text box is cleared and the grid reloaded only when the insert returns True,
                ' and no message is shown otherwise.
                If FMLiegenschaftsLayer.InsertBezugsgroesse(m_ds, tbBez.Text, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID, m_Modulname.ToString()) = True Then
                    MsgBox("Anlegen erfolgreich", MsgBoxStyle.Information)
                    tbBez.Text = ""
                    LoadDaten()
                End If
            Else
                MsgBox("Bezugsgröße muss ausgefüllt sein", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FBezugsgroessenEdit), "Fehler beim Anlegen " & ex.Message, ex)
        End Try
    End Sub
End Class
