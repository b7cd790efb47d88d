' A selection dialog that lists the rows returned by FMFirmen.SelectFirmen for one chosen
' Liegenschaft, with a live text filter and a switch between deleted and non-deleted rows, and
' returns the picked row through SelectedRow after OK. On load, LoadLiegenschaften fills the combo
' box first, trimmed by the security policy, and adds an "Alle Liegenschaften" entry. LoadData
' then reads the combo value into m_Firma, and FillList turns the filter box and the deleted
' checkbox into a DataView row filter over that table. m_Firma is the state that LoadData,
' FillList and the grid share, so FillList depends on LoadData having filled it.
Imports Secure.Interface
Imports TORTERIO.XMLStructure
Imports TORTERIO.RalraBex_BLL.WebApiBase
Imports System.Linq

Public Class FCompanyList
    Private m_Datasource As TORTERIODataSource
    Private m_Firma As DataTable
    Private m_SelectRowId As Integer
    Private m_SingleSelect As Boolean

    Private m_SecPolicy As ISecurityPolicy
    Private m_SecurityProvider As ISecurityProvider

    Public Const ProvidedName = "Firmenverwaltung"

    ''' <summary>
    ''' Takes the first selected grid row and returns its underlying DataRow; this works because
    ''' FillList binds either a DataView or the DataTable, and both expose DataRowView items.
    ''' Returns Nothing when no row is selected.
    ''' </summary>
    Public ReadOnly Property SelectedRow As DataRow
        Get
            If dgInv.SelectedRows.Count > 0 Then
                Return CType(dgInv.SelectedRows(0).DataBoundItem, DataRowView).Row
            End If
            Return Nothing
        End Get
    End Property

    Public Property SelectRowId As Integer
        Get
            Return m_SelectRowId
        End Get
        Set(value As Integer)
            m_SelectRowId = value
        End Set
    End Property

    ''' <summary>
    ''' Wenn True, dann wird die Spalte mit der Checkbox ausgeblendet.
    ''' </summary>
    Public Property SingleSelect As Boolean
        Get
            Return Not colReport.Visible
        End Get
        Set(value As Boolean)
            colReport.Visible = Not value
        End Set
    End Property

    Public Property ShowLiegenschaft As Boolean
        Get
            Return colLiegenschaft.Visible
        End Get
        Set(value As Boolean)
            colLiegenschaft.Visible = value
        End Set
    End Property

    Public Property ShowGewerk As Boolean
        Get
            Return colGewerk.Visible
        End Get
        Set(value As Boolean)
            colGewerk.Visible = value
        End Set
    End Property

    Public Sub New(ds As TORTERIODataSource, secProvider As ISecurityProvider)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_Datasource = ds
        m_SecurityProvider = secProvider
        ' The policy for ProvidedName is fetched once here; LoadLiegenschaften later reads its
        ' GroupLevel.
        m_SecPolicy = m_SecurityProvider.GetInheritedSecPolicy(ProvidedName)

        ' Only the grid columns defined in the designer are shown, not one per table column.
        dgInv.AutoGenerateColumns = False
    End Sub

    Private Sub FCompanyList_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' The combo box must be filled first because LoadData reads cmbLiegenschaft.SelectedValue;
        ' an empty combo makes that call throw, and the error is logged.
        LoadLiegenschaften()
        LoadData()

    End Sub

#Region "Load - und Anzeige Methoden"


    Private Sub LoadData()
        Try
            m_Firma = FMFirmen.SelectFirmen(m_Datasource, m_SecurityProvider, cmbLiegenschaft.SelectedValue.ToString, chkgeloescht.Checked, False, "")

            ' Rows whose liegid is "-2" get the display text "Alle Liegenschaften" in place of
            ' their stored wirtschaftskoerper.
            For Each row As DataRow In m_Firma.Rows
                If Not IsDBNull(row("liegid")) Then
                    If row("liegid") = "-2" Then
                        row("wirtschaftskoerper") = "Alle Liegenschaften"
                    End If

                End If

            Next
            If Not m_Firma Is Nothing Then
                m_Firma.Columns("autoID").AutoIncrement = True
                ' AcceptChanges commits the label edits above, so the rows count as unchanged; the
                ' CurrentRows view in FillList still shows them.
                m_Firma.AcceptChanges()
            End If

            ' Adds one checked, toggleable item per grid column to cmnuFilter, labelled with the
            ' column header.
            For Each column As DataGridViewColumn In dgInv.Columns
                Dim mnuColumn As ToolStripMenuItem
                mnuColumn = cmnuFilter.Items.Add(column.HeaderText)
                mnuColumn.CheckOnClick = True
                mnuColumn.Checked = True
            Next

            FillList(txtFilter.Text, mnuOpLike.Checked)

        Catch ex As Exception
            LogHandler.LogError(GetType(FCompanyList), "Fehler beim Laden der Firmen!" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataView row filter from the text. For each string column it adds a LIKE or
    ''' equality clause, and for other non-date columns it adds a numeric clause. It then always
    ''' appends the deleted-flag condition.
    ''' </summary>
    Private Sub FillList(Optional Filter As String = "", Optional CompareLike As Boolean = True)
        Try
            Dim strFilter As String = ""

            If Filter <> String.Empty AndAlso Filter <> My.Resources.Resources.strFilterBox Then
                ' Doubling single quotes keeps the value inside the quoted literal; for example,
                ' O'Neil becomes O''Neil.
                Dim strValue As String = Filter.Replace("'", "''")
                Dim strLikeValue As New System.Text.StringBuilder
                For Each ch As Char In strValue
                    ' Wraps the LIKE wildcard and bracket characters in brackets so they match
                    ' literally; for example, a*b becomes a[*]b, giving "name Like '*a[*]b*'".
                    If "[]*%".IndexOf(ch) >= 0 Then
                        strLikeValue.Append("[" & ch & "]")
                    Else
                        strLikeValue.Append(ch)
                    End If
                Next

                For Each tcolumn As DataColumn In m_Firma.Columns

                    If tcolumn.DataType.FullName = GetType(String).FullName Then
                        If CompareLike Then
                            strFilter = strFilter & tcolumn.ColumnName & " Like '*" & strLikeValue.ToString & "*' OR "
                        Else
                            strFilter = strFilter & tcolumn.ColumnName & "='" & strValue & "' OR "
                        End If
                    ElseIf IsNumeric(Filter) Then
                        If tcolumn.DataType IsNot GetType(DateTime) Then
                            ' Takes a comma as the decimal separator. A clause is added only when
                            ' exactly one point remains after trimming: "12,5" becomes "12.5" and
                            ' yields "col=12.5", while "12" has no point and adds nothing.
                            Dim tFilter As String = Filter.Replace(",", ".").TrimEnd(".").TrimStart(".")
                            If CharCount(tFilter, ".") = 1 Then
                                strFilter = strFilter & tcolumn.ColumnName & "=" & tFilter & " OR "
                            End If
                        End If
                    End If
                Next
                ' Removes the trailing "OR " that the loop leaves after the last clause.
                strFilter = strFilter.Substring(0, strFilter.Length - 3) 'den letzten Operator entfernen.
            End If


            If strFilter <> String.Empty Then strFilter = strFilter & " AND "
            ' With one string column and the text x, the result is "name Like '*x*' AND  geloescht
            ' <> 1 ".
            Dim filterText = If(chkgeloescht.Checked, " geloescht = 1 ", " geloescht <> 1 ")
            strFilter = strFilter & filterText

            If strFilter <> String.Empty AndAlso m_Firma IsNot Nothing Then
                ' The view filters m_Firma without copying it, and the label shows the number of
                ' matching rows.
                Dim dataview As New DataView(m_Firma, strFilter, "", DataViewRowState.CurrentRows)

                dgInv.DataSource = dataview
                lblFilter.Text = "Anzahl: " & dataview.Count
            ElseIf strFilter = String.Empty Or Filter = My.Resources.Resources.strFilterBox Then
                dgInv.DataSource = m_Firma
                lblFilter.Text = "Anzahl: " & m_Firma.Rows.Count
            Else
                lblFilter.Text = "keine Daten gefunden!"
            End If

        Catch ex As Exception
            MsgBox("Fehler in der Funktion FillList" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the positions in Str that equal the one-character Match. An empty Str skips the loop
    ''' and returns the default 0.
    ''' </summary>
    Private Function CharCount(Str As String, Match As String) As Integer
        If Str <> String.Empty Then
            Dim iCount As Integer = 0
            For i As Integer = 0 To Str.Length - 1
                If Str.Substring(i, 1) = Match Then
                    iCount = iCount + 1
                End If
            Next
            Return iCount
        End If
    End Function

    Private Sub dgLIG_RowHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs)


    End Sub

    Private Sub dgInv_SelectionChanged(sender As Object, e As System.EventArgs) Handles dgInv.SelectionChanged
        ' OK is enabled only while exactly one row is selected, so SelectedRow is set whenever the
        ' dialog closes with OK.
        cmdOK.Enabled = dgInv.SelectedRows.Count = 1
    End Sub

    ''' <summary>
    ''' When a cell of the column named colurl is clicked, its non-empty value is passed to an
    ''' iexplore process. Any exception is swallowed.
    ''' </summary>
    Private Sub dgInv_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs)
        Try
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                Dim row As DataGridViewRow = dgInv.Rows(e.RowIndex)
                If dgInv.Columns(e.ColumnIndex).Name = "colurl" Then
                    Dim url As String = row.Cells("colurl").Value
                    If url <> String.Empty Then
                        Dim myProcess As New Process
                        myProcess.StartInfo = New ProcessStartInfo("iexplore", url)
                        myProcess.Start()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFilter.TextChanged
        ' The placeholder text is never used as a filter; any other text refilters on each
        ' keystroke.
        If txtFilter.Text <> My.Resources.Resources.strFilterBox Then
            txtFilter.ForeColor = Color.Black
            FillList(txtFilter.Text, mnuOpLike.Checked)
        End If
    End Sub

    Private Sub txtFilter_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilter.Enter
        ' On focus, the placeholder is cleared so the user starts from an empty box.
        If txtFilter.Text = My.Resources.Resources.strFilterBox Then
            txtFilter.ForeColor = Color.Gray
            txtFilter.SelectionStart = 1
            txtFilter.SelectionLength = 0
            txtFilter.Text = ""
        Else
            txtFilter.ForeColor = CType(IIf(txtFilter.Text.Length > 0, Color.Black, Color.Gray), Color)
        End If
    End Sub

    Private Sub txtFilter_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilter.Leave

        txtFilter.ForeColor = Color.Gray
        txtFilter.BackColor = Color.White
        ' On leaving an empty box, the placeholder is restored. The TextChanged this raises is
        ' ignored by the placeholder check there.
        If txtFilter.Text.Length = 0 Then
            txtFilter.Text = My.Resources.Resources.strFilterBox
        End If
    End Sub

    Private Sub picFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picFilter.Click
        ' Reloads from the source and then reapplies the current filter text.
        LoadData()

        FillList(txtFilter.Text, mnuOpLike.Checked)
    End Sub

#End Region


    ''' <summary>
    ''' Queries the distinct Liegenschaften referenced by T_FIRMENVERWALTUNG. Each is joined on the
    ''' first six characters of its liegid and shown as "name (liegid)", and empty and "-2" ids are
    ''' excluded.
    ''' </summary>
    Private Sub LoadLiegenschaften()
        Try
            Dim strsql As String = ""

            strsql = strsql & "select distinct wirtschaftskoerper + ' (' + lieg.LIEGID + ')' as wirtschaftskoerper, lieg.liegid  from T_FIRMENVERWALTUNG" & vbNewLine
            strsql = strsql & "inner join t_liegenschaft lieg on left(t_firmenverwaltung.liegid,6)=lieg.liegid " & vbNewLine
            strsql = strsql & "where len(T_FIRMENVERWALTUNG.liegid) > 0 AND T_FIRMENVERWALTUNG.liegid <> '-2' " & vbNewLine
            strsql = strsql & "order by wirtschaftskoerper"

            Dim liegenschaften As DataTable = m_Datasource.RunQuery(strsql)

            ' Only above GroupLevel 100 is each Liegenschaft checked for project-dependent read
            ' permission. Rows that fail are collected first and removed afterwards, because
            ' removing while enumerating Rows would break the loop. A row whose check throws is
            ' kept.
            If m_SecPolicy.GroupLevel > 100 Then
                Dim item2Remove As New ArrayList
                For Each row As DataRow In liegenschaften.Rows
                    Try
                        If Not m_SecurityProvider.GetInheritedSecPolicyProjectDependend(ProvidedName, row("liegid").ToString).AllowRead OrElse row("liegid") = -2 Then
                            item2Remove.Add(row)
                        End If
                    Catch ex As Exception
                    End Try
                Next

                For Each row As DataRow In item2Remove
                    liegenschaften.Rows.Remove(row)
                Next
            End If

            Dim c_row As DataRow

            ' Puts a -2 "Alle Liegenschaften" entry at the top, so it is the default selection.
            c_row = liegenschaften.NewRow
            c_row!liegid = -2
            c_row!wirtschaftskoerper = "Alle Liegenschaften"
            liegenschaften.Rows.InsertAt(c_row, 0)

            cmbLiegenschaft.DisplayMember = "wirtschaftskoerper"
            cmbLiegenschaft.ValueMember = "liegid"
            cmbLiegenschaft.DataSource = liegenschaften
            ' Binding and selecting index 0 raise SelectedIndexChanged, which runs LoadData for
            ' the -2 entry.
            cmbLiegenschaft.SelectedIndex = 0

        Catch ex As Exception
            LogHandler.LogError(GetType(FCompanyList), "Fehler beim Befüllen der Liegenschaft", ex)
        End Try
    End Sub

    Private Sub cmbLiegenschaft_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbLiegenschaft.SelectedIndexChanged
        ' Each change of Liegenschaft refetches m_Firma from the data source.
        LoadData()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.EventArgs) Handles cmdOK.Click
        ' The caller sees OK and can then read SelectedRow.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
