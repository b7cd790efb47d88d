' Links a document (DocId) to a target of a given DocumentAssignType, whose key sits in one of
' three typed slots: integer, string or Guid. AssignKey reads and writes whichever slot applies,
' and GetKeyValueTyped converts a raw key into the form each supported assign type uses.
Namespace Documents
    Public Class DocumentAssign

        Public Property Id As Integer?
        Public Property DocId As Integer?
        Public Property AssignType As DocumentAssignType

        Public Property AssignKeyInt As Integer?
        Public Property AssignKeyStr As String
        Public Property AssignKeyUid As Guid?

        Public Property CategoryId As Integer?
        Public Property WordId As Integer?

        ''' <summary>
        ''' Checks the string slot first, then integer, then Guid. A Nothing AssignKeyStr equals
        ''' String.Empty in VB, so only a non-empty string takes precedence.
        ''' </summary>
        Public Property AssignKey As Object
            Get
                If AssignKeyStr <> String.Empty Then
                    Return AssignKeyStr
                ElseIf AssignKeyInt.HasValue Then
                    Return AssignKeyInt
                ElseIf AssignKeyUid.HasValue Then
                    Return AssignKeyUid
                End If

                Return Nothing

            End Get
            Set(value As Object)
                ' All three slots are cleared first so that at most one holds a value afterwards.
                ' Nothing or any other type, such as a Long, then throws NotImplementedException
                ' with every slot left empty.
                AssignKeyInt = Nothing
                AssignKeyStr = Nothing
                AssignKeyUid = Nothing

                If TypeOf (value) Is Integer Then
                    AssignKeyInt = value
                ElseIf TypeOf (value) Is String Then
                    AssignKeyStr = value
                ElseIf TypeOf (value) Is Guid Then
                    AssignKeyUid = value
                Else
                    Throw New NotImplementedException("Dokumentenzuweisungsschlüsselart ist nicht definiert.")
                End If

            End Set
        End Property

        ''' <summary>
        ''' A null key returns Nothing for every assign type. MangelComment parses the key's string
        ''' form as a Guid, Mangel accepts a Guid or parses one, ATVComment yields the key's text,
        ''' and any other type throws. A malformed string makes the Guid constructor throw
        ''' FormatException.
        ''' </summary>
        Public Shared Function GetKeyValueTyped(assignType As DocumentAssignType, key As Object) As Object

            If key Is Nothing Then
                Return Nothing
            Else
                Select Case assignType
                    Case DocumentAssignType.MangelComment
                        Return New Guid(CStr(key))
                    Case DocumentAssignType.Mangel
                        If TypeOf (key) Is Guid Then
                            Return key
                        Else
                            Return New Guid(CStr(key))
                        End If
                    Case DocumentAssignType.ATVComment
                        Return key.ToString
                    Case Else
                        Throw New NotImplementedException("unknown AssignType")
                End Select
            End If
        End Function

    End Class

End Namespace
