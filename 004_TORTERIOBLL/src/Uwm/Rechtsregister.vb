' Holds one legal register record with its text fields, date strings and a reference to a catalog
' id, for data binding. Most setters store the value and raise PropertyChanged under the
' property's name. Dates are kept as the strings that were given, and nothing here parses or
' checks them. The two constructors fill different sets of fields, and Id can be set only through
' them.
Imports System.ComponentModel

Namespace Uwm

Public Class Rechtsregister
    Implements INotifyPropertyChanged

    Private m_Id As Integer
    Private m_Name As String
    Private m_Description As String
    Private m_Administrators As String
    Private m_Responsibles As String
    Private m_Footer As String
    Private m_GueltigBis As String
    Private m_LastCheck As String
    Private m_NextCheck As String
    Private m_CreateDT As String
    ''' <summary>
    ''' Stays -1 when the six-argument constructor is used, which does not receive a catalog
    ''' reference.
    ''' </summary>
    Private m_CatalogIdRef As Integer = -1


    Public ReadOnly Property Id As Integer
        Get
            Return Me.m_Id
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
    Public Property Description As String
        Get
            Return Me.m_Description
        End Get
        Set(ByVal Value As String)
            Me.m_Description = Value
            Me.OnPropertyChanged("Description")
        End Set
    End Property
    Public Property Administrators As String
        Get
            Return Me.m_Administrators
        End Get
        Set(ByVal Value As String)
            Me.m_Administrators = Value
            Me.OnPropertyChanged("Administrators")
        End Set
    End Property
    Public Property Responsibles As String
        Get
            Return Me.m_Responsibles
        End Get
        Set(ByVal Value As String)
            Me.m_Responsibles = Value
            Me.OnPropertyChanged("Responsibles")
        End Set
    End Property
    Public Property Footer As String
        Get
            Return Me.m_Footer
        End Get
        Set(ByVal Value As String)
            Me.m_Footer = Value
            Me.OnPropertyChanged("Footer")
        End Set
    End Property

    Public Property gueltigBis As String
        Get
            Return Me.m_GueltigBis
        End Get
        Set(ByVal Value As String)
            Me.m_GueltigBis = Value
            Me.OnPropertyChanged("gueltigBis")
        End Set
    End Property

    Public Property CreateDt As String
        Get
            Return Me.m_CreateDT
        End Get
        Set(ByVal Value As String)
            Me.m_CreateDT = Value
            Me.OnPropertyChanged("CreateDt")
        End Set
    End Property

    ''' <summary>
    ''' Exposes the Integer field as a String: reading gives its digits (for example "-1"), and
    ''' assigning runs an implicit conversion that throws on text that is not numeric.
    ''' </summary>
    Public Property CatalogIdRef As String
        Get
            Return Me.m_CatalogIdRef
        End Get
        Set(value As String)
            Me.m_CatalogIdRef = value
            Me.OnPropertyChanged("CatalogIdRef")
        End Set
    End Property
    Public Property LastCheck As String
        Get
            Return Me.m_LastCheck
        End Get
        Set(ByVal Value As String)
            ' Unlike most other setters here, this one and the NextCheck setter raise no
            ' PropertyChanged, so bound views do not refresh when these values change.
            Me.m_LastCheck = Value
        End Set
    End Property
    Public Property NextCheck As String
        Get
            Return Me.m_NextCheck
        End Get
        Set(ByVal Value As String)
            Me.m_NextCheck = Value
        End Set
    End Property


    ''' <summary>
    ''' Leaves Administrators, Responsibles, LastCheck and NextCheck as Nothing and CatalogIdRef at
    ''' -1.
    ''' </summary>
    Public Sub New(ByVal Id As Integer, ByVal Name As String, ByVal Description As String, ByVal Footer As String, ByVal GueltigBis As String, ByVal CreateDT As String)
        m_Id = Id
        m_Name = Name
        m_Description = Description
        m_Footer = Footer
        m_GueltigBis = GueltigBis
        m_CreateDT = CreateDT
    End Sub

    Public Sub New(ByVal Id As Integer, ByVal CatalogIdRef As String, ByVal Name As String, ByVal Description As String, ByVal Administrators As String, ByVal Responsibles As String, ByVal LastCheck As String, ByVal NextCheck As String, ByVal Footer As String, ByVal createDT As String)
        m_Id = Id
        m_Name = Name
        m_Description = Description
        m_Administrators = Administrators
        m_Responsibles = Responsibles
        m_LastCheck = LastCheck
        m_NextCheck = NextCheck
        m_Footer = Footer
        m_CreateDT = createDT
        ' CInt throws on text that is not numeric, and Nothing converts to 0, which replaces the
        ' -1 default.
        m_CatalogIdRef = CInt(CatalogIdRef)
    End Sub

    Private Sub OnPropertyChanged(ByVal Name As String)
        If Not PropertyChangedEvent Is Nothing Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
