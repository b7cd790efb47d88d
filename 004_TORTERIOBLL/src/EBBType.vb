''' <summary>
''' Holds one type record (id, designation, group and comment), set once through the constructor and
''' exposed read-only. ChildNodes returns the same mutable list instance on every call, so callers
''' can add child objects to it and build a tree even though the property is read-only. IsElement
''' reports the head flag, which the constructor sets to False.
''' </summary>
Public Class EBBType
    Private head As Boolean
    Private TYP_ID As Integer
    Private typbezeichnung As String
    Private typgruppe As String
    Private typkommentar As String
    Private m_ChildNodes As New List(Of Object)

    Public Sub New(Id As Integer, Bezeichnung As String, gruppe As String, comment As String)

        TYP_ID = Id
        typbezeichnung = Bezeichnung
        typgruppe = gruppe
        typkommentar = comment
        head = False
    End Sub
    Public ReadOnly Property IsElement() As Boolean
        Get
            Return head
        End Get
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return TYP_ID
        End Get
    End Property
    Public ReadOnly Property Bezeichnung() As String
        Get
            Return typbezeichnung
        End Get
    End Property

    Public ReadOnly Property gruppe() As String
        Get
            Return typgruppe
        End Get
    End Property

    Public ReadOnly Property comment() As String
        Get
            Return typkommentar
        End Get
    End Property

    Public ReadOnly Property ChildNodes As List(Of Object)
        Get
            Return m_ChildNodes
        End Get
    End Property
End Class
