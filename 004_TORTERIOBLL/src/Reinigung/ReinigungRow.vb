' ReinigungRow gives typed, read-only access to the columns of one DataRow. Each property looks up
' its column by name in the wrapped row on every read, so later changes to the row show through
' and nothing is copied. A column missing from the row causes an error only when its property is
' read, not when the object is built.
Namespace Reinigung
    Public Class ReinigungRow
        ''' <summary>
        ''' The row is kept exactly as passed in; nothing in this class writes to it.
        ''' </summary>
        Private m_Row As DataRow
        Public Sub New(ByVal dr As DataRow)
            m_Row = dr
        End Sub
        ''' <summary>
        ''' Numeric and date properties rely on implicit conversion, so a DBNull in their column
        ''' throws an InvalidCastException when read.
        ''' </summary>
        Public ReadOnly Property VersId() As Integer
            Get
                Return m_Row("VERS_ID")
            End Get
        End Property
        Public ReadOnly Property RkvId() As String
            Get
                Return m_Row("RKV_ID")
            End Get
        End Property
        Public ReadOnly Property GewerkId() As Integer
            Get
                Return m_Row("GEWERK_ID")
            End Get
        End Property
        Public ReadOnly Property ReinKatId() As Integer
            Get
                Return m_Row("REINKAT_ID")
            End Get
        End Property
        Public ReadOnly Property ReinInt() As Integer
            Get
                Return m_Row("RAUM_REIN_INT")
            End Get
        End Property
        Public ReadOnly Property ReinIntEin() As String
            Get
                ' Appending an empty string turns a DBNull value into an empty string, so the text
                ' properties return "" for NULL columns.
                Return m_Row("RAUM_REIN_INT_EINHEIT") & ""
            End Get
        End Property
        Public ReadOnly Property ReinIntN() As Integer
            Get
                Return m_Row("RAUM_REIN_INTN")
            End Get
        End Property
        Public ReadOnly Property ReinIntNEin() As String
            Get
                Return m_Row("RAUM_REIN_INTN_EINHEIT") & ""
            End Get
        End Property
        Public ReadOnly Property ReinDauerN() As Integer
            Get
                Return m_Row("RAUM_REIN_INTN_DAUER")
            End Get
        End Property
        Public ReadOnly Property ReinDauerNEin() As String
            Get
                Return m_Row("RAUM_REIN_INTN_DAUEREINHEIT") & ""
            End Get
        End Property
        Public ReadOnly Property NebenBeschreibung() As String
            Get
                Return m_Row("RAUM_REIN_INTN_BESCHREIBUNG") & ""
            End Get
        End Property
        Public ReadOnly Property Aufschalg() As Double
            Get
                Return m_Row("RAUM_REIN_AUFSCHLAG")
            End Get
        End Property
        Public ReadOnly Property Verstellungsgrad() As Double
            Get
                Return m_Row("RAUM_REIN_VERSTELLUNGSGRAD")
            End Get
        End Property
        ''' <summary>
        ''' With no declared type this property returns Object, so the column value, including
        ''' DBNull, is passed through unconverted.
        ''' </summary>
        Public ReadOnly Property ReinBerId()
            Get
                Return m_Row("REINBER_ID")
            End Get
        End Property
        Public ReadOnly Property CRUID() As Integer
            Get
                Return m_Row("CRUID")
            End Get
        End Property
        Public ReadOnly Property CRDAT() As DateTime
            Get
                Return m_Row("CRDAT")
            End Get
        End Property
        Public ReadOnly Property CHUID() As Integer
            Get
                Return m_Row("CHUID")
            End Get
        End Property
        Public ReadOnly Property CHDAT() As DateTime
            Get
                Return m_Row("CHDAT")
            End Get
        End Property
    End Class
End Namespace
