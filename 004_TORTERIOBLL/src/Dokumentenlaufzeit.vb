''' <summary>
''' Holds the settings for a document validity period: an on/off flag, an area and sub-area, a
''' numeric and a text ID, a year, a whole-year flag and a from/to date range. The constructor
''' copies the caller's values into the backing fields. The date range is not set there, so it keeps
''' its defaults until DatumFrom or DatumTo is assigned. Every property reads and writes its field
''' directly, with no checks or conversions, so Jahr stays whatever text was given.
''' </summary>
Public Class Dokumentenlaufzeit

    'Dokumentenlaufzeit
    Private m_UseDokumentenLaufzeit As Boolean = False
    Private m_Bereich As String = ""
    Private m_SubBereich As String = ""
    ''' <summary>
    ''' Has no initializer, so IDN is 0 until the constructor sets it.
    ''' </summary>
    Private m_IDN As Integer
    Private m_IDT As String = ""
    Private m_Jahr As String = ""
    Private m_GanzesJahr As Boolean = False
    ''' <summary>
    ''' Field initializers run for each new instance, so the range starts at the moment the object
    ''' is created, not when the program starts.
    ''' </summary>
    Private m_DatumFrom As Date = Now
    ''' <summary>
    ''' Now is read a second time here, so the default end is one year after creation, give or take
    ''' the few ticks between the two reads.
    ''' </summary>
    Private m_DatumTo As Date = Now.AddYears(1)

    Public Property UseDokumentenLaufzeit As Boolean
        Get
            Return m_UseDokumentenLaufzeit
        End Get
        Set(value As Boolean)
            m_UseDokumentenLaufzeit = value
        End Set
    End Property

    Public Property IDN As Integer
        Get
            Return m_IDN
        End Get
        Set(value As Integer)
            m_IDN = value
        End Set
    End Property

    Public Property IDT As String
        Get
            Return m_IDT
        End Get
        Set(value As String)
            m_IDT = value
        End Set
    End Property

    Public Property Bereich As String
        Get
            Return m_Bereich
        End Get
        Set(value As String)
            m_Bereich = value
        End Set
    End Property

    Public Property SubBereich As String
        Get
            Return m_SubBereich
        End Get
        Set(value As String)
            m_SubBereich = value
        End Set
    End Property

    Public Property Jahr As String
        Get
            Return m_Jahr
        End Get
        Set(value As String)
            m_Jahr = value
        End Set
    End Property

    Public Property GanzesJahr As Boolean
        Get
            Return m_GanzesJahr
        End Get
        Set(value As Boolean)
            m_GanzesJahr = value
        End Set
    End Property

    Public Property DatumFrom As Date
        Get
            Return m_DatumFrom
        End Get
        Set(value As Date)
            m_DatumFrom = value
        End Set
    End Property
    Public Property DatumTo As Date
        Get
            Return m_DatumTo
        End Get
        Set(value As Date)
            m_DatumTo = value
        End Set
    End Property

    ''' <summary>
    ''' DatumFrom and DatumTo are not taken here; callers who need a range other than the one-year
    ''' default must set those properties after construction.
    ''' </summary>
    Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource, UseDokumentenLaufzeit As Boolean, IDN As Integer, IDT As String, Bereich As String, SubBereich As String, Jahr As String, UseGanzesJahr As Boolean)
        m_UseDokumentenLaufzeit = UseDokumentenLaufzeit
        m_Bereich = Bereich
        m_SubBereich = SubBereich
        m_IDN = IDN
        m_IDT = IDT
        m_Jahr = Jahr
        m_GanzesJahr = UseGanzesJahr
    End Sub

End Class
