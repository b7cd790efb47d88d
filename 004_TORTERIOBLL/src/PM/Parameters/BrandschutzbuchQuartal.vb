' Carries a reference text, a year value, a quarter value and two mail addresses as a serializable
' object with an XML root. Every value is a string, so no range or format is checked here. The
' imported attribute namespace supplies the ELDATIAId marker placed on ZUIDText.
Imports TORTERIO.BLL.Attributes
Namespace PM.Parameters
    ''' <summary>
    ''' Externe Klasse für Brandschutz Quartal für die Serialisierung
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable(), System.Xml.Serialization.XmlRoot()> Public Class BrandschutzbuchQuartal
        ''' <summary>
        ''' All five fields start as Nothing, and the empty constructor sets none of them.
        ''' </summary>
        Private m_ZUIDText As String
        Private m_Jahr As String
        Private m_Quartal As String
        Private m_Email1 As String
        Private m_Email2 As String

        ''' <summary>
        ''' ZUIDText is the only property marked with ELDATIAId.
        ''' </summary>
        <ELDATIAId>
        Public Property ZUIDText() As String
            Get
                Return Me.m_ZUIDText
            End Get
            Set(ByVal Value As String)
                Me.m_ZUIDText = Value
            End Set
        End Property
        ''' <summary>
        ''' Any string is accepted, including empty or non-numeric text.
        ''' </summary>
        Public Property Jahr() As String
            Get
                Return Me.m_Jahr
            End Get
            Set(ByVal Value As String)
                Me.m_Jahr = Value
            End Set
        End Property
        ''' <summary>
        ''' Stored as given, with no range check.
        ''' </summary>
        Public Property Quartal() As String
            Get
                Return Me.m_Quartal
            End Get
            Set(ByVal Value As String)
                Me.m_Quartal = Value
            End Set
        End Property
        ''' <summary>
        ''' The two address properties are independent, and no format is checked on either.
        ''' </summary>
        Public Property Email1() As String
            Get
                Return Me.m_Email1
            End Get
            Set(ByVal Value As String)
                Me.m_Email1 = Value
            End Set
        End Property
        Public Property Email2() As String
            Get
                Return Me.m_Email2
            End Get
            Set(ByVal Value As String)
                Me.m_Email2 = Value
            End Set
        End Property
        ''' <summary>
        ''' Standard Konstruktor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub
    End Class
End Namespace
