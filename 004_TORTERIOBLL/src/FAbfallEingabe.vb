' Shows, adds and deletes numeric entries (a value plus a note) in T_ABM_EINGABEHILFE for one
' detail ID, year and kind, and hands their total back through the shared PSumme. On load it first
' builds the grid columns, then queries the rows and binds the resulting DataTable to the grid.
' Adding and deleting run SQL through the data source and then reload the grid. Closing the form
' recomputes PSumme from the bound table, so a caller reads PSumme after the dialog closes. All of
' this happens only when the area passed in is "Abfallmanagement".
Imports TORTERIO.XMLStructure

Public Class FAbfallEingabe

    Private m_ds As TORTERIODataSource
    Private m_bereich As String = ""
    Private m_DetailID As String = ""
    Private m_jahr As String = ""
    Private m_art As String = ""

    ''' <summary>
    ''' Shared by every instance and set to 0 before each recompute, so it holds the total from the
    ''' last close only; for example, rows of 2.5 and 4 give 6.5.
    ''' </summary>
    Public Shared PSumme As Double = 0

    Sub New(ByVal ds As TORTERIODataSource, ByVal Bereich As String, ByVal DetailID As String, ByVal Ueberschrift As String, ByVal jahr As String, ByVal art As String)
        InitializeComponent()

        m_ds = ds
        m_bereich = Bereich
        m_DetailID = DetailID
        m_jahr = jahr
        m_art = art

        lbUeberschrift.Text = Ueberschrift
    End Sub

    Private Sub FAbfallEingabe_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The columns are added by hand in LoadStruktur and mapped to fields through
        ' DataPropertyName, so auto-generation is turned off to keep the query's fields from
        ' adding duplicate columns.
        dgEingabe.AutoGenerateColumns = False

        ' The structure must exist before the data is bound, so the table's fields land in the
        ' named columns.
        LoadStruktur()
        LoadDaten()
    End Sub

    Private Sub LoadStruktur()
        Try
            If m_bereich = "Abfallmanagement" Then
                AddTextboxColumnToDG(dgEingabe, "colWert", "Wert", "valuefloat", 10, 70, DataGridViewAutoSizeColumnsMode.None, False, True)
                AddTextboxColumnToDG(dgEingabe, "colAnmkerung", "Anmerkung", "anmerkung", 250, 100, DataGridViewAutoSizeColumnsMode.Fill, False, True)
                AddDeleteColumn(dgEingabe)

                ' This column is hidden and read-only and carries the row key, which the delete
                ' handler reads to build its delete statement.
                AddTextboxColumnToDG(dgEingabe, "colAutoID", "autoid", "autoid", 10, 10, DataGridViewAutoSizeColumnsMode.None, True, False)
            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal; for example, O'Neil
    ''' becomes O''Neil. Nothing gives an empty string.
    ''' </summary>
    Private Function SqlText(ByVal wert As String) As String
        If wert Is Nothing Then Return ""
        Return wert.Replace("'", "''")
    End Function

    Private Sub LoadDaten()
        Try
            If m_bereich = "Abfallmanagement" Then
                ' Filters by the three values given to the constructor, and each reload replaces
                ' the grid's data source with a fresh table.
                Dim sql As String = "select * from T_ABM_EINGABEHILFE where bereich='Abfallmanagement' and detailId='" & SqlText(m_DetailID) & "' and jahr='" & SqlText(m_jahr) & "' and art='" & SqlText(m_art) & "'"
                Dim dt As DataTable = m_ds.RunQuery(sql)
                dgEingabe.DataSource = dt
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            If m_bereich = "Abfallmanagement" Then
                PSumme = 0

                ' Sums over the bound table, not the grid cells, so the total reflects the rows as
                ' last loaded from the database.
                For Each zeile As DataRow In CType(dgEingabe.DataSource, DataTable).Rows
                    PSumme += zeile("valuefloat")
                Next

                Me.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click

        Try
            If m_bereich = "Abfallmanagement" Then
                ' The comma is swapped for a point and the text is parsed invariantly, so "3,5"
                ' and "3.5" both give 3.5. Text that does not parse throws before the insert and
                ' is reported by the message below.
                Dim wert As Double = Double.Parse(tbWert.Text.ToString.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
                ' The value is written with the invariant culture, so the SQL always gets a point
                ' as its decimal separator.
                Dim sql As String = "insert into T_ABM_EINGABEHILFE(bereich,DetailId,valuefloat,jahr,Art,Anmerkung) values('Abfallmanagement','" & SqlText(m_DetailID) & "'," & wert.ToString(Globalization.CultureInfo.InvariantCulture) & ",'" & SqlText(m_jahr) & "','" & SqlText(m_art) & "','" & SqlText(tbAnmerkung.Text) & "')"
                m_ds.ExcecuteNonQuery(sql)
            End If

            tbWert.Text = ""
            tbAnmerkung.Text = ""
            MsgBox("Speichern erfolgreich ", MsgBoxStyle.Information)
            LoadDaten()
        Catch ex As Exception
            MsgBox("Fehler beim Speichern der Daten. " & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one text column bound to Datenfeldname. A format is applied only when FormatStyle is
    ''' not empty.
    ''' </summary>
    Private Sub AddTextboxColumnToDG(ByVal dg As DataGridView, ByVal Spaltenname As String, ByVal Headertext As String, ByVal Datenfeldname As String, ByVal maxlenght As Integer, ByVal Spaltenbreite As Integer, Optional ByVal auffuellen As System.Windows.Forms.DataGridViewAutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, Optional ByVal onlyread As Boolean = False, Optional ByVal Visible As Boolean = True, Optional ByVal FormatStyle As String = "", Optional ByVal Alignemnt As System.Windows.Forms.DataGridViewContentAlignment = DataGridViewContentAlignment.NotSet)
        Dim col As New System.Windows.Forms.DataGridViewTextBoxColumn()
        col.MaxInputLength = maxlenght
        col.Width = Spaltenbreite
        col.Name = Spaltenname
        col.HeaderText = Headertext
        col.DataPropertyName = Datenfeldname
        col.AutoSizeMode = auffuellen
        col.ReadOnly = onlyread
        col.Visible = Visible
        If FormatStyle <> String.Empty Then col.DefaultCellStyle.Format = FormatStyle
        dg.Columns.Add(col)
    End Sub

    Private Sub AddDeleteColumn(ByVal dg As DataGridView)
        ' An unbound image column whose only job is to be clicked; the click handler recognises it
        ' by the name colDelete.
        Dim colDelete As New DataGridViewImageColumn
        colDelete.Image = My.Resources.i_del
        colDelete.Name = "colDelete"
        colDelete.Width = 40
        colDelete.HeaderText = ""
        dg.Columns.Add(colDelete)
    End Sub

    Private Sub dgEingabe_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgEingabe.CellContentClick
        Try
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                ' Only clicks in the delete image column act; clicks on any other cell do nothing.
                If dgEingabe.Columns(e.ColumnIndex).Name = "colDelete" Then
                    If m_bereich = "Abfallmanagement" Then
                        If MsgBox("Wollen Sie den Eintrag wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            ' The key comes from the hidden autoid column of the clicked row and
                            ' is appended to the SQL as an unquoted number.
                            Dim sql As String = "delete from T_ABM_EINGABEHILFE where autoid=" & dgEingabe.Rows(e.RowIndex).Cells("colautoid").Value

                            m_ds.ExcecuteNonQuery(sql)

                            MsgBox("Löschen erfolgreich", MsgBoxStyle.Information)
                            LoadDaten()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub FAbfallEingabe_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Every way of closing the form runs the sum, so PSumme is refreshed even when the window
        ' is closed without pressing Button1.
        Button1_Click(Me, Nothing)
    End Sub


End Class
