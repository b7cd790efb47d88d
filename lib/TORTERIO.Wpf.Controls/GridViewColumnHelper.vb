' Two attached string properties for a GridViewColumn, both defaulting to an empty string, each
' read and written through the static Get/Set pair that WPF and XAML expect for attached
' properties.
Imports System.Windows
Imports System.Windows.Controls

Namespace Global.TORTERIO.Wpf.Common
    ''' <summary>Angefügte Eigenschaften einer GridViewColumn: interner Spaltenname und Anzeigename.</summary>
    Public Class GridViewColumnHelper
        Public Shared ReadOnly ColumnNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("ColumnName", GetType(String), GetType(GridViewColumnHelper), New PropertyMetadata(String.Empty))
        Public Shared ReadOnly DisplayNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("DisplayName", GetType(String), GetType(GridViewColumnHelper), New PropertyMetadata(String.Empty))

        Public Shared Function GetColumnName(col As GridViewColumn) As String
            Return CStr(col.GetValue(ColumnNameProperty))
        End Function

        Public Shared Sub SetColumnName(col As GridViewColumn, value As String)
            col.SetValue(ColumnNameProperty, value)
        End Sub

        ''' <summary>Der Anzeigename; ohne gesetzten Namen der Text der Spaltenüberschrift.</summary>
        Public Shared Function GetDisplayName(col As GridViewColumn) As String
            Dim name As String = CStr(col.GetValue(DisplayNameProperty))
            ' The fallback applies only to a null or empty value: with no DisplayName, Header
            ' "Menge" gives "Menge", a header object gives its ToString text, and no header leaves
            ' the empty string.
            If String.IsNullOrEmpty(name) AndAlso col.Header IsNot Nothing Then name = col.Header.ToString()
            Return name
        End Function

        Public Shared Sub SetDisplayName(col As GridViewColumn, value As String)
            col.SetValue(DisplayNameProperty, value)
        End Sub
    End Class
End Namespace
