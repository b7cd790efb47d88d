Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.XMLStructure

Namespace WpfControls
''' <summary>
''' WPF user control hosting the tree view trvATV declared in the XAML.
''' </summary>
Public Class AuftragSelectorTree

    Public Sub New(ds As TORTERIODataSource)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private Sub AuftragSelectorTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim tree As New TreeViewItem()
    End Sub
End Class
End Namespace
