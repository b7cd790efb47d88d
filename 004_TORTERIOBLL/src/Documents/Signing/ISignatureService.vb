Imports TORTERIO.XMLStructure

Namespace Documents.Signing

    ''' <summary>
    ''' State of a signature request (column state of T_DOC_SIGN).
    ''' </summary>
    Public Enum SignState
        None = 0
        [New] = 1
        Pending = 2
        Signed = 3
        [Error] = 4
    End Enum

    ''' <summary>
    ''' A service that has documents signed (AutosignService).
    ''' </summary>
    Public Interface ISignatureService
        Function UploadDocument(ds As TORTERIODataSource, request As SignatureRequest) As Task(Of Boolean)
        Function GetSigningState(ds As TORTERIODataSource, request As SignatureRequest) As Task(Of Tuple(Of SignState, String))
        Function GetSignedDocument(ds As TORTERIODataSource, request As SignatureRequest) As Task(Of Byte())
        Function GetSigningRecipient(ds As TORTERIODataSource, signeePnr As String) As SigningRecipient
    End Interface

End Namespace
