' Reads report definition files and builds the table of report files offered for selection.
' ReportDataInformation parses one RDL/RDLC XML file into its data sets (name and command text)
' and its parameters (name and default value). ReportFileTable lists report files from a folder,
' or from a given file list, in a fixed string schema, always starting with a placeholder row. For
' .rdlc files it runs ReportDataInformation and copies the defaults of specially named parameters
' into extra columns. ReportFileTableRow gives typed access to one row, so its column names must
' stay in step with the columns created by both table constructors.
Imports System.IO
Imports System.Xml

Namespace Reporting
    ''' <summary>
    ''' Parses on construction. A missing file leaves both lists empty. A parse error is logged and
    ''' swallowed, so the lists keep whatever had been added before the failure.
    ''' </summary>
    Public Class ReportDataInformation
        Public DataSources As New List(Of ReportDataSet)
        Public Parameters As New List(Of XMLReportParameterInfo)

        Public Sub New(ReportPath As String)
            If File.Exists(ReportPath) Then
                Dim doc As New XmlDocument()

                'Load the file into the XmlDocument
                Try
                    ' The whole file is read as text and parsed with LoadXml. Malformed XML throws
                    ' here and is handled by the Catch below.
                    doc.LoadXml(File.ReadAllText(ReportPath))

                    ' The element indexers return the first child with that name, or Nothing. A
                    ' file whose root is not Report therefore fails on the next line, and the
                    ' exception is caught.
                    Dim RootNode As XmlElement = doc("Report")
                    Dim DataSourcesNode As XmlElement = RootNode("DataSources")
                    Dim DataSetsNode As XmlElement = RootNode("DataSets")
                    Dim ReportParametersNode As XmlElement = RootNode("ReportParameters")

                    ' Each DataSets child must have a Name attribute and a Query/CommandText
                    ' element. A child lacking either throws, which also skips all parameter
                    ' parsing below, because that comes later in the same Try.
                    If DataSetsNode IsNot Nothing Then
                        'DataSources-Informationen in Liste übertragen
                        For Each _node As XmlNode In DataSetsNode.ChildNodes
                            Dim ds As New ReportDataSet(_node.Attributes("Name").Value, _node("Query")("CommandText").InnerText)
                            DataSources.Add(ds)
                        Next
                    End If

                    If ReportParametersNode IsNot Nothing AndAlso ReportParametersNode.ChildNodes.Count > 0 Then
                        For Each _node As XmlNode In ReportParametersNode.ChildNodes
                            Dim _parametername As String = _node.Attributes("Name").Value
                            Dim _defaultvalue As String = ""
                            ' Only DefaultValue children count, and if several appear the last one
                            ' wins. InnerText concatenates all text below its first child, so
                            ' Values containing Value "A" and Value "B" yields "AB".
                            If _node.HasChildNodes Then
                                For Each child As XmlNode In _node.ChildNodes
                                    If child.Name = "DefaultValue" AndAlso child.HasChildNodes Then
                                        _defaultvalue = child.FirstChild.InnerText
                                    End If
                                Next
                            End If
                            ' A parameter without a usable default is stored with an empty string,
                            ' not Nothing.
                            Dim preparam As New XMLReportParameterInfo(_parametername, _defaultvalue)
                            Parameters.Add(preparam)
                        Next
                    End If
                Catch ex As Exception
                    LogHandler.LogError(GetType(ucReports), "Fehler beim Auslesen der DataSrources!", ex)
                End Try
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A DataTable with one row per selectable report file. Row 0 is always the placeholder entry.
    ''' </summary>
    Public Class ReportFileTable
        Inherits DataTable

        ''' <summary>
        ''' Matches only files named Prefix_* in the given folder, in its optional Word subfolder
        ''' (.dotx) and in its optional Excel subfolder (.xltx and .xlsx). If the folder is missing,
        ''' only the placeholder row is present.
        ''' </summary>
        Public Sub New(ReportPath As String, Prefix As String)
            MyBase.New
            Me.TableName = "ReportFileTable"

            ' Every column is a string. These names are the keys ReportFileTableRow reads and
            ' writes.
            Columns.Add("Sort", GetType(String))
            Columns.Add("FullFileName", GetType(String))
            Columns.Add("FileName", GetType(String))
            Columns.Add("FileNameWEX", GetType(String))
            Columns.Add("Extension", GetType(String))
            Columns.Add("AllowedGewerkIds", GetType(String))
            Columns.Add("DefaultRange", GetType(String))
            Columns.Add("AllowedRanges", GetType(String))
            Columns.Add("SourceFilterTable", GetType(String))
            Columns.Add("SourceFilterField", GetType(String))

            ' The placeholder row sets only FileNameWEX and Sort. Its other cells stay DBNull,
            ' which the ToString-based getters return as an empty string.
            Dim _newrow As New ReportFileTableRow(NewRow)
            _newrow.FileNameWEX = "Bitte wählen..."
            _newrow.Sort = "____A"
            Rows.Add(_newrow.Row)

            If Directory.Exists(ReportPath) Then
                Dim di As New DirectoryInfo(ReportPath)

                ' The pattern "*.rdl*" picks up both .rdl and .rdlc files.
                Dim files() As FileInfo = di.GetFiles(Prefix & "_*.rdl*")
                Dim filesWord() As FileInfo = Nothing
                Dim filesExcelT() As FileInfo = Nothing
                Dim filesExcel() As FileInfo = Nothing
                Dim _files As New List(Of FileInfo)
                If Directory.Exists(Path.Combine(ReportPath, "Word")) Then
                    Dim Folder As New DirectoryInfo(Path.Combine(ReportPath, "Word"))
                    filesWord = Folder.GetFiles(Prefix & "_*.dotx")
                End If
                If Directory.Exists(Path.Combine(ReportPath, "Excel")) Then
                    Dim Folder As New DirectoryInfo(Path.Combine(ReportPath, "Excel"))
                    filesExcelT = Folder.GetFiles(Prefix & "_*.xltx")
                    filesExcel = Folder.GetFiles(Prefix & "_*.xlsx")
                End If

                ' Rows are appended group by group: report definitions, then Word templates, Excel
                ' templates and Excel workbooks. Within each group the order is whatever GetFiles
                ' returns.
                If files.Length > 0 Then
                    _files.AddRange(files)
                End If
                If filesWord IsNot Nothing AndAlso filesWord.Length > 0 Then
                    _files.AddRange(filesWord)
                End If
                If filesExcelT IsNot Nothing AndAlso filesExcelT.Length > 0 Then
                    _files.AddRange(filesExcelT)
                End If
                If filesExcel IsNot Nothing AndAlso filesExcel.Length > 0 Then
                    _files.AddRange(filesExcel)
                End If

                If _files.Count > 0 Then
                    For i = 0 To _files.Count - 1
                        Dim _newrft As New ReportFileTableRow(NewRow)
                        _newrft.FullFileName = _files(i).FullName
                        _newrft.FileName = _files(i).Name
                        ' Every occurrence of Prefix_ is removed, not just the leading one. For
                        ' example, with prefix "ABC", "ABC_Monthly.rdlc" gives "Monthly" and
                        ' "ABC_X_ABC_Y.rdlc" gives "X_Y". Sort reuses this text.
                        _newrft.FileNameWEX = Path.GetFileNameWithoutExtension(_files(i).Name).Replace(Prefix & "_", "")
                        _newrft.Sort = _newrft.FileNameWEX
                        _newrft.Extension = _files(i).Extension
                        ' The check is case-sensitive and only .rdlc files are parsed, so .rdl,
                        ' Word and Excel entries keep empty filter columns.
                        If _files(i).FullName.EndsWith(".rdlc") Then

                            Dim dst As New ReportDataInformation(_files(i).FullName)

                            For Each rp As XMLReportParameterInfo In dst.Parameters
                                ' Parameter names are compared in lower case, so "DefaultRange"
                                ' and "defaultrange" both match. Other parameters are ignored, and
                                ' a repeated name overwrites the earlier value.
                                Select Case rp.Name.ToLower
                                    Case "allowedgewerkids"
                                        _newrft.AllowedGewerkIds = rp.DefaultValue
                                    Case "defaultrange"
                                        _newrft.DefaultRange = rp.DefaultValue
                                    Case "allowedranges"
                                        _newrft.AllwedRanges = rp.DefaultValue
                                    Case "sourcefiltertable"
                                        _newrft.SourceFilterTable = rp.DefaultValue
                                    Case "sourcefilterfield"
                                        _newrft.SourceFilterField = rp.DefaultValue
                                End Select
                            Next


                        End If
                        Rows.Add(_newrft.Row)
                    Next
                End If
            End If

            ' Marks every added row as Unchanged, so the new table reports no pending changes.
            AcceptChanges()

        End Sub
        ''' <summary>
        ''' Builds the same table from a caller-supplied list. Rows are added only when ReportPath
        ''' exists, even though the files come from the list and not from that folder.
        ''' </summary>
        Public Sub New(ReportPath As String, Files As List(Of FileInfo))
            MyBase.New
            Me.TableName = "ReportFileTable"

            Columns.Add("Sort", GetType(String))
            Columns.Add("FullFileName", GetType(String))
            Columns.Add("FileName", GetType(String))
            Columns.Add("FileNameWEX", GetType(String))
            Columns.Add("Extension", GetType(String))
            Columns.Add("AllowedGewerkIds", GetType(String))
            Columns.Add("DefaultRange", GetType(String))
            Columns.Add("AllowedRanges", GetType(String))
            Columns.Add("SourceFilterTable", GetType(String))
            Columns.Add("SourceFilterField", GetType(String))

            Dim _newrow As New ReportFileTableRow(NewRow)
            _newrow.FileNameWEX = "Bitte wählen..."
            _newrow.Sort = "____A"
            Rows.Add(_newrow.Row)

            If Directory.Exists(ReportPath) Then
                Dim di As New DirectoryInfo(ReportPath)

                If Files.Count > 0 Then
                    For Each file As FileInfo In Files
                        Dim _newrft As New ReportFileTableRow(NewRow)
                        ' The prefix is the text before the first underscore. For example,
                        ' "XY_Liste.dotx" gives prefix "XY" and FileNameWEX "Liste". A name
                        ' without an underscore makes IndexOf return -1, and Substring then
                        ' throws.
                        Dim Prefix As String = file.Name.Substring(0, file.Name.IndexOf("_"))
                        _newrft.FullFileName = file.FullName
                        _newrft.FileName = file.Name
                        _newrft.FileNameWEX = Path.GetFileNameWithoutExtension(file.Name).Replace(Prefix & "_", "")
                        _newrft.Sort = _newrft.FileNameWEX
                        _newrft.Extension = file.Extension
                        If file.FullName.EndsWith(".rdlc") Then

                            Dim dst As New ReportDataInformation(file.FullName)

                            For Each rp As XMLReportParameterInfo In dst.Parameters
                                Select Case rp.Name.ToLower
                                    Case "allowedgewerkids"
                                        _newrft.AllowedGewerkIds = rp.DefaultValue
                                    Case "defaultrange"
                                        _newrft.DefaultRange = rp.DefaultValue
                                    Case "allowedranges"
                                        _newrft.AllwedRanges = rp.DefaultValue
                                    Case "sourcefiltertable"
                                        _newrft.SourceFilterTable = rp.DefaultValue
                                    Case "sourcefilterfield"
                                        _newrft.SourceFilterField = rp.DefaultValue
                                End Select
                            Next


                        End If
                        Rows.Add(_newrft.Row)
                    Next
                End If
            End If

            AcceptChanges()

        End Sub

    End Class
    ''' <summary>
    ''' Wraps a DataRow created by the table's NewRow. Setting properties does not add the row, so
    ''' the caller must pass Row to Rows.Add.
    ''' </summary>
    Public Class ReportFileTableRow
        ''' <summary>
        ''' The wrapped row; every property reads and writes it directly by column name.
        ''' </summary>
        Private m_Row As DataRow
        Public Sub New(dr As DataRow)
            m_Row = dr
        End Sub
        Public ReadOnly Property Row As DataRow
            Get
                Return m_Row
            End Get
        End Property
        Public Property Sort As String
            Get
                Return m_Row("Sort").ToString
            End Get
            Set(value As String)
                m_Row("Sort") = value
            End Set
        End Property
        Public Property FullFileName As String
            Get
                Return m_Row("FullFileName").ToString
            End Get
            Set(value As String)
                m_Row("FullFileName") = value
            End Set
        End Property

        Public Property FileName As String
            Get
                Return m_Row("FileName").ToString
            End Get
            Set(value As String)
                m_Row("FileName") = value
            End Set
        End Property
        Public Property FileNameWEX As String
            Get
                Return m_Row("FileNameWEX").ToString
            End Get
            Set(value As String)
                m_Row("FileNameWEX") = value
            End Set
        End Property
        Public Property Extension As String
            Get
                Return m_Row("Extension")
            End Get
            Set(value As String)
                m_Row("Extension") = value
            End Set
        End Property
        Public Property AllowedGewerkIds As String
            Get
                Return m_Row("AllowedGewerkIds").ToString
            End Get
            Set(value As String)
                m_Row("AllowedGewerkIds") = value
            End Set
        End Property
        Public Property DefaultRange As String
            Get
                Return m_Row("DefaultRange").ToString
            End Get
            Set(value As String)
                m_Row("DefaultRange") = value
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes the "AllowedRanges" column despite the property's spelling.
        ''' </summary>
        Public Property AllwedRanges As String
            Get
                Return m_Row("AllowedRanges").ToString
            End Get
            Set(value As String)
                m_Row("AllowedRanges") = value
            End Set
        End Property
        Public Property SourceFilterTable As String
            Get
                Return m_Row("SourceFilterTable").ToString
            End Get
            Set(value As String)
                m_Row("SourceFilterTable") = value
            End Set
        End Property
        Public Property SourceFilterField As String
            Get
                Return m_Row("SourceFilterField").ToString
            End Get
            Set(value As String)
                m_Row("SourceFilterField") = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Holds the name and the command text of one data set read from a report definition.
    ''' </summary>
    Public Class ReportDataSet
        Public Query As String
        Public DataSetName As String

        Public Sub New(Name As String, SQL As String)
            Query = SQL
            DataSetName = Name
        End Sub
    End Class

    ''' <summary>
    ''' Holds one report parameter's name and its default value, which is an empty string when the
    ''' definition gives none.
    ''' </summary>
    Public Class XMLReportParameterInfo
        Public Name As String
        Public DefaultValue As String

        Public Sub New(Name As String, DefaultValue As String)
            Me.Name = Name
            Me.DefaultValue = DefaultValue
        End Sub
    End Class

End Namespace
