' Reads report definition files and template folders into plain objects and a DataTable that
' describe which reports can be chosen and how they are set up. ReportFileTable scans a folder for
' files that start with a prefix. For each .rdlc file it builds a ReportDataInformation, which
' loads the file's XML into ReportDataSet and XMLReportParameterInfo lists. It then copies the
' default values of certain named parameters into the row through the ReportFileTableRow wrapper.
' ReportFileTableRow reads and writes the table's columns by name, so its column names must match
' the ones ReportFileTable adds.
Imports System.IO
Imports System.Xml

Namespace DRARALIO
Public Class ReportDataInformation

    Public DataSources As New List(Of ReportDataSet)

    Public Parameters As New List(Of XMLReportParameterInfo)

    ''' <summary>
    ''' If the file does not exist, both lists stay empty. Any exception while parsing ends the
    ''' constructor quietly, so the lists keep whatever entries were added before the failure.
    ''' </summary>
    Sub New(ReportPath As String)
        If File.Exists(ReportPath) Then
            Dim xml = New XmlDocument()
            Try
                xml.LoadXml(File.ReadAllText(ReportPath))
                ' The XmlNode indexer returns the first child element with that name, or Nothing;
                ' a file without a Report root therefore fails on the next line, and the catch
                ' leaves both lists empty.
                Dim report = xml("Report")
                Dim reportDataSources = report("DataSources")
                Dim dataSets = report("DataSets")
                Dim reportParameter = report("ReportParameters")

                If dataSets IsNot Nothing Then
                    For Each dataSet As XmlNode In dataSets.ChildNodes
                        ' Each child of DataSets needs a Name attribute and a Query/CommandText
                        ' element; if one is missing, the exception ends this loop and the
                        ' parameter pass is skipped.
                        Dim ds = New ReportDataSet(dataSet.Attributes("Name").Value, dataSet("Query")("CommandText").InnerText)
                        Me.DataSources.Add(ds)
                    Next
                End If

                If reportParameter IsNot Nothing AndAlso reportParameter.ChildNodes.Count > 0 Then
                    For Each parmetr As XmlNode In reportParameter.ChildNodes
                        Dim name As String = parmetr.Attributes("Name").Value
                        ' Parameters without a DefaultValue element keep an empty string, and if
                        ' there are several DefaultValue elements, the last one wins.
                        Dim defaultValue As String = ""
                        If parmetr.HasChildNodes Then
                            For Each item As XmlNode In parmetr.ChildNodes
                                If item.Name = "DefaultValue" Then
                                    If item.HasChildNodes Then
                                        ' InnerText of the first child joins all nested text, so
                                        ' <DefaultValue><Values><Value>1</Value><Value>2</Value></Values></DefaultValue>
                                        ' gives "12".
                                        defaultValue = item.FirstChild.InnerText
                                    End If
                                End If
                            Next
                        End If
                        Dim para = New XMLReportParameterInfo(name, defaultValue)
                        Me.Parameters.Add(para)
                    Next
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
Public Class ReportFileTable
    Inherits DataTable

    ''' <summary>
    ''' Builds a table whose first row is always a placeholder, followed by one row per matching
    ''' file, or by nothing more if the folder is missing.
    ''' </summary>
    Public Sub New(ReportPath As String, Prefix As String)
        MyBase.New()
        Me.TableName = "ReportFileTable"
        Me.Columns.Add("Sort", GetType(String))
        Me.Columns.Add("FullFileName", GetType(String))
        Me.Columns.Add("FileName", GetType(String))
        Me.Columns.Add("FileNameWEX", GetType(String))
        Me.Columns.Add("Extension", GetType(String))
        Me.Columns.Add("AllowedGewerkIds", GetType(String))
        Me.Columns.Add("DefaultRange", GetType(String))
        Me.Columns.Add("AllowedRanges", GetType(String))
        Me.Columns.Add("SourceFilterTable", GetType(String))
        Me.Columns.Add("SourceFilterField", GetType(String))

        ' NewRow creates a row with this table's schema; it only joins the table when Rows.Add is
        ' called.
        Dim row As New ReportFileTableRow(NewRow)
        row.FileNameWEX = "Bitte wählen..."
        row.Sort = "____A"
        Rows.Add(row.Row)


        If Directory.Exists(ReportPath) Then
            Dim di = New DirectoryInfo(ReportPath)
            ' The "_*.rdl*" pattern matches .rdl, .rdlc and .rdlx files; rows are added in this
            ' order: report files, then .dotx, then .xltx, with no sorting here.
            Dim Files = di.GetFiles(Prefix & "_*.rdl*")
            Dim dotx = di.GetFiles(Prefix & "_*.dotx")
            Dim xltx = di.GetFiles(Prefix & "_*.xltx")
            Dim alllist = New List(Of FileInfo)

            If Files.Length > 0 Then
                alllist.AddRange(Files)
            End If
            If dotx.Length > 0 Then
                alllist.AddRange(dotx)
            End If
            If xltx.Length > 0 Then
                alllist.AddRange(xltx)
            End If

            If alllist.Count > 0 Then
                For f As Integer = 0 To alllist.Count - 1
                    Dim nRow As New ReportFileTableRow(NewRow)
                    nRow.FullFileName = alllist(f).FullName
                    nRow.FileName = alllist(f).Name
                    ' Replace removes every occurrence of the prefix plus underscore, not just the
                    ' first one: with Prefix "ABC", "ABC_Invoice.rdlc" gives "Invoice" and
                    ' "ABC_X_ABC_Y.dotx" gives "X_Y".
                    nRow.FileNameWEX = Path.GetFileNameWithoutExtension(alllist(f).Name).Replace(Prefix & "_", "")

                    nRow.Sort = nRow.FileNameWEX
                    nRow.Extension = alllist(f).Extension
                    ' EndsWith here is case-sensitive, so ".RDLC" files and all other extensions
                    ' get only the file columns, and their parameter columns stay DBNull.
                    If alllist(f).FullName.EndsWith(".rdlc") Then
                        Dim rod = New ReportDataInformation(alllist(f).FullName)
                        For Each parameter As XMLReportParameterInfo In rod.Parameters
                            ' Names are compared in lower case; parameters not listed here are
                            ' ignored, and a matched parameter without a default writes an empty
                            ' string.
                            Select Case parameter.Name.ToLower
                                Case "allowedgewerkids"
                                    nRow.AllowedGewerkIds = parameter.DefaultValue
                                Case "defaultrange"
                                    nRow.DefaultRange = parameter.DefaultValue
                                Case "allowedranges"
                                    nRow.AllwedRanges = parameter.DefaultValue
                                Case "sourcefiltertable"
                                    nRow.SourceFilterTable = parameter.DefaultValue
                                Case "sourcefilterfield"
                                    nRow.SourceFilterField = parameter.DefaultValue
                            End Select
                        Next
                    End If


                    Rows.Add(nRow.Row)

                Next


            End If
        End If
        ' Marks every added row as Unchanged, so the table starts with no pending changes.
        AcceptChanges()
    End Sub


End Class

''' <summary>
''' Typed access to one row of ReportFileTable; it holds the DataRow by reference, so setters change
''' that row directly.
''' </summary>
Public Class ReportFileTableRow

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
            ' ToString turns DBNull into an empty string, so unset columns read as "".
            Return m_Row.Item("Sort").ToString()
        End Get
        Set
            m_Row.Item("Sort") = Value
        End Set
    End Property
    Public Property FullFileName As String
        Get
            Return m_Row.Item("FullFileName").ToString()
        End Get
        Set
            m_Row.Item("FullFileName") = Value
        End Set
    End Property
    Public Property FileName As String
        Get
            Return m_Row.Item("FileName").ToString()
        End Get
        Set
            m_Row.Item("FileName") = Value
        End Set
    End Property
    Public Property FileNameWEX As String
        Get
            Return m_Row.Item("FileNameWEX").ToString()
        End Get
        Set
            m_Row.Item("FileNameWEX") = Value
        End Set
    End Property
    Public Property Extension As String
        Get
            Return m_Row.Item("Extension")
        End Get
        Set
            m_Row.Item("Extension") = Value
        End Set
    End Property
    Public Property AllowedGewerkIds As String
        Get
            Return m_Row.Item("AllowedGewerkIds").ToString()
        End Get
        Set
            m_Row.Item("AllowedGewerkIds") = Value
        End Set
    End Property
    Public Property DefaultRange As String
        Get
            Return m_Row.Item("DefaultRange").ToString()
        End Get
        Set
            m_Row.Item("DefaultRange") = Value
        End Set
    End Property
    Public Property AllwedRanges As String
        Get
            Return m_Row.Item("AllowedRanges").ToString()
        End Get
        Set
            m_Row.Item("AllowedRanges") = Value
        End Set
    End Property
    Public Property SourceFilterTable As String
        Get
            Return m_Row.Item("SourceFilterTable").ToString()
        End Get
        Set
            m_Row.Item("SourceFilterTable") = Value
        End Set
    End Property
    Public Property SourceFilterField As String
        Get
            Return m_Row.Item("SourceFilterField").ToString()
        End Get
        Set
            m_Row.Item("SourceFilterField") = Value
        End Set
    End Property
End Class


''' <summary>
''' The name of a DataSet element and the text of its Query/CommandText, as read by
''' ReportDataInformation.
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
''' The name of a report parameter and the text of its DefaultValue, or an empty string if it has
''' none.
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
