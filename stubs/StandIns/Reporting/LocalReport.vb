' Stand-in for Microsoft Report Viewer (Microsoft.Reporting.WinForms: LocalReport and the types around
' it), which no registry serves here. The RDLC file is read for its parameters, data sets and
' subreports; the report engine itself is not rebuilt: Render writes a plain report of the data
' sources and parameter values that the caller gives (title, parameters, one table per data set,
' subreport data) in the format asked for: PDF, Excel (.xlsx), Word (.docx) or Image (JPEG).
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.IO

Namespace Microsoft.Reporting.WinForms

    Public Class LocalReport

        Private m_ReportPath As String = ""
        Private m_Definition As XDocument
        Private ReadOnly m_Values As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_Subreports As New Dictionary(Of String, XDocument)(StringComparer.OrdinalIgnoreCase)

        Public Property ReportEmbeddedResource As String
        Public Property EnableExternalImages As Boolean
        Public Property DisplayName As String = ""
        Public ReadOnly Property DataSources As New ReportDataSourceCollection

        Public Event SubreportProcessing As SubreportProcessingEventHandler

        Public Property ReportPath As String
            Get
                Return m_ReportPath
            End Get
            Set(value As String)
                m_ReportPath = value
                m_Definition = Nothing
                m_Values.Clear()
            End Set
        End Property

        ''' <summary>The RDLC of ReportPath, or of the embedded resource; Nothing when none is given.</summary>
        Friend ReadOnly Property Definition As XDocument
            Get
                If m_Definition Is Nothing Then
                    If Not String.IsNullOrEmpty(m_ReportPath) Then
                        m_Definition = XDocument.Load(m_ReportPath)
                    ElseIf Not String.IsNullOrEmpty(ReportEmbeddedResource) Then
                        Dim s = Global.System.Reflection.Assembly.GetEntryAssembly()?.GetManifestResourceStream(ReportEmbeddedResource)
                        If s IsNot Nothing Then m_Definition = XDocument.Load(s)
                    End If
                End If
                Return m_Definition
            End Get
        End Property

        Friend Shared Function Elements(parent As XContainer, name As String) As IEnumerable(Of XElement)
            Return parent.Descendants.Where(Function(e) e.Name.LocalName = name)
        End Function

        Private Shared Function ChildValue(e As XElement, name As String) As String
            Return e.Elements.FirstOrDefault(Function(c) c.Name.LocalName = name)?.Value
        End Function

        ''' <summary>The report's parameters with their prompts, valid values and current values.</summary>
        Public Function GetParameters() As ReportParameterInfoCollection
            Dim list As New List(Of ReportParameterInfo)
            If Definition IsNot Nothing Then
                For Each p In Elements(Definition, "ReportParameter")
                    Dim name = CStr(p.Attribute("Name"))
                    Dim values As List(Of String) = Nothing
                    If Not m_Values.TryGetValue(name, values) Then
                        Dim defaults = p.Elements.FirstOrDefault(Function(c) c.Name.LocalName = "DefaultValue")
                        ' Default values are taken as the literal text of their Value elements, so
                        ' an expression default comes back as its expression text, while the real
                        ' LocalReport evaluates it.
                        values = If(defaults Is Nothing, New List(Of String), Elements(defaults, "Value").Select(Function(v) v.Value).ToList)
                    End If
                    Dim valid = Elements(p, "ParameterValue").Select(Function(v) New ValidValue(ChildValue(v, "Label"), ChildValue(v, "Value"))).ToList
                    list.Add(New ReportParameterInfo(name, If(ChildValue(p, "Prompt"), ""), String.Equals(ChildValue(p, "Nullable"), "true", StringComparison.OrdinalIgnoreCase), valid, values))
                Next
            End If
            Return New ReportParameterInfoCollection(list)
        End Function

        Public Sub SetParameters(parameter As ReportParameter)
            SetParameters({parameter})
        End Sub

        ''' <summary>Sets parameter values; a name the report doesn't define is refused, as the viewer does.</summary>
        Public Sub SetParameters(parameters As IEnumerable(Of ReportParameter))
            Dim known = GetParameters().Select(Function(p) p.Name).ToList
            For Each p In parameters
                If Not known.Contains(p.Name, StringComparer.OrdinalIgnoreCase) Then Throw New ArgumentException("An attempt was made to set a report parameter '" & p.Name & "' that is not defined in this report.")
                m_Values(p.Name) = p.Values.Cast(Of String).ToList
            Next
        End Sub

        Public Sub LoadSubreportDefinition(reportName As String, report As Stream)
            m_Subreports(reportName) = XDocument.Load(report)
        End Sub

        ''' <summary>
        ''' Renders the report: format PDF, Excel/EXCELOPENXML (.xlsx), Word/WORDOPENXML (.docx) or
        ''' Image (JPEG). Subreports ask for their data through SubreportProcessing.
        ''' </summary>
        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String, ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            If Definition Is Nothing Then Throw New InvalidOperationException("The report definition for report '" & DisplayName & "' has not been specified.")
            ' deviceInfo is never read in this stub, whereas the real renderers take settings such
            ' as page size, margins and output format from it.
            Dim content = BuildContent()
            encoding = Nothing
            streams = New String() {}
            ' Warnings always come back empty here, while the real Render fills this array with
            ' any warnings raised during rendering.
            warnings = New Warning() {}
            Select Case format.ToUpperInvariant
                Case "PDF"
                    mimeType = "application/pdf" : fileNameExtension = "pdf"
                    Return ReportRenderer.Pdf(content)
                ' Here EXCEL gives the same .xlsx as EXCELOPENXML, while in the real viewer EXCEL
                ' is the older binary .xls format.
                Case "EXCEL", "EXCELOPENXML"
                    mimeType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet" : fileNameExtension = "xlsx"
                    Return ReportRenderer.Xlsx(content)
                ' Here WORD gives the same .docx as WORDOPENXML, while in the real viewer WORD is
                ' the older binary .doc format.
                Case "WORD", "WORDOPENXML"
                    mimeType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document" : fileNameExtension = "docx"
                    Return ReportRenderer.Docx(content)
                Case "IMAGE"
                    ' Image gives one JPEG with all pages stacked, while the real Image renderer
                    ' gives a multi-page TIFF unless deviceInfo names another output format.
                    mimeType = "image/jpeg" : fileNameExtension = "jpg"
                    Return ReportRenderer.Jpeg(content)
            End Select
            Throw New ArgumentException("Specified argument was out of the range of valid values: format '" & format & "'.")
        End Function

        ''' <summary>What the report shows: title, parameter values, and the tables of its data sets and subreports.</summary>
        Friend Function BuildContent() As ReportContent
            Dim c As New ReportContent
            c.Title = If(DisplayName <> "", DisplayName, Path.GetFileNameWithoutExtension(m_ReportPath))
            For Each p In GetParameters()
                c.Parameters.Add(New KeyValuePair(Of String, String)(If(p.Prompt <> "", p.Prompt, p.Name), String.Join(", ", p.Values)))
            Next
            For Each ds In DataSources.Where(Function(d) d.Value IsNot Nothing)
                c.Tables.Add(New KeyValuePair(Of String, DataTable)(ds.Name, ReportContent.ToTable(ds.Value)))
            Next
            For Each subName In Elements(Definition, "Subreport").Select(Function(s) ChildValue(s, "ReportName")).Where(Function(n) n IsNot Nothing).Distinct
                Dim subDef As XDocument = Nothing
                If Not m_Subreports.TryGetValue(subName, subDef) Then
                    Dim file = Path.Combine(If(Path.GetDirectoryName(m_ReportPath), ""), subName & ".rdlc")
                    If Not IO.File.Exists(file) Then Continue For
                    subDef = XDocument.Load(file)
                End If
                Dim e As New SubreportProcessingEventArgs(Elements(subDef, "DataSet").Select(Function(d) CStr(d.Attribute("Name"))).ToList)
                ' The event fires once per distinct subreport name and carries no parameter
                ' values, while the real LocalReport raises it for each subreport instance it
                ' processes and passes that instance's parameters.
                RaiseEvent SubreportProcessing(Me, e)
                For Each ds In e.DataSources.Where(Function(d) d.Value IsNot Nothing)
                    c.Tables.Add(New KeyValuePair(Of String, DataTable)(subName & ": " & ds.Name, ReportContent.ToTable(ds.Value)))
                Next
            Next
            Return c
        End Function

    End Class

    Public Class ReportDataSource

        Public Property Name As String
        ''' <summary>The data: a DataTable, DataView or a list of objects.</summary>
        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(name As String, dataSourceValue As Object)
            Me.Name = name
            Value = dataSourceValue
        End Sub

    End Class

    Public Class ReportDataSourceCollection
        Inherits Collection(Of ReportDataSource)

        ''' <summary>The data source of that name, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(name As String) As ReportDataSource
            Get
                Return Me.FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

    End Class

    Public Class ReportParameter

        Public Property Name As String
        Public ReadOnly Property Values As New StringCollection

        Public Sub New(name As String, value As String)
            Me.Name = name
            Values.Add(value)
        End Sub

        Public Sub New(name As String, values As String())
            Me.Name = name
            Me.Values.AddRange(values)
        End Sub

    End Class

    Public Class ReportParameterInfo

        Public ReadOnly Property Name As String
        Public ReadOnly Property Prompt As String
        Public ReadOnly Property Nullable As Boolean
        Public ReadOnly Property ValidValues As IList(Of ValidValue)
        ''' <summary>The values set, else the report's default values.</summary>
        Public ReadOnly Property Values As IList(Of String)

        Friend Sub New(name As String, prompt As String, nullable As Boolean, validValues As IList(Of ValidValue), values As IList(Of String))
            Me.Name = name
            Me.Prompt = prompt
            Me.Nullable = nullable
            Me.ValidValues = validValues
            Me.Values = values
        End Sub

    End Class

    Public Class ReportParameterInfoCollection
        Inherits ReadOnlyCollection(Of ReportParameterInfo)

        Friend Sub New(list As IList(Of ReportParameterInfo))
            MyBase.New(list)
        End Sub

    End Class

    Public Class ValidValue

        Public ReadOnly Property Label As String
        Public ReadOnly Property Value As String

        Friend Sub New(label As String, value As String)
            Me.Label = If(label, value)
            Me.Value = value
        End Sub

    End Class

    ''' <summary>A rendering warning; the plain renderer gives none.</summary>
    Public Class Warning
    End Class

    Public Delegate Sub SubreportProcessingEventHandler(sender As Object, e As SubreportProcessingEventArgs)

    Public Class SubreportProcessingEventArgs
        Inherits EventArgs

        ''' <summary>The data sets that the subreport needs; the handler adds a data source for each.</summary>
        Public ReadOnly Property DataSourceNames As IList(Of String)
        Public ReadOnly Property DataSources As New ReportDataSourceCollection

        Friend Sub New(names As IList(Of String))
            DataSourceNames = names
        End Sub

    End Class

    Public Delegate Sub RenderingCompleteEventHandler(sender As Object, e As RenderingCompleteEventArgs)

    Public Class RenderingCompleteEventArgs
        Inherits EventArgs

        Public ReadOnly Property Exception As Exception

        Friend Sub New(ex As Exception)
            Exception = ex
        End Sub

    End Class

End Namespace
