' Excel settings, adding only the WriteHeaders switch to the shared report configuration.
Namespace Report
Public Class ExcelReportConfig
    Inherits BaseReportConfig

    Public Property WriteHeaders As Boolean = True

    Public Sub New(reportName As String)
        MyBase.New(reportName)

    End Sub

    Public Sub New(reportName As String, templatePath As String)
        MyBase.New(reportName, templatePath)

    End Sub

    ''' <summary>
    ''' Takes the output path before the template path and passes them on in the base order.
    ''' </summary>
    Public Sub New(reportName As String, outputPath As String, templatePath As String)
        MyBase.New(reportName, templatePath, outputPath)

    End Sub
End Class
End Namespace
