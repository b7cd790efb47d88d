' Holds a named group that belongs to a catalog and sits under an OGroupId. Id, CatalogId and
' OGroupId are set only through the four-argument constructor and cannot change afterwards. Name
' is the only property that can be written, and it raises PropertyChanged for binding.
Imports System.ComponentModel

Namespace Uwm

Public Class CatalogUGroup
    Implements INotifyPropertyChanged

    Private m_Id As Integer
    Private m_CatalogId As Integer
    Private m_OGroupId As Integer
    Private m_Name As String


    Public ReadOnly Property Id As Integer
        Get
            Return Me.m_Id
        End Get
    End Property
    Public ReadOnly Property CatalogId As Integer
        Get
            Return Me.m_CatalogId
        End Get
    End Property
    Public ReadOnly Property OGroupId As Integer
        Get
            Return Me.m_OGroupId
        End Get
    End Property

    Public Property Name As String
        Get
            Return Me.m_Name
        End Get
        Set(ByVal Value As String)
            Me.m_Name = Value
            Me.OnPropertyChanged("Name")
        End Set
    End Property

    ''' <summary>
    ''' With this constructor all three ids stay 0 and Name stays Nothing, because the read-only
    ''' properties have no setter.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal Id As Integer, ByVal CatalogId As Integer, ByVal OGroupId As Integer, ByVal Name As String)
        Me.m_Id = Id
        Me.m_Name = Name
        Me.m_CatalogId = CatalogId
        Me.m_OGroupId = OGroupId
    End Sub

    Private Sub OnPropertyChanged(ByVal Name As String)
        If Not PropertyChangedEvent Is Nothing Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
