''' <summary>
''' DataGridView column whose cells are edited with a date picker. The cells keep the value type
''' of the bound column (a date, or a text in the cell's format such as dd.MM.yyyy); an
''' unchecked picker clears the value. With EditOnEnter a cell starts editing when it is entered.
''' </summary>
Public Class CalendarColumn
    Inherits DataGridViewColumn

    ''' <summary>
    ''' Read by Grid_CellEnter; Clone copies it explicitly, because the base Clone does not know
    ''' this property.
    ''' </summary>
    Public Property EditOnEnter As Boolean

    Public Sub New()
        ' The CalendarCell passed to the base constructor becomes the template, so every cell the
        ' grid creates for this column is a CalendarCell.
        MyBase.New(New CalendarCell())
    End Sub

    Public Overrides Property CellTemplate As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(value As DataGridViewCell)
            ' Nothing passes through, but any other cell type is rejected so the column's cells
            ' keep their date editing.
            If value IsNot Nothing AndAlso Not TypeOf value Is CalendarCell Then Throw New InvalidCastException("CalendarColumn needs a CalendarCell.")
            MyBase.CellTemplate = value
        End Set
    End Property

    Public Overrides Function Clone() As Object
        Dim copy = CType(MyBase.Clone(), CalendarColumn)
        copy.EditOnEnter = EditOnEnter
        Return copy
    End Function

    Protected Overrides Sub OnDataGridViewChanged()
        MyBase.OnDataGridViewChanged()
        ' Subscribes to the grid's CellEnter each time the column is placed in a grid, so that
        ' entering one of its cells can start editing.
        If DataGridView IsNot Nothing Then AddHandler DataGridView.CellEnter, AddressOf Grid_CellEnter
    End Sub

    Private Sub Grid_CellEnter(sender As Object, e As DataGridViewCellEventArgs)
        Dim grid = CType(sender, DataGridView)
        ' Only for this column's own index and only when the column is editable; BeginEdit(False)
        ' opens the picker without selecting all.
        If EditOnEnter AndAlso e.ColumnIndex = Index AndAlso Not Me.ReadOnly Then grid.BeginEdit(False)
    End Sub
End Class

Public Class CalendarCell
    Inherits DataGridViewTextBoxCell

    ''' <summary>
    ''' Fills the picker from the stored cell value rather than from initialFormattedValue, so both
    ''' Date values and date texts are read.
    ''' </summary>
    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        ' Mono's grid edits text box cells with its own text box; then the date is typed as text.
        Dim ctl = TryCast(DataGridView.EditingControl, CalendarEditingControl)
        If ctl Is Nothing Then Return
        Dim value = Me.GetValue(rowIndex)
        Dim d As Date
        ' A Date counts directly; a text counts when Date.TryParse accepts it in the current
        ' culture, e.g. "05.03.2024"; DBNull, Nothing or "" give no date.
        Dim hasDate = TypeOf value Is Date OrElse (value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso Date.TryParse(value.ToString, d))
        ' For text values TryParse has already filled d.
        If TypeOf value Is Date Then d = CDate(value)
        ' An empty format or a one-letter format such as "d" falls back to "dd.MM.yyyy"; a longer
        ' pattern such as "yyyy-MM-dd" is used as the picker's own pattern.
        ctl.CustomFormat = If(String.IsNullOrEmpty(dataGridViewCellStyle.Format) OrElse dataGridViewCellStyle.Format.Length = 1, "dd.MM.yyyy", dataGridViewCellStyle.Format)
        ' Without a date the picker shows today but stays unchecked, so its formatted value
        ' remains "" until the user ticks it.
        ctl.Value = If(hasDate, d, Date.Today)
        ctl.Checked = hasDate
    End Sub

    Public Overrides ReadOnly Property EditType As Type
        Get
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue As Object
        Get
            ' New rows start with DBNull, i.e. without a date, which matches an unchecked picker.
            Return DBNull.Value
        End Get
    End Property
End Class

Public Class CalendarEditingControl
    Inherits DateTimePicker
    Implements IDataGridViewEditingControl

    Private m_Changed As Boolean

    Public Sub New()
        ' The custom format lets the cell's CustomFormat take effect; the check box is what lets
        ' the user clear a date.
        Format = DateTimePickerFormat.Custom
        ShowCheckBox = True
    End Sub

    Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' Unchecked gives "", which clears the cell; checked formats with CustomFormat, e.g. 5
            ' March 2024 with "dd.MM.yyyy" gives "05.03.2024".
            Return If(Checked, Value.ToString(CustomFormat), "")
        End Get
        Set(value As Object)
            Dim d As Date
            ' Values that are Nothing or do not parse as a date leave the picker unchanged.
            If value IsNot Nothing AndAlso Date.TryParse(value.ToString, d) Then Me.Value = d
        End Set
    End Property

    Public Function GetEditingControlFormattedValue(context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        Return EditingControlFormattedValue
    End Function

    Public Sub ApplyCellStyleToEditingControl(cellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Font = cellStyle.Font
        CalendarForeColor = cellStyle.ForeColor
        CalendarMonthBackground = cellStyle.BackColor
    End Sub

    Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex

    Public Function EditingControlWantsInputKey(key As Keys, dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Arrows, Home/End, PageUp/PageDown and Space stay with the picker to move between date
        ' parts and toggle the check box; any other key goes to the grid when the grid wants it.
        Select Case key And Keys.KeyCode
            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp, Keys.Space
                Return True
            Case Else
                Return Not dataGridViewWantsInputKey
        End Select
    End Function

    Public Sub PrepareEditingControlForEdit(selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

    Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return m_Changed
        End Get
        Set(value As Boolean)
            m_Changed = value
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property

    Protected Overrides Sub OnValueChanged(eventargs As EventArgs)
        m_Changed = True
        ' Marking the current cell dirty makes the grid commit the picker's value when the cell is
        ' left.
        EditingControlDataGridView?.NotifyCurrentCellDirty(True)
        MyBase.OnValueChanged(eventargs)
    End Sub
End Class

''' <summary>
''' Search box over a DataGridView: after FilterDelay milliseconds of no typing, the rows of the
''' grid's DataView are filtered to those where any column (except ExcludeColumns) contains the
''' text. FilterPrefix and ManualFilter are combined with the text filter (AND, or OR with
''' FilterPrefixOr / ManualFilterOr), and FilterLabel shows the number of rows found.
''' </summary>
Public Class DataGridFilterBox
    Inherits UserControl

    Private WithEvents txtFilter As New TextBox With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' The interval is the typing pause, 250 ms unless FilterDelay changes it.
    ''' </summary>
    Private WithEvents m_Timer As New Timer With {.Interval = 250}
    ''' <summary>
    ''' True while the box shows the hint text, so that text is never used as a filter.
    ''' </summary>
    Private m_Placeholder As Boolean

    Public Property Datagrid As DataGridView
    Public Property ExcludeColumns As String() = New String() {}
    Public Property FilterLabel As Label
    Public Property FilterPrefix As String
    Public Property FilterPrefixOr As Boolean
    Public Property ManualFilter As String
    Public Property ManualFilterOr As Boolean

    Public Property FilterDelay As Integer
        Get
            Return m_Timer.Interval
        End Get
        Set(value As Integer)
            ' Clamped to at least 1 because a WinForms Timer rejects intervals below 1.
            m_Timer.Interval = Math.Max(1, value)
        End Set
    End Property

    ''' <summary>
    ''' Puts a text into the box (and filters by it); "" or the hint text itself shows the hint text.
    ''' </summary>
    Public Property SetFiltertext As String
        Get
            Return If(m_Placeholder, "", txtFilter.Text)
        End Get
        Set(value As String)
            ' Each change of the text box's text restarts the timer, so setting a value, or the
            ' hint, leads to a filter run after the delay.
            If String.IsNullOrEmpty(value) OrElse value = My.Resources.strFilterBox Then
                ShowPlaceholder()
            Else
                m_Placeholder = False
                txtFilter.ForeColor = SystemColors.WindowText
                txtFilter.Text = value
            End If
        End Set
    End Property

    Public Sub New()
        Controls.Add(txtFilter)
        Height = txtFilter.PreferredHeight
        ShowPlaceholder()
    End Sub

    Private Sub ShowPlaceholder()
        m_Placeholder = True
        txtFilter.ForeColor = SystemColors.GrayText
        txtFilter.Text = My.Resources.strFilterBox
    End Sub

    Private Sub txtFilter_Enter(sender As Object, e As EventArgs) Handles txtFilter.Enter
        ' Entering the box removes the hint; the resulting TextChanged filters with "" again.
        If m_Placeholder Then
            m_Placeholder = False
            txtFilter.ForeColor = SystemColors.WindowText
            txtFilter.Text = ""
        End If
    End Sub

    Private Sub txtFilter_Leave(sender As Object, e As EventArgs) Handles txtFilter.Leave
        If txtFilter.Text = "" Then ShowPlaceholder()
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As EventArgs) Handles txtFilter.TextChanged
        ' Restarting on every keystroke delays filtering until typing pauses: three characters
        ' typed 100 ms apart with a 250 ms delay give one ApplyFilter, 250 ms after the last one.
        m_Timer.Stop()
        m_Timer.Start()
    End Sub

    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        ' Stopping makes each pause filter only once.
        m_Timer.Stop()
        ApplyFilter()
    End Sub

    Private Function GetView() As DataView
        Dim source = Datagrid?.DataSource
        ' A BindingSource is unwrapped to its list; a DataTable yields its DefaultView, and any
        ' other source yields Nothing, so ApplyFilter does nothing.
        If TypeOf source Is BindingSource Then source = CType(source, BindingSource).List
        If TypeOf source Is DataTable Then Return CType(source, DataTable).DefaultView
        Return TryCast(source, DataView)
    End Function

    ''' <summary>
    ''' Sets the row filter of the grid's DataView from the text, the prefix and the manual filter.
    ''' </summary>
    Public Sub ApplyFilter()
        Dim view = GetView()
        If view Is Nothing Then Return
        Dim filter As String = ""
        ' Escaped for a RowFilter LIKE pattern: quotes are doubled and [, % and * are bracketed,
        ' e.g. "50%" becomes "50[%]".
        Dim text = SetFiltertext.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If text <> "" Then
            ' Byte-array columns are skipped; ExcludeColumns is matched on exact column names.
            Dim cols = view.Table.Columns.Cast(Of DataColumn).Where(Function(c) Not ExcludeColumns.Contains(c.ColumnName) AndAlso c.DataType IsNot GetType(Byte()))
            ' Each column is converted to text and tested with LIKE '%text%', all joined with OR;
            ' a "]" in a column name is escaped with a backslash.
            filter = String.Join(" OR ", cols.Select(Function(c) $"CONVERT([{c.ColumnName.Replace("]", "\]")}], 'System.String') LIKE '%{text}%'"))
        End If
        filter = Combine(ManualFilter, ManualFilterOr, filter)
        ' The prefix wraps the result of the manual filter, e.g. prefix "Aktiv=1" (AND), manual
        ' "Typ='A'" (OR) and text filter T give "(Aktiv=1) AND ((Typ='A') OR (T))".
        filter = Combine(FilterPrefix, FilterPrefixOr, filter)
        view.RowFilter = filter
        ' view.Count is the number of rows left after the filter, compared with all rows of the
        ' table.
        If FilterLabel IsNot Nothing Then FilterLabel.Text = If(view.Count = 0, "keine Daten gefunden!", $"{view.Count} von {view.Table.Rows.Count} Datensätzen")
    End Sub

    Private Shared Function Combine(outer As String, useOr As Boolean, inner As String) As String
        ' A blank outer filter returns inner unchanged and an empty inner filter returns outer
        ' alone, so no empty parentheses are produced.
        If String.IsNullOrWhiteSpace(outer) Then Return inner
        If inner = "" Then Return outer
        Return $"({outer}) {If(useOr, "OR", "AND")} ({inner})"
    End Function
End Class
