' Holds everything needed to produce, name and store one report: who requested it, the output
' format, template and output folders, filter values and SQL parameters, and the rendered bytes
' and document id that are filled in afterwards. The read-only properties compute paths, the
' file-name stem, the extension and the report type from the stored values on every read, so they
' always reflect what was last set. Every constructor chains back to the parameterless one, which
' sets PDF as the format. SetBytes and SetDocId are the only writers of the rendered result.
Imports TORTERIO.BLL.DRARALIO

Namespace Report
Public Class BaseReportParam

    Public Property ReportName As String
    Public Property ErstellerID As Integer

    Public Property ErstellerName As String

    Public Property Customer As String

    Public Property ReportFormat As ReportFormats

    Public ReadOnly Property Extension As String
        Get
            ' Computed on each read by passing the whole object, so it follows later changes to
            ' the format or other settings.
            Return Reports.GetReportExtension(Me)
        End Get
    End Property

    Public Property Email As String
    Public Property ReportPath As String

    Public Property DataSetName As String

    Public Property ReportParameters As List(Of WebReportParameter) = New List(Of WebReportParameter)

    Public Property WordTableName As String
    Public Property Aktenzeichen As String = "WEB_Report"
    Public Property DocKey As String

    Public Property DocCat As Integer = 4400

    Public Property DocWid As Integer = 1

    Public Property Language As String = "de-AT"

    Public Property UniverseReportConfig As BaseReportConfig

    Public Property ProvidedName As String

    Public Property TemplatePath As String
    Public Property TemplateName As String
    ''' <summary>
    ''' Nullable, so "not set" (Nothing) stays distinct from an explicit False.
    ''' </summary>
    Public Property IsPMReport As Boolean? = Nothing
    Public Property PM_Bereich As String = "Report"
    Public Property PM_SubBereich As String
    Public Property Titel As String
    Public Property Beschreibung As String

    Public ReadOnly Property FullTemplatePath As String
        Get
            ' Path.Combine throws if either part is Nothing, and returns TemplateName alone if it
            ' is a rooted path.
            Return IO.Path.Combine(Me.TemplatePath, Me.TemplateName)
        End Get
    End Property

    Public ReadOnly Property FullReportPath As String
        Get
            ' Joins the output folder with TemplateName, not ReportName, so the output file takes
            ' the template's name.
            Return IO.Path.Combine(Me.ReportPath, Me.TemplateName)
        End Get
    End Property

    Public Property Prefix As String
    Public Property SubFolder As String
    ''' <summary>
    ''' Criteria SQL parameters as name/value pairs
    ''' </summary>
    Public Property SQLParameters As List(Of SqlParamaterItem) = New List(Of SqlParamaterItem)

    Public Property AddToDocumentDepot As Boolean = True

    Public ReadOnly Property FileNameWEX As String
        Get
            ' Example: Prefix "ABC" and ReportName "ABC_Umsatz.pdf" give "Umsatz.pdf" and then
            ' "Umsatz". Replace removes every occurrence, not only a leading one. If Prefix is
            ' Nothing, only "_" is stripped. A Nothing ReportName throws.
            Return IO.Path.GetFileNameWithoutExtension(ReportName.Replace(Prefix & "_", ""))
        End Get
    End Property

    Public ReadOnly Property ReportType As UpdateReportDataSetEventArgs.ReportTypes
        Get
            ' VB string equality treats Nothing as equal to String.Empty, so an unset TemplateName
            ' also falls back to ReportPath.
            Return UpdateReportDataSetEventArgs.GetReportType(If(Me.TemplateName = String.Empty, Me.ReportPath, Me.TemplateName))
        End Get
    End Property

    ''' <summary>
    ''' Legacy hardcoded properties in program
    ''' </summary>
    Public Property ForceLegacy As Boolean = False
    Public ReadOnly Property IsLegacy As Boolean
        Get
            ' The comparison ignores case, so "LEGACY" or "legacy" as SubFolder both count.
            ' ForceLegacy wins regardless of SubFolder.
            Return ForceLegacy OrElse (Not String.IsNullOrWhiteSpace(SubFolder) AndAlso SubFolder.ToLower = "Legacy".ToLower)
        End Get
    End Property

    Public Sub SetBytes(bytes() As Byte)
        ' Stores the array reference as given, and Bytes returns that same reference, so later
        ' changes to the caller's array show through.
        Me.m_Bytes = bytes
    End Sub

    Public Sub SetDocId(docId As Integer)
        Me.m_DocId = docId
    End Sub

    Private m_Bytes() As Byte
    Private m_DocId As Integer

    Public Property SaveAsDocument As Boolean = True
    Public ReadOnly Property Bytes() As Byte()
        Get
            Return Me.m_Bytes
        End Get
    End Property

    Public ReadOnly Property DocId As Integer
        Get
            Return Me.m_DocId
        End Get
    End Property

    ''' <summary>
    ''' Nullable, unlike DateFrom and DateTo, which read as Date.MinValue until they are set.
    ''' </summary>
    Public Property VonDatum As Date?
    Public Property BisDatum As Date?
    Public Property ErledigungBis As Date?
    Public Property ErledigungVon As Date?
    Public Property Users As List(Of Integer) = New List(Of Integer)
    Public Property Firmen As List(Of Integer) = New List(Of Integer)

    Public Property ObjectIds As String()
        Get
            Return m_ObjectIds
        End Get
        Set(ByVal Value As String())
            m_ObjectIds = Value
        End Set
    End Property

    Public Property FilterSQL As String
        Get
            Return m_FilterSQL
        End Get
        Set(ByVal Value As String)
            m_FilterSQL = Value
        End Set
    End Property
    Public Property Year As String
        Get
            ' Stored as an integer, so it reads back as "0" if it was never set.
            Return CStr(m_Year)
        End Get
        Set(ByVal Value As String)
            ' CInt throws for text that is not numeric, such as "" or "7a". A value like "7" is
            ' stored as 7.
            m_Year = CInt(Value)
        End Set
    End Property
    Public Property OGroup As String
        Get
            Return m_OGroup
        End Get
        Set(ByVal Value As String)
            m_OGroup = Value
        End Set
    End Property

    ''' <summary>
    '''    Gets or sets the start of the date range.
    ''' </summary>
    Public Property DateFrom As DateTime
        Get
            Return m_DateFrom
        End Get
        Set(ByVal Value As DateTime)
            m_DateFrom = Value
        End Set
    End Property

    ''' <summary>
    '''    Gets or sets the end of the date range.
    ''' </summary>
    Public Property DateTo As DateTime
        Get
            Return m_DateTo
        End Get
        Set(ByVal Value As DateTime)
            m_DateTo = Value
        End Set
    End Property

    ''' <summary>
    '''     Gets or sets the current object scope.
    ''' </summary>
    Public Property CurrentObjectScope As String
        Get
            Return m_CurrentObjectScope
        End Get
        Set(ByVal Value As String)
            m_CurrentObjectScope = Value
        End Set
    End Property

    Private m_ObjectIds() As String
    Private m_FilterSQL As String
    Private m_Year As Integer
    Private m_OGroup As String
    Private m_DateFrom, m_DateTo As Date
    Private m_CurrentObjectScope As String

#Region "Constructors"

    Public Sub New()
        ' Every other constructor chains here, so PDF is the format unless it is changed
        ' afterwards.
        Me.ReportFormat = ReportFormats.PDF
    End Sub

    Public Sub New(reportPath As String)
        MyClass.New
        Me.ReportPath = reportPath
    End Sub

    Public Sub New(reportName As String, erstellerID As Integer)
        MyClass.New
        Me.ReportName = reportName
        Me.ErstellerID = erstellerID
    End Sub

    Public Sub New(reportName As String, erstellerID As Integer, email As String)
        MyClass.New(reportName, erstellerID)
        Me.Email = email
    End Sub

    Public Sub New(reportName As String, erstellerID As Integer, email As String, erstellerName As String, customer As String)
        MyClass.New(reportName, erstellerID, email)
        Me.Customer = customer
        Me.ErstellerName = erstellerName
    End Sub

#End Region

#Region "helper"
    Public Sub AddReportParameter(name As String, value As Object)

        ' Recreates the list if a caller set the property to Nothing. Entries are appended without
        ' checking names, so adding a name twice keeps both entries.
        If Me.ReportParameters Is Nothing Then Me.ReportParameters = New List(Of WebReportParameter)

        ' The value is converted to text with CStr here, whereas AddSqlParameter keeps the
        ' original object.
        Me.ReportParameters.Add(New WebReportParameter(name, CStr(value)))

    End Sub

    Public Sub AddSqlParameter(name As String, value As Object)

        If Me.SQLParameters Is Nothing Then Me.SQLParameters = New List(Of SqlParamaterItem)

        ' The value is stored unconverted, so its runtime type is carried through to wherever the
        ' SQL parameters are consumed.
        Me.SQLParameters.Add(New SqlParamaterItem(name, value))

    End Sub

#End Region

    ''' <summary>
    ''' Simple key/value holder. Its parameterless constructor leaves both Key and Value as Nothing.
    ''' </summary>
    Public Class SqlParamaterItem
        Public Property Key As String
        Public Property Value As Object

        Public Sub New()

        End Sub

        Public Sub New(key As String, value As Object)
            MyClass.New
            Me.Key = key
            Me.Value = value
        End Sub
    End Class

End Class
End Namespace
