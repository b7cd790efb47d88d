' Turns a report request into rendered bytes and a stored document id, and decides the file
' extension for a request. RunReport first initializes localization for the parameter's language,
' then branches on param.ReportType. RDLC templates are rendered through a LocalReport, with
' parameters matched by name and each DataTable registered as a data source. UniverseWord fills a
' Word template into memory, while Word goes through the Excel writer into a temporary file. For
' these handled types the param is saved to the document depot and the returned id stored on it.
' Any other type returns the param without bytes or a save.
Imports Microsoft.Reporting.WinForms
Imports TORTERIO.XMLStructure
Imports Microsoft.Reporting
Namespace WebReports

    Public Class Reports
        Public Const BundlePath = "~/Reports"

        ''' <summary>
        ''' Example: Excel with an RDLC report type gives ".xls", and Excel with any other type
        ''' gives ".xlsx". Word follows the same split between ".doc" and ".docx".
        ''' </summary>
        Public Shared Function GetReportExtension(ByVal param As BaseReportParam) As String

            Dim result = ".pdf"
            Select Case param.ReportFormat
                Case ReportFormats.PDF
                    result = ".pdf"
                Case ReportFormats.Excel

                    ' Reading ReportType recomputes it from TemplateName or ReportPath each time.
                    If param.ReportType = DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.RDLC Then
                        result = ".xls"
                    Else
                        result = ".xlsx"
                    End If

                Case ReportFormats.Word
                    If param.ReportType = DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.RDLC Then
                        result = ".doc"
                    Else
                        result = ".docx"
                    End If
                Case ReportFormats.Image
                    result = ".jpg"

            End Select

            Return result
        End Function
        ''' <summary>
        ''' Führt einen WebReport aus
        ''' </summary>
        Public Shared Function RunReport(ByVal ds As TORTERIODataSource, ByRef param As BaseReportParam, data As DataSet) As BaseReportParam
            ' Stays True for every handled report type; only the Case Else branch clears it, which
            ' skips the depot save.
            Dim flSave = True
            Localization.TORTERIOResourceManager.Initialize(ds, param.Language, "de-AT")
            Select Case param.ReportType
                Case DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.RDLC
                    Dim report As New LocalReport()

                    ' This is ReportPath combined with TemplateName, so both must be set for RDLC
                    ' reports.
                    report.ReportPath = param.FullReportPath()
                    report.EnableExternalImages = True
                    report.DataSources.Clear()

                    Dim warnings() As Warning = Nothing
                    Dim streamIds() As String = Nothing
                    Dim mimeType As String = Nothing
                    Dim encoding As String = Nothing

                    Dim rParams As ReportParameterInfoCollection = report.GetParameters()

                    For Each rparam As Microsoft.Reporting.WinForms.ReportParameterInfo In rParams

                        ' Names are compared case-insensitively, and List.Find returns the first
                        ' match if a name occurs twice.
                        Dim selectParam = param.ReportParameters.Find(Function(selectParam1) selectParam1.Name.ToLower() = rparam.Name.ToLower())
                        If selectParam IsNot Nothing Then
                            report.SetParameters(New ReportParameter(rparam.Name, selectParam.Value))
                        Else
                            ' A non-nullable parameter with no current value and no supplied value
                            ' is set to an empty string. Any other unmatched parameter keeps its
                            ' default from the report.
                            If Not rparam.Nullable AndAlso rparam.Values.Count = 0 Then
                                report.SetParameters(New ReportParameter(rparam.Name, ""))
                            End If
                        End If
                    Next

                    ' Each table's name is used as the data source name, so it must match the
                    ' dataset name in the RDLC definition.
                    For Each dataSet As DataTable In data.Tables
                        report.DataSources.Add(New ReportDataSource(dataSet.TableName, dataSet))
                    Next
                    ' The enum name ("PDF", "Excel", "Word", "Image") is passed as the render
                    ' format string.
                    param.SetBytes(report.Render(param.ReportFormat.ToString(), Nothing, mimeType, encoding, param.Extension, streamIds, warnings))
                Case DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.Word, DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.UniverseWord

                    ' UniverseHelper für Überschriften aufrufen
                    UniversHelper.GetColumnDisplayNames(ds, data)

                    ' UniverseWord renders the table named WordTableName into a memory stream.
                    ' Plain Word takes the Excel path below.
                    If param.ReportType = DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.UniverseWord Then
                        Using wordStream As New IO.MemoryStream
                            Report.Word.NewWordFromTemplate(ds, param.FullTemplatePath(), wordStream, data.Tables(param.WordTableName))
                            param.SetBytes(wordStream.ToArray())
                        End Using
                    Else
                        ' Without a caller-supplied config, an ExcelReportConfig named after
                        ' ReportName is created.
                        If param.UniverseReportConfig Is Nothing Then
                            param.UniverseReportConfig = New Report.ExcelReportConfig(param.ReportName)
                        End If
                        ' Example: at millisecond 457 with TemplateName "x.xlsx" this gives
                        ' "457_x.xlsx", which is written under the system temp folder.
                        param.UniverseReportConfig.ReportName = Date.Now.Millisecond & "_" & param.TemplateName
                        param.UniverseReportConfig.TemplatePath = param.FullTemplatePath
                        param.UniverseReportConfig.OutPutPath = IO.Path.Combine(IO.Path.GetTempPath(), param.UniverseReportConfig.ReportName)
                        UniversHelper.RemoveTabColumnsFromTable(data, Nothing, Nothing)
                        ' UniverseReportConfig must be an ExcelReportConfig here, otherwise CType
                        ' throws InvalidCastException.
                        Report.Excel.WriteExcel(ds, data, CType(param.UniverseReportConfig, Report.ExcelReportConfig), True)
                        ' If no file was written, Bytes keeps its previous value, yet flSave is
                        ' still True, so the save below still runs.
                        If IO.File.Exists(param.UniverseReportConfig.OutPutPath) Then

                            param.SetBytes(IO.File.ReadAllBytes(param.UniverseReportConfig.OutPutPath))

                        End If

                    End If


                Case Else
                    flSave = False
            End Select
            If flSave Then
                ' Saves the whole param, including Bytes, and stores the returned id.
                param.SetDocId(FMWebLayer.SaveToDocumentDepot(ds, param))
            End If

            Return param
        End Function

    End Class
End Namespace
