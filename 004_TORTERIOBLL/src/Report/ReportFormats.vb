Namespace Report
    ''' <summary>
    ''' Output format of a report run (BaseReportParam.ReportFormat). The held-out older copy in
    ''' WebReports declared it in that namespace; Report/* and FMBauDoku read it as Report.ReportFormats.
    ''' </summary>
    Public Enum ReportFormats
        PDF
        Excel
        Word
        Image
    End Enum
End Namespace
