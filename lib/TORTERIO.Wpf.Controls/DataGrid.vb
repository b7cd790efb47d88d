' Extends the WPF DataGrid with a context menu holding two named, labelled items, and wraps WPF
' columns in a thin DataGridColumn view. The menu items get no commands or handlers here, so other
' code must find them by name and attach the behaviour. DataGridColumn keeps a WPF column and
' passes each property read and write straight to it, so changes made through the wrapper take
' effect on the grid at once. Implicit conversions in both directions let either type be used
' where the other is expected.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' DataGrid des Programms: ein WPF-DataGrid mit Kontextmenü "Alle auswählen" (cmdSelectAll) und
''' "Auswahl umkehren" (cmdInvertSelect); die Befehle der Einträge setzt der Benutzer des Grids.
''' </summary>
Public Class DataGrid
    Inherits System.Windows.Controls.DataGrid

    Public Sub New()
        ' Each grid builds its own menu instance, so handlers attached to one grid's items do not
        ' affect other grids.
        Dim menu As New ContextMenu
        menu.Items.Add(New MenuItem With {.Name = "cmdSelectAll", .Header = "Alle auswählen"})
        menu.Items.Add(New MenuItem With {.Name = "cmdInvertSelect", .Header = "Auswahl umkehren"})
        ContextMenu = menu
    End Sub

End Class

''' <summary>Sicht auf eine Spalte eines DataGrid (greift auf die WPF-Spalte durch); jede WPF-Spalte wandelt sich in sie.</summary>
Public Class DataGridColumn
    Public ReadOnly Property Column As System.Windows.Controls.DataGridColumn

    Public Sub New(column As System.Windows.Controls.DataGridColumn)
        Me.Column = column
    End Sub

    Public Shared Widening Operator CType(column As System.Windows.Controls.DataGridColumn) As DataGridColumn
        ' Nothing converts to Nothing in both directions instead of to a wrapper around Nothing,
        ' so null checks still hold after conversion.
        Return If(column Is Nothing, Nothing, New DataGridColumn(column))
    End Operator

    Public Shared Widening Operator CType(column As DataGridColumn) As System.Windows.Controls.DataGridColumn
        Return column?.Column
    End Operator

    ''' <summary>
    ''' Every accessor reads Column directly, so the wrapper must be built around a column that is
    ''' not Nothing.
    ''' </summary>
    Public Property Header As Object
        Get
            Return Column.Header
        End Get
        Set(value As Object)
            Column.Header = value
        End Set
    End Property

    Public Property DisplayIndex As Integer
        Get
            Return Column.DisplayIndex
        End Get
        Set(value As Integer)
            Column.DisplayIndex = value
        End Set
    End Property

    Public Property Visibility As Visibility
        Get
            Return Column.Visibility
        End Get
        Set(value As Visibility)
            Column.Visibility = value
        End Set
    End Property

    Public Property Width As DataGridLength
        Get
            Return Column.Width
        End Get
        Set(value As DataGridLength)
            Column.Width = value
        End Set
    End Property

    Public ReadOnly Property ActualWidth As Double
        Get
            Return Column.ActualWidth
        End Get
    End Property

    ''' <summary>
    ''' Setting this only changes the header's sort indicator; WPF does not reorder the items
    ''' because of this property alone.
    ''' </summary>
    Public Property SortDirection As ListSortDirection?
        Get
            Return Column.SortDirection
        End Get
        Set(value As ListSortDirection?)
            Column.SortDirection = value
        End Set
    End Property
End Class
