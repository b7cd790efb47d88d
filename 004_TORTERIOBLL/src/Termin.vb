''' <summary>
''' Represents one appointment record loaded from a DataRow, with each column copied once into a
''' private field behind a plain read/write property. The constructor reads every column by name and
''' maps DBNull in different ways: date columns become empty Nullables through GetDate, text columns
''' become empty strings through ToString, numeric columns become 0 through Val, Serie becomes
''' False, and Aktiv becomes False. Only ErinnerungsDT and ErledigungsDT change the value on read:
''' they return the stored day at 00:01 instead of the stored time. Setting a property after
''' construction changes only the object, never the row it came from.
''' </summary>
Public Class Termin
    Private m_ID As Integer
    Private m_TerName As String
    Private m_TerBeschreibung As String
    Private m_Bereich As String
    ''' <summary>
    ''' Holds the full timestamp as it was set; only the ErinnerungsDT getter drops the time of day,
    ''' so the time is kept internally but cannot be read back.
    ''' </summary>
    Private m_ErinnerungsDT As Nullable(Of DateTime)
    Private m_ErledigungsDT As Nullable(Of DateTime)
    Private m_Datum1 As Nullable(Of DateTime)
    Private m_Datum2 As Nullable(Of DateTime)
    Private m_Datum3 As Nullable(Of DateTime)
    Private m_Datum4 As Nullable(Of DateTime)
    Private m_Datum5 As Nullable(Of DateTime)
    Private m_ZuID As Integer
    Private m_ZUIDText As String
    Private m_TerKategorie As String
    Private m_Email1 As String
    Private m_Email2 As String
    Private m_Email3 As String
    Private m_Person1 As String
    Private m_Person2 As String
    Private m_Person3 As String
    Private m_Tag As String
    Private m_Serie As Boolean
    Private m_Intervall1 As Integer
    Private m_Intervall2 As Integer
    Private m_Einheit1 As Integer
    Private m_Einheit2 As Integer
    Private m_Aktiv As Boolean
    Private m_Art As String
    Private m_EndDate As Nullable(Of DateTime)
    Private m_SendeDT As Nullable(Of DateTime)

    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property

    Public Property TerName() As String
        Get
            Return m_TerName
        End Get
        Set(ByVal value As String)
            m_TerName = value
        End Set
    End Property

    Public Property TerBeschreibung() As String
        Get
            Return m_TerBeschreibung
        End Get
        Set(ByVal value As String)
            m_TerBeschreibung = value
        End Set
    End Property

    Public Property Bereich() As String
        Get
            Return m_Bereich
        End Get
        Set(ByVal value As String)
            m_Bereich = value
        End Set
    End Property

    ''' <summary>
    ''' The getter builds a new DateTime from the stored year, month and day with the time fixed at
    ''' 00:01:00. For example, a stored value at 14:35 reads back as 00:01 on the same day. An empty
    ''' Nullable is returned unchanged. The Kind of the stored value is not carried over, because
    ''' the new DateTime is built from its parts only.
    ''' </summary>
    Public Property ErinnerungsDT() As Nullable(Of DateTime)
        Get
            Dim Rückgabedatum As Nullable(Of DateTime)
            If m_ErinnerungsDT.HasValue Then
                Dim neuzeit As New DateTime(m_ErinnerungsDT.Value.Year, m_ErinnerungsDT.Value.Month, m_ErinnerungsDT.Value.Day, 0, 1, 0)
                Rückgabedatum = neuzeit
            Else
                Rückgabedatum = m_ErinnerungsDT
            End If
            Return Rückgabedatum
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_ErinnerungsDT = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the same way as ErinnerungsDT: the stored day at 00:01:00, or an empty Nullable. The
    ''' setter still keeps the full value.
    ''' </summary>
    Public Property ErledigungsDT() As Nullable(Of DateTime)
        Get
            Dim Rückgabedatum As Nullable(Of DateTime)
            If m_ErledigungsDT.HasValue Then
                Dim neuzeit As New DateTime(m_ErledigungsDT.Value.Year, m_ErledigungsDT.Value.Month, m_ErledigungsDT.Value.Day, 0, 1, 0)
                Rückgabedatum = neuzeit
            Else
                Rückgabedatum = m_ErledigungsDT
            End If
            Return Rückgabedatum
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_ErledigungsDT = value
        End Set
    End Property

    Public Property Datum1() As Nullable(Of DateTime)
        Get
            Return m_Datum1
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_Datum1 = value
        End Set
    End Property

    Public Property Datum2() As Nullable(Of DateTime)
        Get
            Return m_Datum2
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_Datum2 = value
        End Set
    End Property

    Public Property Datum3() As Nullable(Of DateTime)
        Get
            Return m_Datum3
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_Datum3 = value
        End Set
    End Property

    Public Property Datum4() As Nullable(Of DateTime)
        Get
            Return m_Datum4
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_Datum4 = value
        End Set
    End Property

    Public Property Datum5() As Nullable(Of DateTime)
        Get
            Return m_Datum5
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_Datum5 = value
        End Set
    End Property

    Public Property ZuID() As Integer
        Get
            Return m_ZuID
        End Get
        Set(ByVal value As Integer)
            m_ZuID = value
        End Set
    End Property

    Public Property ZUIDText() As String
        Get
            Return m_ZUIDText
        End Get
        Set(ByVal value As String)
            m_ZUIDText = value
        End Set
    End Property

    Public Property TerKategorie() As String
        Get
            Return m_TerKategorie
        End Get
        Set(ByVal value As String)
            m_TerKategorie = value
        End Set
    End Property

    Public Property Email1() As String
        Get
            Return m_Email1
        End Get
        Set(ByVal value As String)
            m_Email1 = value
        End Set
    End Property

    Public Property Email2() As String
        Get
            Return m_Email2
        End Get
        Set(ByVal value As String)
            m_Email2 = value
        End Set
    End Property

    Public Property Email3() As String
        Get
            Return m_Email3
        End Get
        Set(ByVal value As String)
            m_Email3 = value
        End Set
    End Property

    Public Property Person1() As String
        Get
            Return m_Person1
        End Get
        Set(ByVal value As String)
            m_Person1 = value
        End Set
    End Property

    Public Property Person2() As String
        Get
            Return m_Person2
        End Get
        Set(ByVal value As String)
            m_Person2 = value
        End Set
    End Property

    Public Property Person3() As String
        Get
            Return m_Person3
        End Get
        Set(ByVal value As String)
            m_Person3 = value
        End Set
    End Property

    Public Property Tag() As String
        Get
            Return m_Tag
        End Get
        Set(ByVal value As String)
            m_Tag = value
        End Set
    End Property

    Public Property Serie() As Boolean
        Get
            Return m_Serie
        End Get
        Set(ByVal value As Boolean)
            m_Serie = value
        End Set
    End Property

    Public Property Intervall1() As Integer
        Get
            Return m_Intervall1
        End Get
        Set(ByVal value As Integer)
            m_Intervall1 = value
        End Set
    End Property

    Public Property Intervall2() As Integer
        Get
            Return m_Intervall2
        End Get
        Set(ByVal value As Integer)
            m_Intervall2 = value
        End Set
    End Property

    Public Property Einheit1() As Integer
        Get
            Return m_Einheit1
        End Get
        Set(ByVal value As Integer)
            m_Einheit1 = value
        End Set
    End Property

    Public Property Einheit2() As Integer
        Get
            Return m_Einheit2
        End Get
        Set(ByVal value As Integer)
            m_Einheit2 = value
        End Set
    End Property

    Public Property Aktiv() As Boolean
        Get
            Return m_Aktiv
        End Get
        Set(ByVal value As Boolean)
            m_Aktiv = value
        End Set
    End Property

    Public Property Art() As String
        Get
            Return m_Art
        End Get
        Set(ByVal value As String)
            m_Art = value
        End Set
    End Property

    Public Property EndDate() As Nullable(Of DateTime)
        Get
            Return m_EndDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_EndDate = value
        End Set
    End Property

    Public Property SendeDT() As Nullable(Of DateTime)
        Get
            Return m_SendeDT
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            m_SendeDT = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps a reference to the source row. The properties read only the fields filled in the
    ''' constructor, so later edits to the row do not show in this object.
    ''' </summary>
    Private m_dr As DataRow

    ''' <summary>
    ''' Every column name used below must exist in the row's table, or the indexer throws. The text,
    ''' date and numeric columns tolerate DBNull, but ID and Bereich do not.
    ''' </summary>
    Public Sub New(dr As DataRow)
        m_dr = dr
        ' This assignment relies on implicit conversion from Object. A DBNull ID cannot convert to
        ' Integer and throws.
        Me.ID = m_dr("ID")
        ' ToString turns DBNull into an empty string, so TerName and TerBeschreibung are never
        ' Nothing after construction.
        Me.m_TerName = m_dr("Tername").ToString
        Me.m_TerBeschreibung = m_dr("TerBeschreibung").ToString
        ' Unlike the neighbouring text columns there is no ToString here. The Bereich column must
        ' hold a value, because a DBNull cannot convert to String and the constructor throws.
        Me.Bereich = m_dr("Bereich")
        ' GetDate returns Nothing for DBNull, which becomes a Nullable without a value. Any other
        ' value must convert to DateTime.
        Me.ErinnerungsDT = GetDate(m_dr("ErinnerungsDT"))
        Me.ErledigungsDT = GetDate(m_dr("ErledigungsDT"))
        Me.Datum1 = GetDate(m_dr("Datum1"))
        Me.Datum2 = GetDate(m_dr("Datum2"))
        Me.Datum3 = GetDate(m_dr("Datum3"))
        Me.Datum4 = GetDate(m_dr("Datum4"))
        Me.Datum5 = GetDate(m_dr("Datum5"))
        ' Val parses the leading number of the text and returns 0 for an empty string. A DBNull
        ' column gives "" and then 0, and "12abc" gives 12. The Double result is then narrowed to
        ' Integer.
        Me.ZuID = Val(m_dr("ZuID").ToString)
        Me.ZUIDText = m_dr("ZuIDText").ToString
        Me.TerKategorie = m_dr("TerKategorie").ToString
        Me.Email1 = m_dr("Email1").ToString
        Me.Email2 = m_dr("Email2").ToString
        Me.Email3 = m_dr("Email3").ToString
        Me.Person1 = m_dr("Person1").ToString
        Me.Person2 = m_dr("Person2").ToString
        Me.Person3 = m_dr("Person3").ToString
        Me.Tag = m_dr("Tag").ToString
        ' IIf evaluates both branches before choosing, which is harmless here because reading the
        ' column does not throw. A non-null Serie value must convert to Boolean.
        Me.Serie = IIf(IsDBNull(m_dr("Serie")) = True, False, m_dr("Serie"))
        Me.Intervall1 = Val(m_dr("Intervall1").ToString)
        Me.Intervall2 = Val(m_dr("Intervall2").ToString)
        Me.Einheit1 = Val(m_dr("Einheit1").ToString)
        Me.Einheit2 = Val(m_dr("Einheit2").ToString)
        ' Aktiv depends only on whether the column is null. Any non-null content sets it to True,
        ' even a stored False or 0.
        If IsDBNull(m_dr("Aktiv")) Then
            Aktiv = False
        Else
            Aktiv = True
        End If
        ' The column is read as "Enddate", which differs in case from the property name.
        Me.EndDate = GetDate(m_dr("Enddate"))
        Me.SendeDT = GetDate(m_dr("SendeDT"))
    End Sub

    ''' <summary>
    ''' Takes and returns Object because the parameter and the return type are untyped. DBNull
    ''' becomes Nothing and every other value is passed through unchanged. Converting the result to
    ''' Nullable(Of DateTime) happens at the caller's assignment, so a non-date value fails there
    ''' rather than here.
    ''' </summary>
    Private Shared Function GetDate(Datum)
        If IsDBNull(Datum) Then
            Return Nothing
        Else
            Return Datum
        End If
    End Function
End Class
