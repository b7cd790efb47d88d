' Extends DataGridView so that header clicks sort and a header context menu filters, both by
' setting Sort and RowFilter on the DataView behind the grid's DataSource. Left clicks build a
' Sort expression in SortString; the menu stores a RowFilter fragment per column in
' m_ColumnFilters, and all fragments joined form FilterString. ApplyToView is the one place that
' pushes both strings to the view and marks filtered headers. With a DataSource that yields no
' DataView, sorting and filtering have no effect.
Namespace TORTERIO.ADGV

    ''' <summary>Was die Spaltenköpfe eines AdvancedDataGridView können.</summary>
    <Flags>
    Public Enum ADGVColumnHeaderCellBehavior
        Disabled = 0
        Sort = 1
        Filter = 2
        ''' <summary>Gefilterte und sortierte Spalten zeigen das im Kopf.</summary>
        Status = 4
        AllowMovingDataGridViewColumns = 8
    End Enum

    ''' <summary>Wie ein Filterwert auf eine Datumsspalte angewandt wird.</summary>
    Public Enum ADGVFilterMenuDateTimeGrouping
        ''' <summary>Der ganze Tag des eingegebenen Datums.</summary>
        ByDay
        ''' <summary>Genau der eingegebene Zeitpunkt.</summary>
        YearMonthDayHourMinuteSecondMillisecond
    End Enum

    ''' <summary>
    ''' DataGridView mit Sortieren per Klick auf den Spaltenkopf und Filtern per Kontextmenü des Spaltenkopfs
    ''' (Text: enthält; Datum: Tag oder Zeitpunkt). Filter und Sortierung wirken auf die gebundene DataView
    ''' (DataTable, DataView oder BindingSource darüber); FilterString ist der RowFilter-Ausdruck.
    ''' </summary>
    Public Class AdvancedDataGridView
        Inherits DataGridView

        ''' <summary>
        ''' Grid column name to the RowFilter fragment of that column; SetColumnFilter rebuilds
        ''' m_FilterString from these entries alone.
        ''' </summary>
        Private ReadOnly m_ColumnFilters As New Dictionary(Of String, String)
        Private m_FilterString As String = ""

        ''' <summary>
        ''' The Sort flag sets the sort mode only of columns added afterwards, while clicks read the
        ''' current value.
        ''' </summary>
        Public Property DefaultCellBehavior As ADGVColumnHeaderCellBehavior = ADGVColumnHeaderCellBehavior.Sort Or ADGVColumnHeaderCellBehavior.Filter
        Public Property DefaultDateTimeGrouping As ADGVFilterMenuDateTimeGrouping = ADGVFilterMenuDateTimeGrouping.ByDay
        ''' <summary>Spaltenname (klein) → Spalte der Daten, nach der statt der angezeigten sortiert wird.</summary>
        Public Property SortDescription As New Dictionary(Of String, String)
        Public Property SortString As String = ""

        Public Sub New()
            DoubleBuffered = True
        End Sub

        Public ReadOnly Property FilterString As String
            Get
                Return m_FilterString
            End Get
        End Property

        ''' <summary>Setzt Filter (RowFilter-Ausdruck) und, wenn angegeben, Sortierung (Sort-Ausdruck) der Daten.</summary>
        Public Sub LoadFilter(filter As String, sorting As String)
            ' The per-column filters are dropped, so the given filter stands alone; the next
            ' filter set through the menu rebuilds FilterString from menu filters only, and this
            ' one is gone.
            m_ColumnFilters.Clear()
            m_FilterString = If(filter, "")
            ' Nothing keeps the current sorting; an empty string clears it.
            If sorting IsNot Nothing Then SortString = sorting
            ApplyToView()
        End Sub

        Private Function BoundView() As DataView
            Dim src As Object = DataSource
            ' A BindingSource over a DataTable exposes its DataView as List.
            If TypeOf src Is BindingSource Then src = CType(src, BindingSource).List
            If TypeOf src Is DataTable Then Return CType(src, DataTable).DefaultView
            Return TryCast(src, DataView)
        End Function

        Private Sub ApplyToView()
            Dim view As DataView = BoundView()
            If view Is Nothing Then Return
            view.RowFilter = m_FilterString
            If SortString IsNot Nothing Then view.Sort = SortString
            If (DefaultCellBehavior And ADGVColumnHeaderCellBehavior.Status) <> 0 Then
                For Each col As DataGridViewColumn In Columns
                    ' Italic marks filtered columns; Nothing returns the header to its inherited
                    ' font.
                    col.HeaderCell.Style.Font = If(m_ColumnFilters.ContainsKey(col.Name), New Font(Font, FontStyle.Italic), Nothing)
                Next
            End If
        End Sub

        Private Function DataColumnOf(col As DataGridViewColumn) As DataColumn
            Dim view As DataView = BoundView()
            If view Is Nothing OrElse String.IsNullOrEmpty(col.DataPropertyName) OrElse Not view.Table.Columns.Contains(col.DataPropertyName) Then Return Nothing
            Return view.Table.Columns(col.DataPropertyName)
        End Function

        Protected Overrides Sub OnColumnAdded(e As DataGridViewColumnEventArgs)
            MyBase.OnColumnAdded(e)
            ' Sortiert wird hier über die DataView, nicht vom Grid selbst.
            If (DefaultCellBehavior And ADGVColumnHeaderCellBehavior.Sort) <> 0 Then e.Column.SortMode = DataGridViewColumnSortMode.Programmatic
        End Sub

        Protected Overrides Sub OnColumnHeaderMouseClick(e As DataGridViewCellMouseEventArgs)
            MyBase.OnColumnHeaderMouseClick(e)
            Dim col As DataGridViewColumn = Columns(e.ColumnIndex)
            ' Sorting and filtering apply only to grid columns bound to a column of the DataTable.
            If e.Button = MouseButtons.Left AndAlso (DefaultCellBehavior And ADGVColumnHeaderCellBehavior.Sort) <> 0 AndAlso DataColumnOf(col) IsNot Nothing Then
                Dim member As String = Nothing
                ' SortDescription keys are lower-case grid column names; without an entry the
                ' bound data property is sorted.
                If Not SortDescription.TryGetValue(col.Name.ToLower(), member) Then member = col.DataPropertyName
                ' Toggle: e.g. the first click on Name gives "[Name] ASC", the second "[Name]
                ' DESC", the third ASC again; clicking another column always starts ascending.
                Dim descending As Boolean = SortString = "[" & member & "] ASC"
                SortString = "[" & member & "] " & If(descending, "DESC", "ASC")
                ApplyToView()
                ' Glyphs are set by hand because the columns are in programmatic sort mode; all
                ' others are cleared first.
                For Each c As DataGridViewColumn In Columns
                    c.HeaderCell.SortGlyphDirection = SortOrder.None
                Next
                col.HeaderCell.SortGlyphDirection = If(descending, SortOrder.Descending, SortOrder.Ascending)
            ElseIf e.Button = MouseButtons.Right AndAlso (DefaultCellBehavior And ADGVColumnHeaderCellBehavior.Filter) <> 0 AndAlso DataColumnOf(col) IsNot Nothing Then
                ShowFilterMenu(col, PointToClient(Cursor.Position))
            End If
        End Sub

        Private Sub ShowFilterMenu(col As DataGridViewColumn, location As Point)
            ' A new menu is built per click, and its handlers capture the clicked column.
            Dim menu As New ContextMenuStrip
            Dim box As New ToolStripTextBox With {.ToolTipText = "Filterwert, Eingabe übernimmt"}
            AddHandler box.KeyDown, Sub(s, k)
                                        If k.KeyCode = Keys.Enter Then
                                            SetColumnFilter(col, box.Text)
                                            menu.Close()
                                        End If
                                    End Sub
            menu.Items.Add(New ToolStripLabel("Filter " & col.HeaderText & ":"))
            menu.Items.Add(box)
            menu.Items.Add("Filter entfernen", Nothing, Sub() SetColumnFilter(col, ""))
            ' Removes all filters but keeps the current sorting, since sorting Nothing is passed.
            menu.Items.Add("Alle Filter entfernen", Nothing, Sub() LoadFilter("", Nothing))
            menu.Show(Me, location)
            box.Focus()
        End Sub

        ''' <summary>Setzt den Filter einer Spalte; leerer Wert entfernt ihn.</summary>
        Private Sub SetColumnFilter(col As DataGridViewColumn, value As String)
            Dim dc As DataColumn = DataColumnOf(col)
            If dc Is Nothing Then Return
            ' Brackets quote the column name for the expression; a ']' inside it is escaped with a
            ' backslash.
            Dim name As String = "[" & dc.ColumnName.Replace("]", "\]") & "]"
            Dim d As Date
            If String.IsNullOrWhiteSpace(value) Then
                m_ColumnFilters.Remove(col.Name)
            ElseIf dc.DataType Is GetType(Date) AndAlso Date.TryParse(value, d) Then
                If DefaultDateTimeGrouping = ADGVFilterMenuDateTimeGrouping.ByDay Then
                    ' The whole day: from midnight of the date up to, not including, midnight of
                    ' the next day, written in the invariant month/day/year form that # literals
                    ' expect.
                    m_ColumnFilters(col.Name) = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} >= #{1:MM/dd/yyyy}# AND {0} < #{2:MM/dd/yyyy}#", name, d.Date, d.Date.AddDays(1))
                Else
                    m_ColumnFilters(col.Name) = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} = #{1:MM/dd/yyyy HH:mm:ss.fff}#", name, d)
                End If
            Else
                ' Quotes are doubled and LIKE wildcards bracketed so they match literally, e.g.
                ' "50%" gives LIKE '%50[%]%'; converting the column to text lets numbers match as
                ' well.
                Dim escaped As String = value.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
                m_ColumnFilters(col.Name) = String.Format("Convert({0}, 'System.String') LIKE '%{1}%'", name, escaped)
            End If
            ' Each fragment is parenthesized and joined with AND, e.g. "(a) AND (b)"; with no
            ' filters left the string is empty, which clears RowFilter.
            m_FilterString = String.Join(" AND ", m_ColumnFilters.Values.Select(Function(f) "(" & f & ")"))
            ApplyToView()
        End Sub

    End Class

End Namespace
