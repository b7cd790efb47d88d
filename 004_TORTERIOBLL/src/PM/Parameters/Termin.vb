' Carries one appointment record as plain properties so it can be serialized, both through the
' Serializable attribute and as an XML root. Date values are kept as strings. The DateTime?
' constructors turn them into 14-digit yyyyMMddHHmmss text, or an empty string when no value is
' given, while the string overloads store whatever they receive. Each constructor first fills the
' same six identifying properties. Depending on the overload, it then adds a reminder date, the
' next and last dates, and one interval with its unit.
Imports TORTERIO.BLL.Attributes
Namespace PM.Parameters
    ''' <summary>
    ''' Externe Klasse für Termin für die Serialisierung
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable(), System.Xml.Serialization.XmlRoot()> Public Class Termin
        ''' <summary>
        ''' No constructor sets this, so it stays zero unless assigned through the property.
        ''' </summary>
        Private m_RowId As Integer
        Private m_EventID As String
        ''' <summary>
        ''' Name, Beschreibung, ErinnerungsDT and ErledigungsDT start as empty strings, while the
        ''' other string fields start as Nothing. XmlSerializer omits Nothing-valued strings but
        ''' writes empty elements for "", so the two groups serialize differently when unset.
        ''' </summary>
        Private m_Name As String = ""
        Private m_Beschreibung As String = ""
        Private m_Bereich As String
        Private m_SubBereich As String
        Private m_Kategorie As String
        Private m_ErinnerungsDT As String = ""
        Private m_ErledigungsDT As String = ""
        ''' <summary>
        ''' EndeDT and SendeDT are only ever set through their properties. No constructor writes
        ''' them.
        ''' </summary>
        Private m_EndeDT As String
        Private m_SendeDT As String
        ''' <summary>
        ''' Datum1 is the only numbered date any constructor fills, taking the last date in the
        ''' eleven-argument overloads. Datum2 to Datum5 stay Nothing unless set directly.
        ''' </summary>
        Private m_Datum1 As String
        Private m_Datum2 As String
        Private m_Datum3 As String
        Private m_Datum4 As String
        Private m_Datum5 As String
        ''' <summary>
        ''' The constructors take ZuID and ZUIDText as separate arguments and store them without
        ''' relating one to the other.
        ''' </summary>
        Private m_ZuID As Integer
        Private m_ZUIDText As String
        Private m_Email1 As String
        Private m_Email2 As String
        Private m_Email3 As String
        Private m_Person1 As String
        Private m_Person2 As String
        Private m_Person3 As String
        Private m_Tag As String
        ''' <summary>
        ''' Serie, Aktiv and the interval fields default to False and zero. Only Intervall1 and
        ''' Einheit1 are set by any constructor.
        ''' </summary>
        Private m_Serie As Boolean
        Private m_Intervall1 As Integer
        Private m_Intervall2 As Integer
        ''' <summary>
        ''' Holds the unit as an Integer. The constructors store the numeric value of
        ''' FMTerminLayer.IntervalEH here, so reading it back as that type needs a conversion.
        ''' </summary>
        Private m_Einheit1 As Integer
        Private m_Einheit2 As Integer
        Private m_Aktiv As Boolean
        Private m_Art As String

        Public Property RowId() As Integer
            Get
                Return Me.m_RowId
            End Get
            Set(ByVal Value As Integer)
                Me.m_RowId = Value
            End Set
        End Property
        Public Property EventID() As String
            Get
                Return Me.m_EventID
            End Get
            Set(ByVal Value As String)
                Me.m_EventID = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal Value As String)
                Me.m_Name = Value
            End Set
        End Property
        Public Property Beschreibung() As String
            Get
                Return Me.m_Beschreibung
            End Get
            Set(ByVal Value As String)
                Me.m_Beschreibung = Value
            End Set
        End Property
        Public Property Bereich() As String
            Get
                Return Me.m_Bereich
            End Get
            Set(ByVal Value As String)
                Me.m_Bereich = Value
            End Set
        End Property
        Public Property SubBereich() As String
            Get
                Return Me.m_SubBereich
            End Get
            Set(ByVal Value As String)
                Me.m_SubBereich = Value
            End Set
        End Property
        Public Property ErinnerungsDT() As String
            Get
                Return Me.m_ErinnerungsDT
            End Get
            Set(ByVal Value As String)
                Me.m_ErinnerungsDT = Value
            End Set
        End Property
        Public Property ErledigungsDT() As String
            Get
                Return Me.m_ErledigungsDT
            End Get
            Set(ByVal Value As String)
                Me.m_ErledigungsDT = Value
            End Set
        End Property
        Public Property Datum1() As String
            Get
                Return Me.m_Datum1
            End Get
            Set(ByVal Value As String)
                Me.m_Datum1 = Value
            End Set
        End Property
        Public Property Datum2() As String
            Get
                Return Me.m_Datum2
            End Get
            Set(ByVal Value As String)
                Me.m_Datum2 = Value
            End Set
        End Property
        Public Property Datum3() As String
            Get
                Return Me.m_Datum3
            End Get
            Set(ByVal Value As String)
                Me.m_Datum3 = Value
            End Set
        End Property
        Public Property Datum4() As String
            Get
                Return Me.m_Datum4
            End Get
            Set(ByVal Value As String)
                Me.m_Datum4 = Value
            End Set
        End Property
        Public Property Datum5() As String
            Get
                Return Me.m_Datum5
            End Get
            Set(ByVal Value As String)
                Me.m_Datum5 = Value
            End Set
        End Property
        Public Property EndeDT() As String
            Get
                Return Me.m_EndeDT
            End Get
            Set(ByVal Value As String)
                Me.m_EndeDT = Value
            End Set
        End Property
        Public Property SendeDT() As String
            Get
                Return Me.m_SendeDT
            End Get
            Set(ByVal Value As String)
                Me.m_SendeDT = Value
            End Set
        End Property
        Public Property ZuID() As Integer
            Get
                Return Me.m_ZuID
            End Get
            Set(ByVal Value As Integer)
                Me.m_ZuID = Value
            End Set
        End Property
        ''' <summary>
        ''' ZuID above carries no such attribute, so ZUIDText is the only property of this class
        ''' tagged with ELDATIAId.
        ''' </summary>
        <ELDATIAId()>
        Public Property ZUIDText() As String
            Get
                Return Me.m_ZUIDText
            End Get
            Set(ByVal Value As String)
                Me.m_ZUIDText = Value
            End Set
        End Property
        ''' <summary>
        ''' Wraps m_Kategorie under a different name. XmlSerializer uses property names, so the XML
        ''' element is TerKategorie, while field-based formatters use m_Kategorie.
        ''' </summary>
        Public Property TerKategorie() As String
            Get
                Return Me.m_Kategorie
            End Get
            Set(ByVal Value As String)
                Me.m_Kategorie = Value
            End Set
        End Property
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
        Public Property Email3() As String
            Get
                Return Me.m_Email3
            End Get
            Set(ByVal Value As String)
                Me.m_Email3 = Value
            End Set
        End Property
        Public Property Person1() As String
            Get
                Return Me.m_Person1
            End Get
            Set(ByVal Value As String)
                Me.m_Person1 = Value
            End Set
        End Property
        Public Property Person2() As String
            Get
                Return Me.m_Person2
            End Get
            Set(ByVal Value As String)
                Me.m_Person2 = Value
            End Set
        End Property
        Public Property Person3() As String
            Get
                Return Me.m_Person3
            End Get
            Set(ByVal Value As String)
                Me.m_Person3 = Value
            End Set
        End Property
        Public Property Tag() As String
            Get
                Return Me.m_Tag
            End Get
            Set(ByVal Value As String)
                Me.m_Tag = Value
            End Set
        End Property
        Public Property Serie() As Boolean
            Get
                Return Me.m_Serie
            End Get
            Set(ByVal Value As Boolean)
                Me.m_Serie = Value
            End Set
        End Property
        Public Property Intervall1() As Integer
            Get
                Return Me.m_Intervall1
            End Get
            Set(ByVal Value As Integer)
                Me.m_Intervall1 = Value
            End Set
        End Property
        Public Property Intervall2() As Integer
            Get
                Return Me.m_Intervall2
            End Get
            Set(ByVal Value As Integer)
                Me.m_Intervall2 = Value
            End Set
        End Property
        Public Property Einheit1() As Integer
            Get
                Return Me.m_Einheit1
            End Get
            Set(ByVal Value As Integer)
                Me.m_Einheit1 = Value
            End Set
        End Property
        Public Property Einheit2() As Integer
            Get
                Return Me.m_Einheit2
            End Get
            Set(ByVal Value As Integer)
                Me.m_Einheit2 = Value
            End Set
        End Property
        Public Property Aktiv() As Boolean
            Get
                Return Me.m_Aktiv
            End Get
            Set(ByVal Value As Boolean)
                Me.m_Aktiv = Value
            End Set
        End Property
        Public Property Art() As String
            Get
                Return Me.m_Art
            End Get
            Set(ByVal Value As String)
                Me.m_Art = Value
            End Set
        End Property
        ''' <summary>
        ''' Standard Konstruktor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Sets only the six identifying values. ErinnerungsDT and ErledigungsDT keep their ""
        ''' defaults, and all other fields keep Nothing, False or zero.
        ''' </summary>
        Public Sub New(ByVal EventID As String, ByVal Name As String, ByVal Bereich As String, ByVal SubBereich As String, ByVal ZuId As Integer, ByVal ZuIdText As String)
            Me.EventID = EventID
            Me.Name = Name
            Me.Bereich = Bereich
            Me.SubBereich = SubBereich
            Me.ZuID = ZuId
            Me.ZUIDText = ZuIdText
        End Sub
        ''' <summary>
        ''' The reminder string is stored exactly as passed, with no parsing. Passing Nothing
        ''' replaces the "" default with Nothing.
        ''' </summary>
        Public Sub New(ByVal EventID As String, ByVal Name As String, ByVal Bereich As String, ByVal SubBereich As String, ByVal ZuId As Integer, ByVal ZuIdText As String, ByVal DatumErinnerung As String)
            Me.EventID = EventID
            Me.Name = Name
            Me.Bereich = Bereich
            Me.SubBereich = SubBereich
            Me.ZuID = ZuId
            Me.ZUIDText = ZuIdText
            Me.ErinnerungsDT = DatumErinnerung

        End Sub
        Public Sub New(ByVal EventID As String, ByVal Name As String, ByVal Bereich As String, ByVal SubBereich As String, ByVal ZuId As Integer, ByVal ZuIdText As String, ByVal DatumErinnerung As DateTime?)
            Me.EventID = EventID
            Me.Name = Name
            Me.Bereich = Bereich
            Me.SubBereich = SubBereich
            Me.ZuID = ZuId
            Me.ZUIDText = ZuIdText
            ' A value becomes 14 digits: four for the year, then two each for month, day, hour,
            ' minute and second, so 9:05:00 ends in 090500. No value gives String.Empty, matching
            ' the field default.
            Me.ErinnerungsDT = If(DatumErinnerung.HasValue, DatumErinnerung.Value.ToString("yyyyMMddHHmmss"), String.Empty)
        End Sub

        ''' <summary>
        ''' Maps the next date to ErledigungsDT and the last date to Datum1, the reverse of their
        ''' parameter order. All three date strings are stored unparsed.
        ''' </summary>
        Public Sub New(ByVal EventID As String, ByVal Name As String, ByVal Bereich As String, ByVal SubBereich As String, ByVal ZuId As Integer, ByVal ZuIdText As String, ByVal DatumErinnerung As String, ByVal DatumLetztes As String, ByVal DatumNaechstes As String, ByVal Interval As Integer, ByVal Einheit As FMTerminLayer.IntervalEH)
            Me.EventID = EventID
            Me.Name = Name
            Me.Bereich = Bereich
            Me.SubBereich = SubBereich
            Me.ZuID = ZuId
            Me.ZUIDText = ZuIdText
            Me.ErinnerungsDT = DatumErinnerung
            Me.ErledigungsDT = DatumNaechstes
            Me.Datum1 = DatumLetztes
            Me.Intervall1 = Interval
            ' Assigning the enum to an Integer property stores its underlying value.
            Me.Einheit1 = Einheit
        End Sub

        ''' <summary>
        ''' Uses the same mapping as the string overload, but formats each of the three dates on its
        ''' own. Any one of them can be absent and become "" while the others are filled.
        ''' </summary>
        Public Sub New(ByVal EventID As String, ByVal Name As String, ByVal Bereich As String, ByVal SubBereich As String, ByVal ZuId As Integer, ByVal ZuIdText As String, ByVal DatumErinnerung As DateTime?, ByVal DatumLetztes As DateTime?, ByVal DatumNaechstes As DateTime?, ByVal Interval As Integer, ByVal Einheit As FMTerminLayer.IntervalEH)
            Me.EventID = EventID
            Me.Name = Name
            Me.Bereich = Bereich
            Me.SubBereich = SubBereich
            Me.ZuID = ZuId
            Me.ZUIDText = ZuIdText
            ' HH is a 24-hour clock, so 21:00 gives 21 and not 09.
            Me.ErinnerungsDT = If(DatumErinnerung.HasValue, DatumErinnerung.Value.ToString("yyyyMMddHHmmss"), String.Empty)
            Me.ErledigungsDT = If(DatumNaechstes.HasValue, DatumNaechstes.Value.ToString("yyyyMMddHHmmss"), String.Empty)
            Me.Datum1 = If(DatumLetztes.HasValue, DatumLetztes.Value.ToString("yyyyMMddHHmmss"), String.Empty)
            Me.Intervall1 = Interval
            Me.Einheit1 = Einheit
        End Sub

        ''' <summary>
        ''' Returns Nothing for DBNull and the argument unchanged otherwise, so Nothing also comes
        ''' back as Nothing. The parameter is untyped, so any Object is accepted.
        ''' </summary>
        Private Shared Function GetDate(ByVal Datum) As Object
            If IsDBNull(Datum) Then
                Return Nothing
            Else
                Return Datum
            End If
        End Function

    End Class
End Namespace
