' User control that shows comments through a ucCommentsViewModel, which the constructor creates
' with the active project's default data source as its DataContext. The AssignKey and AssignType
' dependency properties, set by the host, are copied onto the view model by reflection in
' DepPropChanged. DataSource is registered without a callback, so it is never forwarded to the
' view model.
Option Explicit On

Imports System.Windows
Imports TORTERIO.XMLStructure

Partial Public Class ucComments

#Region "Constructor"
    '*******************************
    '* constructor
    '*******************************
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Try

            ' Any exception here is swallowed, so the control can be left without a DataContext.
            Dim vm As New ucCommentsViewModel
            vm.ds = XMLProject.ActiveProject?.DefaultDataSource
            DataContext = vm

        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "Dependencyproperties"

    Public Property AssignKey As String
        Get
            Return GetValue(AssignKeyProperty)
        End Get
        Set(value As String)
            SetValue(AssignKeyProperty, value)
        End Set
    End Property

    Public Shared Property AssignKeyProperty As DependencyProperty

    Public Property AssignType As Documents.DocumentAssignType
        Get
            Return GetValue(AssignTypeProperty)
        End Get
        Set(value As Documents.DocumentAssignType)
            SetValue(AssignTypeProperty, value)
        End Set
    End Property

    Public Shared Property DataSourceProperty As DependencyProperty

    Public Property DataSource As TORTERIODataSource
        Get
            Return GetValue(DataSourceProperty)
        End Get
        Set(value As TORTERIODataSource)
            SetValue(DataSourceProperty, value)
        End Set
    End Property

    Public Shared Property AssignTypeProperty As DependencyProperty

    ''' <summary>
    ''' Runs once before any instance exists, so the property identifiers are ready when the
    ''' properties are first used.
    ''' </summary>
    Shared Sub New()
        AssignKeyProperty = DependencyProperty.Register("AssignKey", GetType(String), GetType(ucComments), New FrameworkPropertyMetadata(AddressOf DepPropChanged))
        DataSourceProperty = DependencyProperty.Register("DataSource", GetType(TORTERIODataSource), GetType(ucComments))
        AssignTypeProperty = DependencyProperty.Register("AssignType", GetType(Documents.DocumentAssignType), GetType(ucComments), New FrameworkPropertyMetadata(AddressOf DepPropChanged))
    End Sub

    ''' <summary>
    ''' Looks up a property on the DataContext by the dependency property's name, so the view model
    ''' must expose AssignKey and AssignType under exactly those names, and copies the new value
    ''' into it.
    ''' </summary>
    Public Shared Sub DepPropChanged(ByVal s As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)


        CType(s, ucComments).DataContext.GetType().GetProperty(e.Property.Name).
            SetValue(CType(s, ucComments).DataContext, CType(s, ucComments).GetValue(e.Property))


    End Sub

#End Region


End Class
