' Holds the inputs and outputs of one web report run: identity, output format, template locations,
' parameters and date filters, plus the bytes and document id produced afterwards. Extension and
' ReportType are computed on every read rather than stored. ReportType comes from TemplateName,
' falling back to ReportPath. Extension comes from ReportFormat and that type through
' Reports.GetReportExtension. Bytes and DocId have no public setters and are filled through
' SetBytes and SetDocId, which Reports.RunReport calls. Every constructor chains down to the
' parameterless one, so each instance starts with the PDF format.
Namespace WebReports
    Public Enum ReportFormats
        PDF
        Excel
        Word
        Image
    End Enum
    Public Class BaseReportParam
        Public Property ReportName As String
        Public Property ErstellerID As Integer
        Public Property ErstellerName As String
        Public Property Customer As String
        Public Property ReportFormat As ReportFormats
        ''' <summary>
        ''' Re-evaluated on each read, so changing ReportFormat, TemplateName or ReportPath later
        ''' changes the extension returned.
        ''' </summary>
        Public ReadOnly Property Extension As String
            Get
                Return Reports.GetReportExtension(Me)
            End Get
        End Property
        Public Property Email As String
        ''' <summary>
        ''' Sets only ReportPath; ReportName and ErstellerID keep their defaults (Nothing and 0).
        ''' </summary>
        Public Sub New(ByVal reportPath As String)
            Me.New()
            Me.ReportPath = reportPath
        End Sub
        Public Sub New(ByVal reportName As String, ByVal erstellerID As Integer)
            Me.New()
            Me.ReportName = reportName
            Me.ErstellerID = erstellerID
        End Sub
        Public Sub New(ByVal reportName As String, ByVal erstellerID As Integer, ByVal email As String)
            Me.New(reportName, erstellerID)
            Me.Email = email
        End Sub
        ''' <summary>
        ''' Chains through the three-argument constructor, so name, creator id and email are set
        ''' before customer and creator name.
        ''' </summary>
        Public Sub New(ByVal reportName As String, ByVal erstellerID As Integer, ByVal email As String, ByVal erstellerName As String, ByVal customer As String)
            Me.New(reportName, erstellerID, email)
            Me.Customer = customer
            Me.ErstellerName = erstellerName
        End Sub

        Public Property ReportPath As String
        Public Property DataSetName As String
        ''' <summary>
        ''' Starts as an empty list, so callers can add parameters without creating it first.
        ''' </summary>
        Public Property ReportParameters As New List(Of WebReportParameter)
        Public Property WordTableName As String
        Public Property Aktenzeichen As String = "WEB_Report"
        Public Property DocKey As String = "WEB_Report"
        Public Property Language As String = "de-AT"

        ''' <summary>
        ''' Path.Combine returns TemplateName alone when it is rooted, and throws if either part is
        ''' Nothing.
        ''' </summary>
        ReadOnly Property FullTemplatePath As String
            Get
                Return IO.Path.Combine(Me.TemplatePath, Me.TemplateName)
            End Get
        End Property
        ''' <summary>
        ''' Combines ReportPath with TemplateName, not ReportName. RunReport uses this as the RDLC
        ''' file path.
        ''' </summary>
        ReadOnly Property FullReportPath As String
            Get
                Return IO.Path.Combine(Me.ReportPath, Me.TemplateName)
            End Get
        End Property


        ''' <summary>
        ''' Bei Universreporten kann über UniverseReportConfig die Ausgabe des Reports gesteuert werden
        ''' </summary>
        Public Property UniverseReportConfig As Report.BaseReportConfig

        Public Property ProvidedName As String
        Public Property TemplatePath As String
        Public Property TemplateName As String

        ReadOnly Property ReportType As DRARALIO.UpdateReportDataSetEventArgs.ReportTypes
            Get
                ' VB string equality treats Nothing as equal to String.Empty. So a TemplateName of
                ' Nothing or "" makes the type depend on ReportPath.
                Return DRARALIO.UpdateReportDataSetEventArgs.GetReportType(If(Me.TemplateName = String.Empty, Me.ReportPath, Me.TemplateName))
            End Get
        End Property

        Public Property IsPMReport As Boolean = False
        Public Property PM_Bereich As String = "Report"
        Public Property PM_SubBereich As String

        Private m_Bytes As Byte()
        Public ReadOnly Property Bytes As Byte()
            Get
                Return m_Bytes
            End Get
        End Property
        ''' <summary>
        ''' Stores the array reference as given, with no copy.
        ''' </summary>
        Public Sub SetBytes(ByVal bytes As Byte())
            m_Bytes = bytes
        End Sub

        Private m_DocId As Integer
        Public ReadOnly Property DocId As Integer
            Get
                Return Me.m_DocId
            End Get
        End Property
        ''' <summary>
        ''' RunReport sets this to the id returned by the document depot save.
        ''' </summary>
        Public Sub SetDocId(ByVal docId As Integer)
            Me.m_DocId = docId
        End Sub

        Public Property VonDatum As Date?
        Public Property BisDatum As Date?
        Public Property ErledigungBis As DateTime?
        Public Property ErledigungVon As DateTime?

        Public Property Users As New List(Of Integer)
        Public Property Firmen As New List(Of Integer)
        ''' <summary>
        ''' PDF is the default format for every constructor, since all of them chain here.
        ''' </summary>
        Public Sub New()
            Me.ReportFormat = ReportFormats.PDF
        End Sub
    End Class

End Namespace
