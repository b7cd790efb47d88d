' Two handlers post-process report data before rendering. Each one checks the report name, copies
' e.Data into e.UpdatedData, changes only that copy and then calls AcceptChanges. Auftrag decrypts
' five text columns of each row. Baudoku adds and fills columns with a header image, a project
' name, a location, a QR code and plan images, appends one extra row per found photo document of
' each defect uid, and finally adds an Ersteller column.
Imports TORTERIO.QRCode
Imports TORTERIO.XMLStructure
Namespace Report
''' <summary>
''' Klasse zum Updaten des Berichts-Datasets erstellt
''' </summary>
''' <remarks></remarks>
Public Class UpdateReportDataSet
    ''' <summary>
    ''' The report name is lower-cased and must equal buchungsaufstellung exactly. Any other report
    ''' leaves e.UpdatedData untouched.
    ''' </summary>
    Public Shared Sub Auftrag(sender As Object, e As DRARALIO.UpdateReportDataSetEventArgs)
        If e.ReportName.ToLower = "buchungsaufstellung" Then
        ' The 32 derived bytes, Base64-encoded, form the AES key string. Decryption only yields
        ' readable text if the stored values were encrypted with a key derived the same way.
        Dim salt() As Byte = Crypto.PasswordDeriveBytes.DeriveBytes(32, "<password>", "<salt>")
        Dim key As String = Convert.ToBase64String(salt)
        ' Decrypting the copy keeps e.Data unchanged. The key is derived again on every call.
        e.UpdatedData = e.Data.Copy
            For Each r As DataRow In e.UpdatedData.Rows
                r("projekt") = Crypto.AESCrypto.Decrypt(r("projekt"), key)
                r("proj_beschr") = Crypto.AESCrypto.Decrypt(r("proj_beschr"), key)
                r("Teilprodukt") = Crypto.AESCrypto.Decrypt(r("Teilprodukt"), key)
                r("Auftragstyp") = Crypto.AESCrypto.Decrypt(r("Auftragstyp"), key)
                r("Beschreibung") = Crypto.AESCrypto.Decrypt(r("Beschreibung"), key)

            Next

            ' Marks the decrypted values as original, so the table reports no pending row
            ' modifications.
            e.UpdatedData.AcceptChanges()


        End If

    End Sub
    ''' <summary>
    ''' The Like pattern with wildcards matches any lower-cased name containing mitteilungsbericht,
    ''' for example "baudoku_mitteilungsbericht_a4".
    ''' </summary>
    Public Shared Sub Baudoku(sender As Object, e As DRARALIO.UpdateReportDataSetEventArgs)
        'reportParam hier casten
        If e.ReportName.ToLower Like "*mitteilungsbericht*" Then
            ' The Settings on this parameter object supply the depth, CAD sizes and image sizes
            ' used for every plan image below.
            Dim params As BLL.Baudoku.BaudokuReportParam = e.Param
            e.UpdatedData = e.Data.Copy
            ' If UpdatedData is Nothing, the comparison yields Nothing and counts as False. An
            ' empty table likewise skips all enrichment, including the Ersteller column.
            If e.UpdatedData?.Rows.Count > 0 Then
                Dim updaterows As New List(Of DataRow)
                'Image 1 (Bild aus Projektübersicht) hinzufügen
                Dim compImg As Byte() = Nothing
                Dim sql As String = ""
                ' The overview document is looked up only for the LIEGID of the first row, and the
                ' resulting image is put on every row.
                sql &= "Select isnull(docid,0) from T_DOC_EXT" & vbNewLine
                sql &= "where CategoryID = 5 And wid = 15" & vbNewLine
                sql &= "And Schlagwoerter Like '%Projektuebersicht%'" & vbNewLine
                sql &= "and rkv_id = @ligid" & vbNewLine
                Dim docid As Object = e.Ds.GetValue(sql, e.Ds.GetNewParameter("@ligid", e.UpdatedData.Rows(0).Item("LIEGID").ToString))
                ' A DBNull or 0 docid means no document exists, so compImg stays Nothing.
                If IsDBNull(docid) OrElse docid = 0 Then
                    docid = 0
                End If
                If docid <> 0 Then compImg = FMBauDoku.GetDocumentImageCorrected(e.Ds, docid, Nothing)
                Dim projIdstandortNameDict As New Dictionary(Of Integer, String)
                Dim planOverviewDict As New Dictionary(Of Guid, Tuple(Of Guid, ViewInfo, Byte()))
                ' Columns are added only when missing, because adding a name that already exists
                ' makes DataColumnCollection throw.
                If Not e.UpdatedData.Columns.Contains("Plan_Name") Then e.UpdatedData.Columns.Add("Plan_Name", GetType(String))
                If Not e.UpdatedData.Columns.Contains("Standort_Name") Then e.UpdatedData.Columns.Add("Standort_Name", GetType(String))
                If Not e.UpdatedData.Columns.Contains("PinUrlQR") Then e.UpdatedData.Columns.Add("PinUrlQR", GetType(Byte()))
                If Not e.UpdatedData.Columns.Contains("MangelNr") Then e.UpdatedData.Columns.Add("MangelNr", GetType(String))
                If Not e.UpdatedData.Columns.Contains("PinUrl") Then e.UpdatedData.Columns.Add("PinUrl", GetType(String))


                Dim musterdatenSql As String = ""
                ' Matches documents whose RKVID ends in a defect uid, taking the last 36
                ' characters. A null LaufzeitBis is replaced by tomorrow, so such documents always
                ' pass the date filter.
                musterdatenSql &= "Select doc.id, doc.crdat, right(doc.RKVID,36) Mangel_Uid from ixDoc doc" & vbNewLine
                musterdatenSql &= "inner join T_DOC_EXT ext on ext.DocID = doc.ID" & vbNewLine
                musterdatenSql &= "where right(doc.RKVID,36) in (select PNR from dbo.spSplitString(@mangel_uids, ';')) and isnull(LaufzeitBis,DATEADD(DAY, 1, GETDATE())) > GETDATE()" & vbNewLine
                ' The distinct uids are joined with ';' and split again in SQL by spSplitString.
                ' With no uids, DBNull is sent instead.
                Dim mangelUids As New HashSet(Of String)
                For Each uidRow In e.UpdatedData.Rows
                    If Not mangelUids.Contains(uidRow("MANGEL_UID").ToString) Then mangelUids.Add(uidRow("MANGEL_UID").ToString)
                Next
                Dim musterdatenTable As DataTable = e.Ds.RunQuery(musterdatenSql, e.Ds.GetNewParameter("@mangel_uids", If(mangelUids.Count > 0, CObj(String.Join(";", mangelUids)), DBNull.Value)))
                ' Groups the found documents by Mangel_Uid, so each defect's photos can be fetched
                ' by key inside the row loop.
                Dim musterdaten As New Dictionary(Of String, List(Of DataRow))
                If musterdatenTable?.Rows.Count > 0 Then
                    For Each docRow In musterdatenTable.Rows
                        Dim mangelUid As String = docRow("Mangel_Uid").ToString
                        If Not musterdaten.ContainsKey(mangelUid) Then musterdaten.Add(mangelUid, New List(Of DataRow))
                        musterdaten(mangelUid).Add(docRow)
                    Next
                End If
                ' Layer tables are cached per plan id, so each plan's layers are queried only
                ' once.
                Dim cachedPlanLayerTables As New Dictionary(Of Guid, DataTable)

                For Each row As DataRow In e.UpdatedData.Rows
                    'Image 1 (Bild aus Projektübersicht) hinzufügen, sodass es bei jedem Pin dargestellt wird
                    row("HeaderBild") = compImg

                    If Not IsDBNull(row("PROJECT_ID")) Then
                        Dim ProjektID = row("PROJECT_ID")

                        ' The project's full name is fetched once per PROJECT_ID and reused for
                        ' later rows with the same id.
                        If projIdstandortNameDict.ContainsKey(ProjektID) = False Then
                            projIdstandortNameDict.Add(ProjektID, FMWebPlan.GetProjectWithName(e.Ds, ProjektID, False)("Fullname").ToString)

                        End If
                        row("Plan_Name") = projIdstandortNameDict(ProjektID)
                    End If

                    'Standort hinzufügen
                    If Not IsDBNull(row("RKV_ID")) Then
                        ' The location is looked up for every row, without caching.
                        row("Standort_Name") = FMWebLayer.GetStandortForRaumID(e.Ds, row("RKV_ID"))
                    End If

                    ' A QR code is built only for a non-empty PinUrl. It is rendered at size 220,
                    ' cloned as a 1-bit indexed bitmap and stored as BMP bytes in PinUrlQR.
                    If Not IsDBNull(row("PinUrl")) AndAlso row("PinUrl").ToString <> String.Empty Then
                        Using QrCodeImg As Bitmap = QRCode.QRCode.GetQRCode(row("PinUrl").ToString, 220, QRCode.QRCode.BorderSize.None),
                                QrCodeImgBw As Bitmap = QrCodeImg.Clone(New Rectangle(0, 0, QrCodeImg.Width, QrCodeImg.Height), System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
                            QrCodeImg.Dispose()
                            Using ms As New IO.MemoryStream
                                QrCodeImgBw.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)

                                Dim buffer(CInt(ms.Length)) As Byte
                                ' Save leaves the stream positioned at its end, so it is rewound
                                ' before reading.
                                ms.Position = 0
                                ms.Read(buffer, 0, buffer.Length)
                                ms.Dispose()
                                row("PinUrlQR") = buffer
                                QrCodeImgBw.Dispose()
                            End Using
                        End Using

                    End If

                    'Bei Planebene aktuellen Planausschnitt holen und als Overview zur Array hinzufügen
                    If Not IsDBNull(row("PLAN_ID")) Then
                        Dim planId As Guid = row("PLAN_ID")
                        Dim mpt As New TORTERIOGeometrics.TORTERIOPoint(CDbl(row("X")), CDbl(row("Y")))
                        ' Per plan, the following are computed once: the first layer row's
                        ' layer_id, the view info and the large overview image (Item2, built with
                        ' the final flag True). If the plan has no layer rows, no entry is made
                        ' and the row gets no plan images.
                        If planOverviewDict.ContainsKey(planId) = False Then
                            If cachedPlanLayerTables.ContainsKey(planId) = False Then
                                cachedPlanLayerTables.Add(planId, FMWebPlan.SelectWebPlanLayerByPlanId(e.Ds, planId))
                            End If
                            Dim planLayerTable As DataTable = cachedPlanLayerTables(planId)
                            If planLayerTable?.Rows.Count > 0 Then
                                Dim belLayer As Guid = planLayerTable.Rows(0)("layer_id")
                                Dim viewinfo As ViewInfo = FMWebPlan.GetViewInfo(e.Ds, planId)
                                Dim planImagePart As Tuple(Of Byte(), Byte()) = FMWebPlan.GetPlanOverview(e.Ds, planId, Nothing, params.Settings.PlanOverviewDepth, mpt, params.Settings.PlanOverviewCadWidth, params.Settings.PlanOverviewCadHeight, params.Settings.PlanOverviewImgWidth, params.Settings.PlanOverviewImgHeight, belLayer, viewinfo, Nothing, True)
                                planOverviewDict.Add(planId, New Tuple(Of Guid, ViewInfo, Byte())(belLayer, viewinfo, planImagePart.Item2))
                            End If
                        End If

                        ' For every row on a cached plan, a snippet around its X/Y point is
                        ' rendered. A small overview is also derived from the cached large image
                        ' with the flag False.
                        If planOverviewDict.ContainsKey(planId) Then
                            Dim belLayerId As Guid = planOverviewDict(planId).Item1
                            Dim viewInf As ViewInfo = planOverviewDict(planId).Item2
                            Dim planImgBig As Byte() = planOverviewDict(planId).Item3
                            Dim planImg As Byte() = FMWebPlan.GetPlanImageFromPoint(e.Ds, planId, Nothing, mpt, params.Settings.PlanSnipCadWidth, params.Settings.PlanSnipCadHeight, params.Settings.PlanSnipImgWidth, params.Settings.PlanSnipImgHeight, params.Settings.DrawIconMarker, belLayerId, viewInf)
                            Dim planImagePart As Tuple(Of Byte(), Byte()) = FMWebPlan.GetPlanOverview(e.Ds, planId, Nothing, params.Settings.PlanOverviewDepth, mpt, params.Settings.PlanOverviewCadWidth, params.Settings.PlanOverviewCadHeight, params.Settings.PlanOverviewImgWidth, params.Settings.PlanOverviewImgHeight, belLayerId, viewInf, planImgBig, False)
                            row("UebersichtBildGross") = planImg
                            row("UebersichtBildKlein") = planImagePart.Item1
                        End If

                    End If

                    ' Counts this defect's photos so that BildLR alternates between 1 and 2. The
                    ' first photo gets 1, the second 2 and the third 3 Mod 2 = 1, so 1 again.
                    Dim BildLRz As Integer = 0
                    If musterdaten.ContainsKey(row("MANGEL_UID").ToString) Then
                        For Each mrow As DataRow In musterdaten(row("MANGEL_UID").ToString)
                            BildLRz += 1
                            ' New rows are only collected here and added after the loop, because
                            ' adding rows to the table while iterating its Rows would break the
                            ' enumeration.
                            Dim newrow As DataRow = e.UpdatedData.NewRow
                            newrow("mangel_uid") = row("mangel_uid")
                            newrow("MangelNr") = row("MangelNr")
                            newrow("bild1") = FMBauDoku.GetDocumentImageCorrected(e.Ds, mrow("id"), New Size(0, 1000))
                            ' The photo's creation date, formatted as yyyy.MM.dd HH:mm, serves as
                            ' its caption.
                            newrow("bild1Name") = CDate(mrow("CRDAT")).ToString("yyyy.MM.dd HH:mm")
                            newrow("BildLR") = If(BildLRz Mod 2 = 0, 2, 1)
                            updaterows.Add(newrow)
                        Next
                    End If
                Next
                For Each row In updaterows
                    e.UpdatedData.Rows.Add(row)
                Next

                'Ersteller als neue Variable anlegen
                Dim newColumn As New DataColumn(
                 ) With {
                 .DataType = Type.GetType("System.String"),
                 .DefaultValue = e.Param.ErstellerName,
                 .Unique = False,
                 .ColumnName = "Ersteller"
                }
                ' Added after the photo rows exist, so every row, including the appended ones,
                ' receives the creator name as its default value.
                e.UpdatedData.Columns.Add(newColumn)
            End If

            ' Commits the added columns, the filled values and the appended rows as unchanged
            ' data.
            e.UpdatedData.AcceptChanges()

        End If

    End Sub
End Class
End Namespace
