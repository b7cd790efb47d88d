' Lets the user view the rows of table t_doc_cat in the grid dgKat and save edited category names
' back to the database. On load, the grid columns are built first and the query result is bound
' afterwards, so the rows land in predefined columns; the constructor switches AutoGenerateColumns
' off so no extra columns appear. Any cell change enables the save button. Saving walks the bound
' DataTable for modified rows and issues one update per row.
Imports TORTERIO.XMLStructure

Public Class FDocKategorieEdit
    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' Table bound to dgKat; it holds the grid edits and their row states until they are saved.
    ''' </summary>
    Private m_dt As DataTable

    Public Sub New(ds As TORTERIODataSource)
        InitializeComponent()
        m_ds = ds
        dgKat.AutoGenerateColumns = False
    End Sub


    Private Sub FDocKategorieEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadStruktur()
            LoadDaten()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocKategorieEdit), "Fehler beim Laden " & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoadStruktur()
        Try
            AddTextboxColumnToDG(dgKat, "colCategoryID", "Katid", "CategoryID", 10, 50, DataGridViewAutoSizeColumnsMode.None, True, False, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            AddTextboxColumnToDG(dgKat, "colCategory", "Kategorie", "Category", 150, 200, DataGridViewAutoSizeColumnsMode.Fill, False, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            AddTextboxColumnToDG(dgKat, "colCatDir", "Verzeichnis", "CatDir", 10, 180, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            AddTextboxColumnToDG(dgKat, "colProvName", "Providedname", "providedname", 10, 180, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocKategorieEdit), "Fehler beim Laden der Struktur " & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoadDaten()
        Try
            Dim mQuery As String = "select * from t_doc_cat order by providedname,category "
            m_dt = m_ds.RunQuery(mQuery)
            dgKat.DataSource = m_dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocKategorieEdit), "Fehler beim Laden der Daten " & ex.Message, ex)
        End Try
    End Sub

    Private Sub dgKat_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgKat.CellValueChanged
        cmdSave.Enabled = True
    End Sub

    Private Sub Speichern()
        Try
            For Each dr As DataRow In m_dt.Rows
                ' Only rows edited since loading are written; added or deleted rows are not
                ' handled here. Only the category column is sent, keyed by categoryid.
                If dr.RowState = DataRowState.Modified Then
                    Dim iub As New InsertUpateManager(m_ds, "t_doc_cat")
                    iub.AddDataParameter("category", dr("category"))
                    iub.AddWhereParameter("categoryid", dr("categoryID"))
                    iub.PerformUpdate()
                End If
            Next
            ' Reached only when every update succeeded; an exception skips this message and leaves
            ' the save button enabled.
            MsgBox("Speichern erfolgreich", MsgBoxStyle.Information)
            cmdSave.Enabled = False
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocKategorieEdit), "Fehler beim Speichern " & ex.Message, ex)
        End Try
    End Sub


    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Speichern()
    End Sub
End Class
