Imports System.Windows.Controls

Namespace TreeGrid
    ''' <summary>Baumansicht mit Spalten (GridViewColumn) wie eine ListView mit GridView.</summary>
    Public Class TreeGridView
        Inherits TreeView

        Public ReadOnly Property Columns As New GridViewColumnCollection
    End Class
End Namespace
