Namespace PM.Parameters
    ''' <summary>
    ''' Externe Klasse für Termin für die Serialisierung
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable(), System.Xml.Serialization.XmlRoot()> Public Class Appointment
        Private m_ID As Integer

        Public Property ID() As Integer
            Get
                Return Me.m_ID
            End Get
            Set(ByVal Value As Integer)
                Me.m_ID = Value
            End Set
        End Property
        ''' <summary>
        ''' Standard Konstruktor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Carries only the appointment id. The parameterless constructor is kept because
        ''' XmlSerializer requires it.
        ''' </summary>
        Public Sub New(ByVal ID As Integer)
            Me.ID = ID
        End Sub

    End Class
End Namespace
