''' <summary>
''' Holds a subject text and a body text as a serializable object with an XML root. The empty
''' constructor lets the XML serializer create instances, and the two-argument constructor fills
''' both values through the properties.
''' </summary>
<Serializable(), System.Xml.Serialization.XmlRoot()> Public Class Agenda
    Private m_Subject As String
    Private m_Body As String

    Public Property Subject() As String
        Get
            Return Me.m_Subject
        End Get
        Set(ByVal Value As String)
            Me.m_Subject = Value
        End Set
    End Property
    Public Property Body() As String
        Get
            Return Me.m_Body
        End Get
        Set(ByVal Value As String)
            Me.m_Body = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal Subject As String, ByVal Body As String)
        Me.Subject = Subject
        Me.Body = Body
    End Sub
End Class
