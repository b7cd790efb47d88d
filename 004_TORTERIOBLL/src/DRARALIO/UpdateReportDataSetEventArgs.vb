' Carries the data for one report dataset update: the source, the fetched table, the dataset and
' report names, the template path and an optional parameter object. The report type is worked out
' once in the constructor from the extension. UpdatedData starts as Nothing and is the one
' settable data slot, separate from the read-only Data table.
Imports System.IO

Namespace DRARALIO
Public Class UpdateReportDataSetEventArgs
    Private m_dt As DataTable
    Private m_DataSetName As String
    Private m_ReportName As String
    Private m_UpdateData As DataTable
    Private m_ReportExtension As String
    Private m_ReportPath As String
    Private m_ReportType As ReportTypes = ReportTypes.None

    Public Sub New(ds As XMLStructure.TORTERIODataSource, Data As DataTable, DataSetName As String, ReportName As String, ReportExtension As String, reportPath As String)
        m_ds = ds
        m_dt = Data
        m_DataSetName = DataSetName
        m_ReportName = ReportName
        m_ReportExtension = ReportExtension
        m_ReportPath = reportPath
        ' The type comes from the ReportExtension argument alone, not from reportPath, so a value
        ' such as ".dotx" or "X.dotx" gives UniverseWord.
        m_ReportType = GetReportType(ReportExtension)
    End Sub

    Public Sub New(ds As XMLStructure.TORTERIODataSource, Data As DataTable, DataSetName As String, ReportName As String, ReportExtension As String, reportPath As String, param As BLL.Report.BaseReportParam)
        ' Chains to the first constructor so every field and the report type are set before Param
        ' is assigned; without this overload Param stays Nothing.
        Me.New(ds, Data, DataSetName, ReportName, ReportExtension, reportPath)

        Me.Param = param
    End Sub

    Public ReadOnly Property Data() As DataTable
        Get
            Return m_dt
        End Get
    End Property

    Public ReadOnly Property DataSetName() As String
        Get
            Return m_DataSetName
        End Get
    End Property

    Public ReadOnly Property ReportName() As String
        Get
            Return m_ReportName
        End Get
    End Property

    Public ReadOnly Property ReportExtension() As String
        Get
            Return m_ReportExtension
        End Get
    End Property
    Public ReadOnly Property ReportPath() As String
        Get
            Return m_ReportPath
        End Get
    End Property


    Public Property UpdatedData As DataTable
        Get
            Return m_UpdateData
        End Get
        Set
            m_UpdateData = Value
        End Set
    End Property

    Public ReadOnly Property ReportType As ReportTypes
        Get
            Return m_ReportType
        End Get
    End Property

    Private m_ds As XMLStructure.TORTERIODataSource
    Public ReadOnly Property Ds As XMLStructure.TORTERIODataSource
        Get
            Return m_ds
        End Get
    End Property


    Public Property Param As BLL.Report.BaseReportParam

    ''' <summary>
    ''' Only None has an explicit value (999); the others take 0 to 3 in the order they are
    ''' declared.
    ''' </summary>
    Enum ReportTypes
        RDLC
        RDLX
        UniverseWord
        UniverseExcel
        None = 999
    End Enum

    ''' <summary>
    ''' Only the text after the last dot counts, in lower case: "Offer.XLTX" gives UniverseExcel,
    ''' while ".rdl" or a name with no extension gives None.
    ''' </summary>
    Public Shared Function GetReportType(templateName As String) As ReportTypes
        Dim rt = ReportTypes.None
        ' In Visual Basic, Nothing compares equal to String.Empty, so a Nothing argument also
        ' returns None without calling Path.GetExtension.
        If templateName <> String.Empty Then
            Dim ext As String = Path.GetExtension(templateName).ToLower()
            Select Case ext
                Case ".rdlc"
                    rt = ReportTypes.RDLC
                Case ".rdlx"
                    rt = ReportTypes.RDLX
                Case ".dotx"
                    rt = ReportTypes.UniverseWord
                Case ".xlsx", ".xltx"
                    rt = ReportTypes.UniverseExcel
                Case Else
            End Select
        End If
        Return rt
    End Function

End Class
End Namespace
