' Produces a finished report file as bytes on a BaseReportParam and can optionally save it to the
' document depot. RunReport picks a path by report type. For RDLC it builds a LocalReport, fills
' its declared parameters and binds the supplied tables. For non-legacy reports it also runs each
' dataset query from the report file, with placeholders replaced, passes each result through
' UpdateReportDataSet, and then renders. The Universe types write Word output from a template into
' memory, or Excel output through a temporary file. GetReportExtension maps the format and report
' type to the matching file extension.
Imports System.Data.Common
Imports System.IO
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.BLL.DRARALIO.UpdateReportDataSetEventArgs
Imports TORTERIO.BLL.Report.UpdateReportDataSet
Imports Microsoft.Reporting.WinForms

Imports TORTERIO.BLL.Localization

Namespace Report
    Public Class Reports
        ''' <summary>
        ''' UpdateReportDataSet lowercases both these values and param.Prefix before comparing, so
        ''' letter case in a prefix never affects matching.
        ''' </summary>
        Public Class ReportPrefix
            Public Const AFB As String = "AFB"
            Public Const ABFALL As String = "ABFALL"
            Public Const ABFALLDirekt As String = "ABFALLDirekt"
            Public Const ALARM As String = "ALARM"
            Public Const ATV As String = "ATV"
            Public Const AUFTRAG As String = "AUFTRAG"
            Public Const BAUDOKU As String = "BAUDOKU"
            Public Const BELEG As String = "BELEG"
            Public Const BEZUG As String = "BEZUG"
            Public Const BFD As String = "BFD"
            Public Const BGH As String = "BGH"
            Public Const BRAND As String = "BRAND"
            Public Const BRANDB As String = "BRANDB"
            Public Const BRANDDirekt As String = "BRANDDirekt"
            Public Const BRANDRUNDGANG As String = "BRANDRUNDGANG"
            Public Const BU As String = "BU"
            Public Const BUDirekt As String = "BUDirekt"
            Public Const DokManagement As String = "DokManagement"
            Public Const DokManagementDirekt As String = "DokManagementDirekt"
            Public Const DOX As String = "DOX"
            Public Const DOX_APP_ALLG As String = "DOX-APP-ALLG"
            Public Const DOX_APP_BEST As String = "DOX-APP-BEST"
            Public Const DOX_APP_BESTDirekt As String = "DOX-APP-BESTDirekt"
            Public Const DOX_APP_CAM As String = "DOX-APP-CAM"
            Public Const DOX_APP_HW As String = "DOX-APP-HW"
            Public Const DOX_APP_IGP As String = "DOX-APP-IGP"
            Public Const DOX_APP_IM_WI As String = "DOX-APP-IM_WI"
            Public Const DOX_APP_INV As String = "DOX-APP-INV"
            Public Const DOX_APP_ITDOC As String = "DOX-APP-ITDOC"
            Public Const DOX_APP_ITDOCAN As String = "DOX-APP-ITDOCAN"
            Public Const DOX_APP_OD As String = "DOX-APP-OD"
            Public Const DOX_APP_RKVI As String = "DOX-APP-RKVI"
            Public Const DOX_APP_WI As String = "DOX-APP-WI"
            Public Const DOX_APP_WI_IM_MGD As String = "DOX-APP-WI_IM_MGD"
            Public Const DOX_APP_WI_MGD As String = "DOX-APP-WI_MGD"
            Public Const ENERGIE As String = "ENERGIE"
            Public Const ENERGIEDirekt As String = "ENERGIEDirekt"
            Public Const ENERGIEEXTERN As String = "ENERGIEEXTERN"
            Public Const ENERGIEFLAECHEN As String = "ENERGIEFLAECHEN"
            Public Const EVMDirekt As String = "EVMDirekt"
            Public Const FIRMA As String = "FIRMA"
            Public Const FIRMADirekt As String = "FIRMADirekt"
            Public Const FM As String = "FM"
            Public Const GENEX As String = "GENEX"
            Public Const IMOREP As String = "IMOREP"
            Public Const INV As String = "INV"
            Public Const KOSTEN As String = "KOSTEN"
            Public Const KUNST As String = "KUNST"
            Public Const LIEG As String = "LIEG"
            Public Const LIEGDirekt As String = "LIEGDirekt"
            Public Const LIEGUeber As String = "LIEGUeber"
            Public Const LIEGUeberDirekt As String = "LIEGUeberDirekt"
            Public Const LIFT As String = "LIFT"
            Public Const MIETE As String = "MIETE"
            Public Const MIETEDirekt As String = "MIETEDirekt"
            Public Const OBJ As String = "OBJ"
            Public Const PERS As String = "PERS"
            Public Const PERSDIREKT As String = "PERSDIREKT"
            Public Const PM As String = "PM"
            Public Const PMDOC As String = "PMDOC"
            Public Const PME As String = "PME"
            Public Const PRO As String = "PRO"
            Public Const PRORV As String = "PRORV"
            Public Const REIN As String = "REIN"
            Public Const RV As String = "RV"
            Public Const RVDirekt As String = "RVDirekt"
            Public Const SM As String = "SM"
            Public Const SMDirekt As String = "SMDirekt"
            Public Const TUER As String = "TUER"
            Public Const UWM As String = "UWM"
        End Class

        Public Const BundlePath As String = "~/Reports"
        ''' <summary>
        ''' Any format not listed keeps the ".pdf" default. Excel and Word output get the older
        ''' ".xls"/".doc" extensions only for RDLC reports. For example, Excel with UniverseExcel
        ''' gives ".xlsx".
        ''' </summary>
        Public Shared Function GetReportExtension(ByVal param As BaseReportParam) As String
            Dim extension As String = ".pdf"
            Select Case param.ReportFormat
                Case ReportFormats.PDF
                    extension = ".pdf"
                Case ReportFormats.Excel
                    If param.ReportType = UpdateReportDataSetEventArgs.ReportTypes.RDLC Then
                        extension = ".xls"
                    Else
                        extension = ".xlsx"
                    End If
                Case ReportFormats.Word
                    If param.ReportType = UpdateReportDataSetEventArgs.ReportTypes.RDLC Then
                        extension = ".doc"
                    Else
                        extension = ".docx"
                    End If
                Case ReportFormats.Image
                    extension = ".jpg"
            End Select
            Return extension
        End Function

        ''' <summary>
        ''' The same param object is filled with the rendered bytes (and possibly a depot ID) and
        ''' returned.
        ''' </summary>
        Public Shared Function RunReport(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByRef param As BaseReportParam, ByVal data As DataSet) As BaseReportParam
            ' Only unsupported report types clear this flag, which keeps the depot save below from
            ' running when no bytes were produced.
            Dim executeFileByteArray As Boolean = True
            ' Resources are initialized before any rendering or dataset update, with
            ' param.Language and "de-AT" passed in.
            TORTERIOResourceManager.Initialize(ds, param.Language, "de-AT")

            Select Case param.ReportType

                ' The report is finally rendered using the enum name of param.ReportFormat as the
                ' LocalReport format string.
                Case UpdateReportDataSetEventArgs.ReportTypes.RDLC
                    Dim report As New LocalReport
                    report.ReportPath = param.FullReportPath
                    report.EnableExternalImages = True
                    ' Clearing first means only the tables added below are bound to the report.
                    report.DataSources.Clear()

                    Dim warns As Warning() = Nothing
                    Dim fileExtension As String() = Nothing
                    Dim encoding As String = Nothing
                    Dim fileNameExtension As String = Nothing

                    ' GetParameters returns the parameters declared in the report definition, so
                    ' the loop below sets only those; other entries in param.ReportParameters are
                    ' ignored.
                    Dim reportParameterList As ReportParameterInfoCollection = report.GetParameters()

                    ' These standard values are added before matching, so any report that declares
                    ' these names receives the creator, template, name, title and description.
                    param.AddReportParameter("crName", param.ErstellerName)
                    param.AddReportParameter("crUID", param.ErstellerID)
                    param.AddReportParameter("templateName", param.TemplateName)
                    param.AddReportParameter("reportName", param.ReportName)
                    param.AddReportParameter("title", param.Titel)
                    param.AddReportParameter("beschreibung", param.Beschreibung)

                    For Each reportParam As ReportParameterInfo In reportParameterList
                        ' Names are matched case-insensitively. If the list holds duplicates,
                        ' List.Find returns the first one.
                        Dim foundParam As WebReportParameter = param.ReportParameters.Find(Function(selectParam) reportParam.Name.ToLower = selectParam.Name.ToLower)
                        If foundParam IsNot Nothing Then
                            report.SetParameters(New ReportParameter(reportParam.Name, foundParam.Value))
                        Else
                            ' Comparing a Boolean with Nothing tests against False, and an Integer
                            ' with Nothing tests against 0. So only a non-nullable parameter with
                            ' no values gets an empty string, which gives it a value at render
                            ' time.
                            If reportParam.Nullable = Nothing Then
                                If reportParam.Values.Count = Nothing Then
                                    report.SetParameters(New ReportParameter(reportParam.Name, ""))
                                End If
                            End If
                        End If
                    Next
                    ' Each table is bound under its TableName, which must equal a dataset name in
                    ' the report definition to be used.
                    For Each dt As DataTable In data.Tables
                        Dim rd As ReportDataSource = New ReportDataSource(dt.TableName, dt)
                        report.DataSources.Add(rd)
                    Next
                    'Universe  **************************************************
                    If Not param.IsLegacy Then
                        ' Built from the same report file path, this object lists the report's
                        ' datasets, each with a name and a query.
                        Dim reportInfo As New ReportDataInformation(param.FullReportPath)
                        If reportInfo IsNot Nothing Then
                            For Each dataSource As ReportDataSet In reportInfo.DataSources
                                Dim dtRdlc As DataTable = Nothing
                                ' A dataset already bound from the supplied data is reused rather
                                ' than queried again. It still goes through UpdateReportDataSet
                                ' below.
                                If report.DataSources(dataSource.DataSetName) IsNot Nothing Then
                                    dtRdlc = report.DataSources(dataSource.DataSetName).Value
                                Else
                                    Dim query As String = dataSource.Query
                                    dtRdlc = New DataTable
                                    ' A blank query leaves an empty table, which is still updated
                                    ' and bound.
                                    If Not String.IsNullOrWhiteSpace(dataSource.Query) Then
                                        ' Placeholders are replaced as plain text. The longer
                                        ' tokens must go first: replacing "@objid" before
                                        ' "@objids_filter" and "@objids" would corrupt them.
                                        query = query.Replace("@rkvids", param.FilterSQL)
                                        query = query.Replace("@ogroup", param.OGroup)

                                        ' With ObjectIds null or empty, the ?. comparison is not
                                        ' True, so the object placeholders stay in the query text
                                        ' unchanged.
                                        If param.ObjectIds?.Length > 0 Then
                                            Dim Lieg As String
                                            Lieg = ""
                                            For Each Value In param.ObjectIds
                                                ' The first pass also adds the first 6 characters of
                                                ' the first ID plus "-000". Every ID contributes its
                                                ' first 10 characters, so each must be at least 10
                                                ' long or Substring throws. For IDs "ABCDEF-001" and
                                                ' "ABCDEF-002", this gives
                                                ' "ABCDEF-000','ABCDEF-001','ABCDEF-002','".
                                                If Lieg = String.Empty Then Lieg = Lieg + Value.Substring(0, 6).Replace("'", "''") + "-000" + "','"
                                                Lieg = Lieg + Value.Substring(0, 10).Replace("'", "''") + "','"
                                            Next
                                            ' Trimming removes the trailing quote and comma, and a
                                            ' leading quote is added. The example becomes
                                            ' "'ABCDEF-000','ABCDEF-001','ABCDEF-002'".
                                            Lieg = "'" + Lieg.TrimEnd("'").TrimEnd(",")
                                            ' Scope "Alle" inserts the whole list. Any other scope
                                            ' inserts that single value quoted, with its quotes
                                            ' doubled.
                                            query = query.Replace("@objids_filter", IIf(param.CurrentObjectScope = "Alle", Lieg, "'" & Replace(param.CurrentObjectScope, "'", "''") & "'"))
                                            query = query.Replace("@objids", Lieg)
                                            ' @objid and @liegid use only the first ID: its first
                                            ' 10 and first 6 characters respectively.
                                            query = query.Replace("@objid", "'" + param.ObjectIds(0).Substring(0, 10).Replace("'", "''") + "'")
                                            query = query.Replace("@liegid", "'" + param.ObjectIds(0).Substring(0, 6).Replace("'", "''") + "'")

                                            ' @year is replaced only for a report named Benchmark
                                            ' or one whose name contains Managementbericht,
                                            ' compared case-insensitively. Otherwise the token
                                            ' stays in the query.
                                            If param.ReportName.ToLower = "Benchmark".ToLower OrElse param.ReportName.ToLower.ToString.Contains("Managementbericht".ToLower) Then
                                                query = query.Replace("@year", "'" & Replace(param.Year, "'", "''") & "'")
                                            End If

                                        End If
                                        ' These years are fixed literals, independent of param,
                                        ' and are converted to text for the replacement.
                                        query = query.Replace("@startyear", 1980)
                                        query = query.Replace("@endyear", 2025)
                                        ' The date text format comes from FMCommon.ToX14Date, and
                                        ' the result is wrapped in single quotes.
                                        query = query.Replace("@datefrom", "'" + FMCommon.ToX14Date(param.DateFrom) + "'")
                                        query = query.Replace("@dateto", "'" + FMCommon.ToX14Date(param.DateTo) + "'")
                                        ' The log records the query text after all substitutions,
                                        ' before it runs.
                                        Trace.WriteLog(ds, param.ErstellerID, "RKV-View", String.Empty, "Report Show Ex", CStr(param.ReportType) & "_" & param.ReportName, query, True)
                                        Dim tblParams As New List(Of DbParameter)
                                        ' @title is passed as a real SQL parameter, not
                                        ' substituted. Every SQLParameters entry is turned into a
                                        ' provider parameter through ds.GetNewParameter.
                                        param.AddSqlParameter("@title", param.Titel)     'Universe Berichte um Titel abfüllen
                                        For Each item In param.SQLParameters
                                            tblParams.Add(ds.GetNewParameter(item.Key, item.Value))
                                        Next
                                        ' The query runs with a timeout value of 390, whose units
                                        ' are set by RunQueryTimeOut.
                                        dtRdlc = ds.RunQueryTimeOut(query, 390, tblParams.ToArray)
                                    End If
                                End If
                                ' A Nothing result leaves this dataset unbound.
                                If dtRdlc IsNot Nothing Then
                                    UpdateReportDataSet(ds, dtRdlc, param)
                                    ' AcceptChanges commits any row edits made by the prefix
                                    ' handler before the table is bound.
                                    dtRdlc.AcceptChanges()

                                    report.DataSources.Add(New ReportDataSource(dataSource.DataSetName, dtRdlc))
                                End If
                            Next
                        End If
                    End If
                    'Universe  **************************************************

                    param.SetBytes(report.Render(param.ReportFormat.ToString, Nothing, encoding, fileNameExtension, param.Extension, fileExtension, warns))

                ' Display names are applied to the data first and are shared by both outputs.
                Case UpdateReportDataSetEventArgs.ReportTypes.UniverseExcel, UpdateReportDataSetEventArgs.ReportTypes.UniverseWord
                    Dim wordOut = param.ReportType = UpdateReportDataSetEventArgs.ReportTypes.UniverseWord
                    UniversHelper.GetColumnDisplayNames(ds, data)
                    If wordOut Then
                        Using stream As New MemoryStream
                            ' Only the table named by param.WordTableName is written into the
                            ' template, and the output is built entirely in memory.
                            Word.NewWordFromTemplate(ds, param.FullTemplatePath, stream, data.Tables(param.WordTableName))
                            param.SetBytes(stream.ToArray)
                        End Using
                    Else
                        ' A config is created from the report name only when the caller supplied
                        ' none; an existing config is modified in place.
                        If param.UniverseReportConfig Is Nothing Then
                            param.UniverseReportConfig = New ExcelReportConfig(param.ReportName)
                        End If

                        ' The current millisecond (0–999) prefixes the name to vary the temp file
                        ' name. For example, millisecond 42 and template "T.xlsx" give
                        ' "42_T.xlsx".
                        param.UniverseReportConfig.ReportName = DateTime.Now.Millisecond & "_" & param.TemplateName
                        param.UniverseReportConfig.TemplatePath = param.FullTemplatePath
                        param.UniverseReportConfig.OutPutPath = Path.Combine(Path.GetTempPath(), param.UniverseReportConfig.ReportName)

                        UniversHelper.RemoveTabColumnsFromTable(data, Nothing, Nothing)
                        Excel.WriteExcel(ds, data, param.UniverseReportConfig, True)

                        ' If the writer produced no file, SetBytes is not called for this run.
                        If File.Exists(param.UniverseReportConfig.OutPutPath) Then
                            param.SetBytes(File.ReadAllBytes(param.UniverseReportConfig.OutPutPath))
                        End If
                    End If

                Case Else
                    ' Unsupported types produce no bytes and skip the depot.
                    executeFileByteArray = False
            End Select


            If executeFileByteArray Then
                ' The ID returned by the depot save is stored back on param through SetDocId.
                If (param.AddToDocumentDepot) Then
                    'sets the ID after saving in the Rkv-View DocumentDepot
                    param.SetDocId(FMWebLayer.SaveToDocumentDepot(ds, param))
                End If
            End If

            Return param
        End Function

        ''' <summary>
        ''' The table is wrapped in event args and handed to a handler chosen by param.Prefix, with
        ''' Nothing as sender. ByRef lets a handler's replacement table reach the caller. Nothing in
        ''' either argument skips all work.
        ''' </summary>
        Private Shared Sub UpdateReportDataSet(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByRef dt As DataTable, ByRef param As BaseReportParam)
            If dt IsNot Nothing AndAlso param IsNot Nothing Then
                Dim e = New UpdateReportDataSetEventArgs(ds, dt, param.DataSetName, param.FileNameWEX, param.Extension, param.ReportPath, param)

                ' In VB, Nothing equals String.Empty, so a missing prefix also skips dispatch.
                ' Prefixes other than AUFTRAG and BAUDOKU leave the table unchanged.
                If Not (param.Prefix = String.Empty) Then
                    Select Case param.Prefix.ToLower

                        Case ReportPrefix.AUFTRAG.ToLower
                            Auftrag(Nothing, e)

                        Case ReportPrefix.BAUDOKU.ToLower
                            Report.UpdateReportDataSet.Baudoku(Nothing, e)

                    End Select
                End If

                ' A handler signals a replacement by setting UpdatedData; Nothing keeps the
                ' original table.
                If e.UpdatedData IsNot Nothing Then
                    dt = e.UpdatedData
                End If
            End If
        End Sub
    End Class
End Namespace
