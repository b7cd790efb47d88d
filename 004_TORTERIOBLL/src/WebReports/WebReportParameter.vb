' Holds one named string value for a web report, settable through its fields or through the
' two-argument constructor.
Namespace WebReports
Public Class WebReportParameter
    Public Name As String
    Public Value As String

    Public Sub New()
    End Sub

    Public Sub New(name As String, value As String)
        Me.Name = name
        Me.Value = value
    End Sub


End Class


End Namespace
