''' <summary>
''' Holds one stock record: a storage name, a device name, a minimum quantity and a current
''' quantity, each readable and writable through a property. The parameterless constructor leaves
''' the strings as Nothing and the counts at zero. The four-argument constructor writes all four
''' fields directly. Neither constructor nor any setter compares or validates the two counts, so
''' negative values or a current count below the minimum are stored as given.
''' </summary>
Public Class ITDocMindestbestand

#Region "Deklarationen"
    Private m_LagerName As String
    Private m_GeraeteName As String
    Private m_Mindestbestand As Integer
    Private m_Bestandaktuell As Integer

    Public Property LagerName() As String
        Get
            Return Me.m_LagerName
        End Get
        Set(ByVal Value As String)
            Me.m_LagerName = Value
        End Set
    End Property
    Public Property GeraeteName() As String
        Get
            Return Me.m_GeraeteName
        End Get
        Set(ByVal Value As String)
            Me.m_GeraeteName = Value
        End Set
    End Property
    Public Property Mindestbestand() As Integer
        Get
            Return Me.m_Mindestbestand
        End Get
        Set(ByVal Value As Integer)
            Me.m_Mindestbestand = Value
        End Set
    End Property
    Public Property Bestandaktuell() As Integer
        Get
            Return Me.m_Bestandaktuell
        End Get
        Set(ByVal Value As Integer)
            Me.m_Bestandaktuell = Value
        End Set
    End Property
#End Region

#Region "Konstruktoren"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal LagerName As String, ByVal GeraeteName As String, ByVal Mindestbestand As Integer, ByVal Bestandaktuell As Integer)
        MyBase.New()
        m_LagerName = LagerName
        m_GeraeteName = GeraeteName
        m_Mindestbestand = Mindestbestand
        m_Bestandaktuell = Bestandaktuell
    End Sub

#End Region

End Class
