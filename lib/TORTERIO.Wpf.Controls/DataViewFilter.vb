' A label and a text box that narrow the rows of a DataView by rewriting its RowFilter each time
' the typed text, ManualFilter or ItemsSource changes. All three paths end in ApplyFilter, which
' rebuilds the whole expression from the current state. It never appends to what the view already
' had. No order of calls is needed: without a view nothing happens, and the filter is applied once
' ItemsSource is set.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Filterfeld für eine DataView: der eingegebene Text wird in allen Spalten gesucht (enthält, ohne Groß-/Klein-
''' schreibung) und mit dem festen Filter ManualFilter verknüpft als RowFilter der DataView gesetzt.
''' </summary>
Public Class DataViewFilter
    Inherits UserControl

    ''' <summary>
    ''' The change callback filters the newly bound view at once; a view that was replaced keeps the
    ''' RowFilter last set on it.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(DataView), GetType(DataViewFilter),
        New PropertyMetadata(Nothing, Sub(d, e) CType(d, DataViewFilter).ApplyFilter()))

    Private ReadOnly m_Text As New TextBox
    Private m_ManualFilter As String

    Public Sub New()
        Dim panel As New DockPanel
        Dim label As New Label With {.Content = "Filter:"}
        DockPanel.SetDock(label, Dock.Left)
        panel.Children.Add(label)
        panel.Children.Add(m_Text)
        Content = panel
        ' TextChanged also fires when FilterText is set in code, so that setter needs no
        ' ApplyFilter call of its own.
        AddHandler m_Text.TextChanged, Sub() ApplyFilter()
    End Sub

    Public Property ItemsSource As DataView
        Get
            Return CType(GetValue(ItemsSourceProperty), DataView)
        End Get
        Set(value As DataView)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    ''' <summary>Fester Teil des Filters (RowFilter-Ausdruck), der immer gilt.</summary>
    Public Property ManualFilter As String
        Get
            Return m_ManualFilter
        End Get
        Set(value As String)
            m_ManualFilter = value
            ApplyFilter()
        End Set
    End Property

    Public Property FilterText As String
        Get
            Return m_Text.Text
        End Get
        Set(value As String)
            m_Text.Text = value
        End Set
    End Property

    Private Sub ApplyFilter()
        Dim view As DataView = ItemsSource
        If view Is Nothing Then Return
        Dim parts As New List(Of String)
        If Not String.IsNullOrWhiteSpace(m_ManualFilter) Then parts.Add("(" & m_ManualFilter & ")")
        Dim text As String = m_Text.Text.Trim()
        If text <> "" AndAlso view.Table IsNot Nothing Then
            ' Quotes are doubled for the string literal, and [, * and % are bracketed so LIKE
            ' takes them literally: typing 50% gives LIKE '%50[%]%'.
            Dim escaped As String = text.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
            ' Converting to System.String lets numeric and date columns match on their text; a ]
            ' in a column name is escaped so the bracketed name stays valid.
            Dim cols = view.Table.Columns.Cast(Of DataColumn)().Select(Function(c) String.Format("Convert([{0}], 'System.String') LIKE '%{1}%'", c.ColumnName.Replace("]", "\]"), escaped))
            parts.Add("(" & String.Join(" OR ", cols) & ")")
        End If
        ' With ManualFilter "Aktiv = 1", text "ab" and columns Name and Nr this gives (Aktiv = 1)
        ' AND (Convert([Name], 'System.String') LIKE '%ab%' OR Convert([Nr], 'System.String') LIKE
        ' '%ab%'); with both empty it is "", which clears the filter.
        view.RowFilter = String.Join(" AND ", parts)
    End Sub
End Class
