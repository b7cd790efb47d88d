' Holds one catalog entry with its text fields, deadline dates and acknowledgement flags for data
' binding. Each property setter writes its private m_ field and then raises PropertyChanged. The
' three date properties keep their values as eight-character "yyyyMMdd" strings and turn them into
' nullable dates when read. SetElement writes any private m_ field by name from a string, and
' Clone builds its copy by passing every private field's value as a string through SetElement on a
' new instance.
Imports System.ComponentModel

Namespace Uwm

Public Class CatalogItemRightsRef
    Implements INotifyPropertyChanged
    Implements ICloneable

    ''' <summary>
    ''' The m_ prefix on these fields is part of the contract with SetElement and Clone, which find
    ''' a field by adding or removing "m_" around a name. Renaming a field changes which names
    ''' SetElement accepts.
    ''' </summary>
    Private m_Nr As Integer : Private m_Paragraph As String
    Private m_relevanteVerpflichtung As String : Private m_VerpflichtungWie As String
    Private m_VerantwortungsBemerkung As String : Private m_Verantwortung As String
    Private m_Bearbeiter As String : Private m_Termin As String
    Private m_Erinnerung As String : Private m_Durchgefuehrt As String
    Private m_UeberpruefungAbgeschlossen As String : Private m_Quittiert As Integer = 0
    Private m_QuittiertBearbeiter As String = "" : Private m_FromAnlagen As Boolean = False
    Private m_Schlagwort As String = "" : Private m_Liegenschaft As String
    Private m_Objekttyp As String : Private m_Freigegeben As Integer = 0
    Private m_Jahr As String
    Private m_footer As String : Private m_color As Integer

    ''' <summary>
    ''' These public fields are not returned by the NonPublic field lookup in Clone, so a clone does
    ''' not take their values; Clone sets only Id, to -1.
    ''' </summary>
    Public Id As Integer
    Public DbId As Integer
    Public CatalogId As Integer
    Public OGroupId As Integer
    Public UGroupId As Integer

    Public Overridable Property Nr() As Integer
        Get
            Return Me.m_Nr
        End Get
        Set(ByVal Value As Integer)
            Me.m_Nr = Value
            Me.OnPropertyChanged("Nr")
        End Set
    End Property
    Public Overridable Property Paragraph() As String
        Get
            Return Me.m_Paragraph
        End Get
        Set(ByVal Value As String)
            Me.m_Paragraph = Value
            Me.OnPropertyChanged("Paragraph")
        End Set
    End Property
    Public Overridable Property RelevanteVerpflichtung() As String
        Get
            Return Me.m_relevanteVerpflichtung
        End Get
        Set(ByVal Value As String)
            Me.m_relevanteVerpflichtung = Value
            ' The name raised here starts with a lower-case letter while the property is
            ' RelevanteVerpflichtung, so a listener that compares names by case sees a different
            ' name.
            Me.OnPropertyChanged("relevanteVerpflichtung")
        End Set
    End Property
    Public Overridable Property VerpflichtungWie() As String
        Get
            Return Me.m_VerpflichtungWie
        End Get
        Set(ByVal Value As String)
            Me.m_VerpflichtungWie = Value
            Me.OnPropertyChanged("VerpflichtungWie")
        End Set
    End Property
    Public Overridable Property VerantwortungsBemerkung() As String
        Get
            Return Me.m_VerantwortungsBemerkung
        End Get
        Set(ByVal Value As String)
            Me.m_VerantwortungsBemerkung = Value
            Me.OnPropertyChanged("VerantwortungsBemerkung")
        End Set
    End Property
    Public Overridable Property Verantwortung() As String
        Get
            Return Me.m_Verantwortung
        End Get
        Set(ByVal Value As String)
            Me.m_Verantwortung = Value
            Me.OnPropertyChanged("Verantwortung")
        End Set
    End Property
    Public Overridable Property Bearbeiter() As String
        Get
            Return Me.m_Bearbeiter
        End Get
        Set(ByVal Value As String)
            Me.m_Bearbeiter = Value
            Me.OnPropertyChanged("Bearbeiter")
        End Set
    End Property

    Public Property Termin As Date?
        Get
            ' A Nothing field compares equal to String.Empty in VB, so an unset date returns
            ' Nothing. A value of any length other than eight also returns Nothing. With eight
            ' characters, characters 0 to 3 are the year, 4 and 5 the month and 6 and 7 the day;
            ' non-digit text makes CType throw, and an invalid month or day makes the Date
            ' constructor throw.
            Dim result As Date? = Nothing
            If Not Me.m_Termin = String.Empty Then
                If Me.m_Termin.Length = 8 Then
                    result = New Date(CType(Me.m_Termin.Substring(0, 4), Integer), CType(Me.m_Termin.Substring(4, 2), Integer), CType(Me.m_Termin.Substring(6, 2), Integer))
                    Return result
                End If
            End If
            Return result
        End Get
        Set(ByVal Value As Date?)
            If Value.HasValue Then
                ' The setter writes the same eight-character form that the getter parses, and
                ' clearing the date stores "" so the getter returns Nothing again.
                Me.m_Termin = Value.Value.ToString("yyyyMMdd")
            Else
                Me.m_Termin = ""
            End If
            Me.OnPropertyChanged("Termin")
        End Set
    End Property
    Public Property Erinnerung As Date?
        Get
            Dim result As Date? = Nothing
            If Not Me.m_Erinnerung = String.Empty Then
                If Me.m_Erinnerung.Length = 8 Then
                    result = New Date(CType(Me.m_Erinnerung.Substring(0, 4), Integer), CType(Me.m_Erinnerung.Substring(4, 2), Integer), CType(Me.m_Erinnerung.Substring(6, 2), Integer))
                    Return result
                End If
            End If
            Return result
        End Get
        Set(ByVal Value As Date?)
            If Value.HasValue Then
                Me.m_Erinnerung = Value.Value.ToString("yyyyMMdd")
            Else
                Me.m_Erinnerung = ""
            End If
            Me.OnPropertyChanged("Erinnerung")
        End Set
    End Property

    Public Overridable Property Freigegeben() As Boolean
        Get
            ' The field is an Integer, and the conversions are implicit: reading gives True for
            ' any non-zero value, and assigning True stores -1 (VB's value for True), where
            ' Quittiert stores 1.
            Return Me.m_Freigegeben
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Freigegeben = Value
            Me.OnPropertyChanged("Freigegeben")
        End Set
    End Property

    Public Overridable Property Liegenschaft() As String
        Get
            Return Me.m_Liegenschaft
        End Get
        Set(ByVal Value As String)
            Me.m_Liegenschaft = Value
            Me.OnPropertyChanged("Liegenschaft")
        End Set
    End Property

    Public Overridable Property Objekttyp() As String
        Get
            Return Me.m_Objekttyp
        End Get
        Set(ByVal Value As String)
            Me.m_Objekttyp = Value
            Me.OnPropertyChanged("Objekttyp")
        End Set
    End Property


    Public Property Durchgefuehrt As Date?
        Get
            Dim result As Date? = Nothing
            If Not Me.m_Durchgefuehrt = String.Empty Then
                If Me.m_Durchgefuehrt.Length = 8 Then
                    result = New Date(CType(Me.m_Durchgefuehrt.Substring(0, 4), Integer), CType(Me.m_Durchgefuehrt.Substring(4, 2), Integer), CType(Me.m_Durchgefuehrt.Substring(6, 2), Integer))
                    Return result
                End If
            End If
            Return result
        End Get
        Set(ByVal Value As Date?)
            If Value.HasValue Then
                Me.m_Durchgefuehrt = Value.Value.ToString("yyyyMMdd")
            Else
                Me.m_Durchgefuehrt = ""
            End If
            Me.OnPropertyChanged("Durchgefuehrt")
        End Set
    End Property
    Public Property UeberpruefungAbgeschlossen() As String
        Get
            Return Me.m_UeberpruefungAbgeschlossen
        End Get
        Set(ByVal Value As String)
            Me.m_UeberpruefungAbgeschlossen = Value
            Me.OnPropertyChanged("UeberpruefungAbgeschlossen")
        End Set
    End Property
    Public Property Quittiert() As Boolean
        Get
            Return Me.m_Quittiert
        End Get
        Set(ByVal value As Boolean)
            ' Stores 1 or 0 in the Integer field; the getter converts back, so any non-zero stored
            ' value reads as True.
            If value Then
                m_Quittiert = 1
            Else
                m_Quittiert = 0
            End If
            Me.OnPropertyChanged("Quittiert")
        End Set
    End Property
    Public Property QuittiertBearbeiter() As Boolean
        Get
            Return Me.m_QuittiertBearbeiter
        End Get
        Set(ByVal value As Boolean)
            Me.m_QuittiertBearbeiter = value
            Me.OnPropertyChanged("QuittiertBearbeiter")
        End Set
    End Property
    Public Property FromAnlagen() As Boolean
        Get
            Return Me.m_FromAnlagen
        End Get
        Set(ByVal value As Boolean)
            Me.m_FromAnlagen = value
            Me.OnPropertyChanged("FromAnlagen")
        End Set
    End Property
    Public Property Schlagwort() As String
        Get
            Return Me.m_Schlagwort
        End Get
        Set(ByVal Value As String)
            Me.m_Schlagwort = Value
            Me.OnPropertyChanged("Schlagwort")
        End Set
    End Property

    Public Property ItemColor() As Integer
        Get
            Return Me.m_color
        End Get
        Set(ByVal Value As Integer)
            Me.m_color = Value
            Me.OnPropertyChanged("ItemColor")
        End Set
    End Property
    Protected Sub OnPropertyChanged(ByVal Name As String)
        ' PropertyChangedEvent is the backing field VB creates for the event; it is Nothing while
        ' no handler is attached.
        If Not PropertyChangedEvent Is Nothing Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only some arguments are kept: number, paragraph, obligation text, year, property and the raw
    ''' Termin and Erinnerung strings. Termin and Erinnerung must be in "yyyyMMdd" form for their
    ''' properties to return a date.
    ''' </summary>
    Public Sub New(Nr As Integer, paragraph As String, relVerpflichtungen As String, MassnahmeJahr As String, MassnahmeFrei As String, Kriterium As String, VerantwortungsBemerkung As String, Verantwortung As String, TerminBemerkung As String, Termin As String, Erinnerung As String, Vorkommnisse As String, Durchgefuehrt As String, jahr As String, liegenschaft As String)
        m_Nr = Nr
        m_Paragraph = paragraph
        m_relevanteVerpflichtung = relVerpflichtungen
        m_Jahr = jahr
        m_Liegenschaft = liegenschaft
        m_Objekttyp = Objekttyp
        m_Termin = Termin
        m_Erinnerung = Erinnerung
    End Sub
    ''' <summary>
    ''' Looks for a private instance field named "m_" plus Name, ignoring case, and converts Value
    ''' to that field's type. Setting the field directly bypasses the property setters, so no
    ''' PropertyChanged is raised. A name with no matching field changes nothing.
    ''' </summary>
    Public Sub SetElement(ByVal Name As String, ByVal Value As String)
        Dim oFieldsPrivate() As Reflection.FieldInfo = Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        For Each oFieldPrivate As Reflection.FieldInfo In oFieldsPrivate
            If oFieldPrivate.Name.ToLower = "m_" & Name.ToLower Then
                Select Case oFieldPrivate.FieldType.Name
                    Case GetType(String).Name
                        oFieldPrivate.SetValue(Me, Value)
                    Case GetType(Integer).Name
                        ' A non-numeric string makes CType throw, while Nothing converts to 0.
                        Dim i As Integer = CType(Value, Integer)
                        oFieldPrivate.SetValue(Me, i)
                    Case GetType(Boolean).Name
                        ' Nothing becomes "False", so a missing value clears the flag; any other
                        ' text must be a Boolean literal or a number for CBool.
                        oFieldPrivate.SetValue(Me, CBool(If(Value, "False")))
                    Case Else
                        oFieldPrivate.SetValue(Me, Value)
                End Select
            End If
        Next
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        ' Each private value is turned into text with CStr and read back by SetElement. An Integer
        ' such as 3 becomes "3" and is parsed back to 3, and a Boolean round-trips through "True"
        ' or "False".
        Dim fields() As Reflection.FieldInfo = Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim oItem As New CatalogItemRightsRef
        For Each fieldinfo In fields
            oItem.SetElement(fieldinfo.Name.Replace("m_", ""), CStr(fieldinfo.GetValue(Me)))
        Next
        ' Marks the copy as having no assigned Id.
        oItem.Id = -1
        Return oItem
    End Function
End Class
End Namespace
