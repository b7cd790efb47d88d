' Holds the settings shared by the report exports: report name, template and output paths, the
' cells where data and template headers start, and formatting switches. Every constructor first
' derives a default output path from the report name; the three-argument form then replaces it
' with the given path.
Namespace Report
Public MustInherit Class BaseReportConfig
    Public Property ReportName As String
    Public Property TemplatePath As String
    Public Property OutPutPath As String
    Public Property DataStartCell As String = "A2"
    Public Property DataTableColumnCheckStartCell As String = "A1"
    Public Property PreserveRowsBelowData As Boolean = False 'wenn true, werden vor dem Erzeugen der Daten Zeilen angelegt um Formeln nicht zu überschreiben
    ''' <summary>
    ''' wenn true werden die Werte aus dem universe angepasst
    ''' </summary>
    Public Property FormatDataTableValuesForUniverse As Boolean = True
    Public Property CreateWorksheets As Boolean = False
    Public Property BoldHeader As Boolean = False
    Public Property FilterHeaderActive As Boolean = False

    ''' <summary>
    ''' Builds a path in the user's Documents folder, or the temp folder when that is empty, with
    ''' name, underscore, a yyyyMMddhhmmss timestamp (12-hour clock) and .xlsx for ExcelReportConfig
    ''' or .docx otherwise.
    ''' </summary>
    Protected Function GetDefaultReportExportPath(reportName As String) As String
        Dim suffix = If(TypeOf Me Is ExcelReportConfig, ".xlsx", ".docx")
        Dim path = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        If path = String.Empty Then
            path = System.IO.Path.GetTempPath()
        End If
        Return System.IO.Path.Combine(path, reportName & "_" & Now.ToString("yyyyMMddhhmmss") & suffix)
    End Function

    Public Sub New(reportName As String)
        MyBase.New()

        Me.ReportName = reportName
        Me.OutPutPath = GetDefaultReportExportPath(reportName)

    End Sub

    Public Sub New(reportName As String, templatePath As String)
        Me.New(reportName)

        Me.TemplatePath = templatePath

    End Sub


    Public Sub New(reportName As String, templatePath As String, outputPath As String)
        Me.New(reportName, templatePath)

        Me.OutPutPath = outputPath

    End Sub

End Class

End Namespace
