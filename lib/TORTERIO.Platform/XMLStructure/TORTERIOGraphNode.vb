' Stores the named field values attached to a drawing element in a case-insensitive dictionary and
' returns them either as raw objects or as text. TORTERIOGraphNode owns one
' TORTERIOTypeDescriptor. ThemeFieldValColl builds a fresh string dictionary on each read, so
' edits to that result do not reach the node. Copy builds a new node by copying each entry into
' that node's own descriptor. Both classes are marked serializable.
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOObjectLibrary

Namespace TORTERIO.XMLStructure

    ''' <summary>Ergebnis einer Ja/Nein-Prüfung mit Standardwert (False = 0, True = 1).</summary>
    Public Enum eDefaultBool
        [False] = 0
        [True] = 1
        [Default] = 2
    End Enum

    ''' <summary>Die Themenfeld-Werte eines Zeichnungselements (Name → Wert).</summary>
    <Serializable>
    Public Class TORTERIOTypeDescriptor
        ''' <summary>
        ''' Keys compare ordinally and ignore case, so "Name" and "NAME" address the same field, and
        ''' setting one overwrites the other.
        ''' </summary>
        Private ReadOnly m_Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Wert des Feldes oder Nothing.</summary>
        Default Public Property Item(name As String) As Object
            Get
                ' A missing field yields Nothing instead of throwing, so callers cannot tell a
                ' stored Nothing from an absent name.
                Dim value As Object = Nothing
                m_Values.TryGetValue(name, value)
                Return value
            End Get
            Set(value As Object)
                m_Values(name) = value
            End Set
        End Property

        Public ReadOnly Property Values As IEnumerable(Of KeyValuePair(Of String, Object))
            Get
                Return m_Values
            End Get
        End Property
    End Class

    ''' <summary>Die Sachdaten, die einem Zeichnungselement angehängt sind (ISHGBase.AttachedObjects).</summary>
    <Serializable>
    Public Class TORTERIOGraphNode
        Implements ICopyAble

        Public Property ThemeFieldValues As New TORTERIOTypeDescriptor

        ''' <summary>Die Themenfeld-Werte als Text (z.B. für Attribute eines Blocks).</summary>
        Public ReadOnly Property ThemeFieldValColl As TORTERIOStringDictonary
            Get
                Dim result As New TORTERIOStringDictonary
                For Each v In ThemeFieldValues.Values
                    result(v.Key) = If(v.Value Is Nothing, Nothing, v.Value.ToString())
                Next
                Return result
            End Get
        End Property

        Public Function Copy() As Object Implements ICopyAble.Copy
            Dim node As New TORTERIOGraphNode
            ' Values are assigned rather than cloned, so an object stored in a field is shared
            ' between the original and the copy; only the dictionary itself is new.
            For Each v In ThemeFieldValues.Values
                node.ThemeFieldValues(v.Key) = v.Value
            Next
            Return node
        End Function
    End Class

End Namespace
