' Holds the document data, document name and recipient address for e-mailing a report; the empty
' constructor leaves all three Nothing.
Namespace Reporting
    Public Class SendReportEmailParams
        Public Property docdata As String
        Public Property docname As String
        Public Property emailTo As String

        Public Sub New()
        End Sub

        Public Sub New(docdata As String, docname As String, emailTo As String)
            Me.docdata = docdata
            Me.docname = docname
            Me.emailTo = emailTo
        End Sub
    End Class
End Namespace
