' Holds one catalog entry whose text fields are filled by name through SetElement and read back
' through read-only properties, while the four public key fields are set directly by callers.
' Three of the texts are parsed by ToDate on every read, so an unparsable stored value reads as
' Nothing instead of failing. Clone gives a shallow copy that counts as a new row. CatalogGroup
' fixes its Id and CatalogId at construction and lets only Name change.
Namespace Uwm

''' <summary>
''' Item of an environmental catalog (T_UMW_ITEMS). Dates are kept as yyyyMMdd strings, as the
''' table stores them, and exposed as Date?.
''' </summary>
Public Class CatalogItem
    Implements ICloneable

    ''' <summary>
    ''' SetElement finds these fields by "m_" plus the element name, so renaming one changes which
    ''' element name fills it; m_Nr is the only Integer, so it alone gets converted.
    ''' </summary>
    Private m_Nr As Integer
    Private m_Aspekt As String
    Private m_Massnahme As String
    Private m_MassnahmeJahr As String
    Private m_MassnahmenFrei As String
    Private m_Kriterium As String
    Private m_VerantwortungsBemerkung As String
    Private m_Verantwortung As String
    Private m_TerminBemerkung As String
    Private m_Termin As String
    Private m_Erinnerung As String
    Private m_Vorkommnisse As String
    Private m_Durchgefuehrt As String

    ''' <summary>
    ''' The public fields have no "m_" prefix and are public, so SetElement never reaches them;
    ''' callers assign them directly.
    ''' </summary>
    Public Id As Integer
    Public DbId As Integer
    Public CatalogId As Integer
    Public CatalogGroupId As Integer

    Public ReadOnly Property Nr As Integer
        Get
            Return m_Nr
        End Get
    End Property
    Public ReadOnly Property Aspekt As String
        Get
            Return m_Aspekt
        End Get
    End Property
    Public ReadOnly Property Massnahme As String
        Get
            Return m_Massnahme
        End Get
    End Property
    Public ReadOnly Property MassnahmeJahr As String
        Get
            Return m_MassnahmeJahr
        End Get
    End Property
    Public ReadOnly Property MassnahmenFrei As String
        Get
            Return m_MassnahmenFrei
        End Get
    End Property
    Public ReadOnly Property Kriterium As String
        Get
            Return m_Kriterium
        End Get
    End Property
    Public ReadOnly Property VerantwortungsBemerkung As String
        Get
            Return m_VerantwortungsBemerkung
        End Get
    End Property
    Public ReadOnly Property Verantwortung As String
        Get
            Return m_Verantwortung
        End Get
    End Property
    Public ReadOnly Property TerminBemerkung As String
        Get
            Return m_TerminBemerkung
        End Get
    End Property
    Public ReadOnly Property Vorkommnisse As String
        Get
            Return m_Vorkommnisse
        End Get
    End Property
    ''' <summary>
    ''' Parsed on each read, not cached; text with separators or a time part gives Nothing.
    ''' </summary>
    Public ReadOnly Property Termin As Date?
        Get
            Return ToDate(m_Termin)
        End Get
    End Property
    Public ReadOnly Property Erinnerung As Date?
        Get
            Return ToDate(m_Erinnerung)
        End Get
    End Property
    Public ReadOnly Property Durchgefuehrt As Date?
        Get
            Return ToDate(m_Durchgefuehrt)
        End Get
    End Property

    ''' <summary>
    ''' A yyyyMMdd text as date; Nothing for any other text.
    ''' </summary>
    Private Shared Function ToDate(value As String) As Date?
        Dim d As Date
        ' Exact format with invariant culture and no styles, so leading or trailing blanks are
        ' rejected, and a Nothing text simply fails the parse.
        If Date.TryParseExact(value, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the field of the given name (case-insensitive, without "m_") from text; unknown names
    ''' are ignored.
    ''' </summary>
    Public Sub SetElement(ByVal Name As String, ByVal Value As String)
        ' IgnoreCase lets "termin" or "TERMIN" match m_Termin; the flags look only at non-public
        ' instance fields of the runtime type.
        Dim field = Me.GetType.GetField("m_" & Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.IgnoreCase)
        If field Is Nothing Then Return
        If field.FieldType Is GetType(Integer) Then
            ' CInt("7") gives 7, while empty or non-numeric text throws InvalidCastException
            ' before the field changes.
            field.SetValue(Me, CInt(Value))
        Else
            field.SetValue(Me, Value)
        End If
    End Sub

    ''' <summary>
    ''' Copy of the texts; Id -1 marks it as not yet stored.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone copies every field, including DbId, CatalogId and CatalogGroupId, so the
        ' copy stays in the same catalog and group.
        Dim copy = CType(MemberwiseClone(), CatalogItem)
        copy.Id = -1
        Return copy
    End Function
End Class

''' <summary>
''' Group of a catalog (T_UMW_GRUPPEN).
''' </summary>
Public Class CatalogGroup
    ''' <summary>
    ''' Read-only auto-properties: Id and CatalogId can be set only here in the constructor.
    ''' </summary>
    Public ReadOnly Property Id As Integer
    Public ReadOnly Property CatalogId As Integer
    Public Property Name As String

    Public Sub New(id As Integer, catalogId As Integer, name As String)
        Me.Id = id
        Me.CatalogId = catalogId
        Me.Name = name
    End Sub
End Class

End Namespace
