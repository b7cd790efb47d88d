Namespace Reporting
    ''' <summary>
    ''' Buttons: the report control shows its button bar; Menu: it shows the menu instead.
    ''' </summary>
    Public Enum ReportWindowStyle
        Buttons
        Menu
    End Enum

    ''' <summary>
    ''' Normal shows the report in the viewer, PDF writes it as PDF.
    ''' </summary>
    Public Enum EnumReportAusgabe
        Normal
        PDF
    End Enum

    ''' <summary>
    ''' How a report is sent by e-mail (setting RKVView.Report.EmailSenden).
    ''' </summary>
    Public Enum EnumEmailSenden
        None
        Outlook
        Mapi
        PM
    End Enum

    ''' <summary>
    ''' Filter ranges a report file allows (report parameters DefaultRange and AllowedRanges hold
    ''' these numbers).
    ''' </summary>
    Public Enum ReportFilterRangesEnum
        Liegenschaft
        Objekt
        Geschos
        SelektierteObjekte
        DWGName
        UserDefined
    End Enum
End Namespace

''' <summary>
''' Lets the caller of a report change the data of a data set before the report is shown.
''' </summary>
Public Delegate Sub UpdateReportDataSetHandler(ByVal sender As Object, ByVal e As DRARALIO.UpdateReportDataSetEventArgs)
