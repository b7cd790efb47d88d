' Works out one best date for each document and hands out sequential location ids for camera
' symbols, stored as RKV_ID in the QRR_360CAMS table. It also reads the active camera rows from
' that table, either a single one or all of one drawing. Placing a camera runs GetNextRkvId with a
' point, which takes a base id from the smallest matching graph object under that point and
' otherwise from the current drawing's file name. That base then goes to the data-source overload,
' which finds the highest existing id and raises its last numeric segment through IncerementRkvID.
Imports DocumentFormat.OpenXml
Imports TORTERIO.XMLStructure.XMLDocument
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure
Imports TORTERIO.BeldeTo
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports System.Globalization

Imports QRREngine
Imports System.Data.Common

Partial Public Class FMBauDoku

    ''' <summary>
    ''' Maps each document id to a date. It tries the contract date first, then the EXIF value, then
    ''' the file creation date, then the record's creation date. The value stays Nothing when every
    ''' source is empty or fails to parse.
    ''' </summary>
    Public Shared Function GetExifFotoDates(ds As TORTERIODataSource, docIds As List(Of Integer)) As Dictionary(Of Integer, Date?)
        Dim dicResult As New Dictionary(Of Integer, Date?)
        Dim sIDs = String.Empty
        ' The ids travel as one semicolon-separated string, which the query splits again with
        ' spSplitString.
        If docIds?.Count > 0 Then
            sIDs = String.Join(";", docIds)
        End If

        Dim sql As String

        ' The left joins can return more than one row for a document. COALESCE takes the tag 36867
        ' value when present and otherwise the tag 306 value.
        sql = "select
														d.id,ext.Datum_Vertrag,COALESCE(edto.ExifValue,edt.ExifValue) ExifValue,b.FileCreatedDate,d.CRDAT
														from ixDoc d
														left join T_DOC_EXT ext on d.ID = ext.DocID
														left join T_DOC_BIN b on d.ID = b.DocId
														left join T_DOC_EXIF_METADATA edto on d.ID = edto.DocId and edto.ExifTagId = 36867
														left join T_DOC_EXIF_METADATA edt on d.ID = edt.DocId and edt.ExifTagId = 306
														where (d.ID in (select * from dbo.spSplitString(@docids,';')) or @docids is null)
"

        Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@docids", sIDs))
        If dt?.Rows.Count > 0 Then
            For Each dr In dt.Rows
                ' When the joins give several rows for one id, only the first row read counts.
                If dicResult.ContainsKey(dr("id")) = False Then
                    Dim oDate As Date? = Nothing
                    If dr("Datum_Vertrag") IsNot Nothing AndAlso IsDBNull(dr("Datum_Vertrag")) = False AndAlso dr("Datum_Vertrag").ToString <> String.Empty Then
                        Try
                            ' A parse failure is swallowed, so oDate stays empty and the next
                            ' source is tried.
                            oDate = FMCommon.FromReadableDate(dr("Datum_Vertrag"))
                        Catch ex As Exception

                        End Try
                    End If

                    If Not oDate.HasValue Then
                        If dr("ExifValue") IsNot Nothing AndAlso IsDBNull(dr("ExifValue")) = False AndAlso dr("ExifValue").ToString <> String.Empty Then
                            Try
                                Dim s As String = dr("ExifValue").ToString
                                ' A 10-character value such as "2021:03:04" has only a date part.
                                ' Anything longer must match the full "yyyy:MM:dd HH:mm:ss" form,
                                ' or it falls through to the next source.
                                If s.Length = 10 Then
                                    oDate = Date.ParseExact(s, "yyyy:MM:dd", CultureInfo.InvariantCulture)
                                Else
                                    oDate = Date.ParseExact(s, "yyyy:MM:dd HH:mm:ss", CultureInfo.InvariantCulture)
                                End If

                            Catch ex As Exception

                            End Try
                        End If
                    End If

                    If Not oDate.HasValue Then
                        If dr("FileCreatedDate") IsNot Nothing AndAlso IsDBNull(dr("FileCreatedDate")) = False AndAlso dr("FileCreatedDate").ToString <> String.Empty Then
                            Try
                                oDate = dr("FileCreatedDate")
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                    If Not oDate.HasValue Then
                        If dr("CRDAT") IsNot Nothing AndAlso IsDBNull(dr("CRDAT")) = False AndAlso dr("CRDAT").ToString <> String.Empty Then
                            Try
                                oDate = dr("CRDAT")
                            Catch ex As Exception

                            End Try
                        End If
                    End If


                    ' Every returned id gets an entry, even when its value is Nothing.
                    dicResult.Add(dr("id"), oDate)
                End If
            Next
        End If

        Return dicResult
    End Function

    ''' <summary>
    ''' Builds the next free camera id for a symbol placed at the point. The is360 flag picks the
    ''' 360 range or the photo range.
    ''' </summary>
    Public Shared Function GetNextRkvId(doc As XMLDoc, point As TORTERIOPoint, is360 As Boolean) As String
        Dim baseRkvID = GetBaseRkvIdByPoint(doc, point)

        If baseRkvID = String.Empty Then
            ' This fallback reads the path of XMLDoc.CurrentXMLDoc, not of the doc argument. For
            ' example, a file "B1_OG2.xml" gives the base "B1-OG2".
            baseRkvID = IO.Path.GetFileNameWithoutExtension(XMLDoc.CurrentXMLDoc.XMLPath).Replace("_", "-")
        End If

        Return GetNextRkvId(DataSource, is360, baseRkvID)
    End Function

    Private Shared Function GetBaseRkvIdByPoint(doc As XMLDoc, point As TORTERIOPoint) As String
        ' Among matching objects whose area contains the point, ordering by area picks the
        ' smallest, innermost one.
        Dim oRkvBase = (From g As ISHGBase In doc.GraphDoc.GraphObjects
                      Where g.GewerkID = g.Gewerk_Limit _
                      AndAlso g.PointInObject(point) _
                      Order By CType(g, ISHGPolyLine).Area).FirstOrDefault

        If oRkvBase IsNot Nothing Then
            Select Case oRkvBase.GewerkID
                ' Each branch returns 14 characters: 14 taken directly, 10 plus "-000", or 6 plus
                ' "-000-000". Too-short ids, or other trade ids, give an empty string.
                Case 49, 61, 208  'Probekörper:3 Ebene/Geschoss:5 Bauteil:2 RKV-ID:6 -> ab 14
                    If oRkvBase.RKVId.Length >= 14 Then
                        Return oRkvBase.RKVId.Substring(0, 14)
                    End If
                Case 62, 207 'Bauteil:2 RKV-ID:6 -> ab 10
                    If oRkvBase.RKVId.Length >= 10 Then
                        Return oRkvBase.RKVId.Substring(0, 10) & "-000" '10 + 1
                    End If
                Case 88 'FO: RKV-ID:6 -> Ab 6
                    If oRkvBase.RKVId.Length >= 6 Then
                        Return oRkvBase.RKVId.Substring(0, 6) & "-000-000" '6 + 4
                    End If
            End Select
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns floorId followed by the next free number, or an empty string if an error was
    ''' reported.
    ''' </summary>
    Public Shared Function GetNextRkvId(ds As TORTERIODataSource, is360 As Boolean, floorId As String) As String

        Dim sResult As String = String.Empty
        Try
            ' The query fetches ids of both camera kinds so that the check for a taken id below
            ' covers both of them.
            Dim sql As String = $"select rkv_id, BL_NAME from QRR_360CAMS where left(rkv_id,{floorId.Length}) = @rkvid and gewerk_id = {1001} and BL_NAME in (" & vbCrLf
            sql &= $"'{Symbol360KameraName}','{"A-_SY_STANDORT-FOTO-360"}','{"AL_SY_STANDORT-FOTO-360"}','{"AL_FO_STANDPUNKT_360"}'," & vbCrLf
            sql &= $"'{SymbolKameraName}','{"A-_SY_STANDORT-FOTO"}','{"AL_SY_STANDORT-FOTO"}','{"AL_FO_STANDPUNKT"}'" & vbCrLf
            sql &= $")" & vbCrLf
            sql &= "and isnull(rkv_id,'') <> ''" & vbCrLf

            Dim dt = ds.RunQuery(sql,
                                 ds.GetNewParameter("@rkvid", floorId))


            If dt?.Rows.Count > 0 Then
                Dim filter As String = Nothing

                If is360 Then
                    filter = $"BL_NAME in ('{Symbol360KameraName}','{"A-_SY_STANDORT-FOTO-360"}','{"AL_SY_STANDORT-FOTO-360"}','{"AL_FO_STANDPUNKT_360"}')"
                Else
                    filter = $"BL_NAME in ('{SymbolKameraName}','{"A-_SY_STANDORT-FOTO"}','{"AL_SY_STANDORT-FOTO"}','{"AL_FO_STANDPUNKT"}')"
                End If

                ' The max is taken over strings, so it only follows numeric order while the
                ' segments keep the same zero-padded width.
                Dim maxId = dt.Compute("max(rkv_id)", filter)
                If maxId IsNot Nothing _
                AndAlso IsDBNull(maxId) = False _
                AndAlso maxId <> String.Empty Then
                    ' For example, a highest id of "X-01-360-004" becomes "X-01-360-005".
                    maxId = IncerementRkvID(maxId, 1)

                    Dim rows = dt.Select($"rkv_id = '{maxId}'")

                    Dim iMaxCount As Integer = 1000
                    Dim iCount As Integer = 1
                    ' The number keeps rising while the candidate already exists among any fetched
                    ' row. The loop is capped at 1000 tries, after which an exception is thrown.
                    While rows?.Count > 0 AndAlso iCount < iMaxCount

                        maxId = FMBauDoku.IncerementRkvID(maxId, 1)
                        rows = dt.Select($"rkv_id = '{maxId}'")

                        iCount += 1
                    End While

                    If iCount >= iMaxCount Then
                        Throw New Exception("Es konnte keine gültige RKV-ID berechnet werden!")
                    Else
                        'erst mal Probehalber nur die Untergrenze ausgeben.
                        sResult = maxId
                    End If
                End If
            End If

            ' When no id exists yet, numbering starts from a "-000" seed, so the first id ends in
            ' "-001".
            If sResult = String.Empty Then
                If is360 Then
                    sResult = floorId & "-360-000"
                Else
                    sResult = floorId & "-FOTO-000"
                End If
                sResult = FMBauDoku.IncerementRkvID(sResult, 1)
            End If

        Catch ex As Exception
            ' Every exception, including the one thrown above, is shown in a message box, and
            ' sResult is then still empty.
            MsgBox(ex.ToString)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Adds increment to the last segment of the id, where underscores also count as separators.
    ''' The text before that segment is kept unchanged. A last segment that is not a number makes
    ''' CInt throw.
    ''' </summary>
    Public Shared Function IncerementRkvID(rkvId As String, increment As Integer) As String
        Dim aNumbers As String() = rkvId.Replace("_", "-").Split("-")

        Dim sLastNumber As String = aNumbers(aNumbers.Length - 1)
        Dim iLastNumber As Integer = CInt(sLastNumber) + increment

        ' The width is kept by zero padding, so "AB_12-007" becomes "AB_12-008". An overflow
        ' widens the segment, so "999" becomes "1000".
        Dim sReturnValue As String = $"{rkvId.Substring(0, rkvId.Length - sLastNumber.Length)}{iLastNumber.ToString.PadLeft(sLastNumber.Length, "0"c)}"

        Return sReturnValue
    End Function

    ''' <summary>
    ''' A single-query variant that asks SQL for the maximum of the requested kind only. It skips
    ''' the check for ids that are already taken.
    ''' </summary>
    Public Shared Function GetNextRkvIdOld(ds As TORTERIODataSource, is360 As Boolean, floorId As String) As String
        Dim sResult = String.Empty

        Dim sql As String = $"select isnull(max(rkv_id),'') from QRR_360CAMS where left(rkv_id,{floorId.Length}) = @rkvid and gewerk_id = {1001} and BL_NAME in (" & vbCrLf
        If is360 Then
            sql &= $"'{Symbol360KameraName}','{"A-_SY_STANDORT-FOTO-360"}','{"AL_SY_STANDORT-FOTO-360"}','{"AL_FO_STANDPUNKT_360"}'" & vbCrLf
        Else
            sql &= $"'{SymbolKameraName}','{"A-_SY_STANDORT-FOTO"}','{"AL_SY_STANDORT-FOTO"}','{"AL_FO_STANDPUNKT"}'" & vbCrLf
        End If

        sql &= $")" & vbCrLf

        sResult = ds.GetValue(sql, ds.GetNewParameter("@rkvid", floorId))

        If IsDBNull(sResult) OrElse sResult = String.Empty Then
            sResult = ""
        End If

        If sResult = String.Empty Then
            If is360 Then
                sResult = floorId & "-360-000"
            Else
                sResult = floorId & "-FOTO-000"
            End If
        End If

        Dim aNumbers As String() = sResult.Replace("_", "-").Split("-")

        Dim sLastNumber As String = aNumbers(aNumbers.Length - 1)
        Dim iLastNumber As Integer = CInt(sLastNumber) + 1

        Dim sReturnValue As String = $"{sResult.Substring(0, sResult.Length - sLastNumber.Length)}{iLastNumber.ToString.PadLeft(sLastNumber.Length, "0"c)}"

        Return sReturnValue
    End Function
    ''' <summary>
    ''' Ignores both parameters and returns a new random GUID string.
    ''' </summary>
    Public Shared Function GetNext360CamRkvIdWeb(ByVal ds As TORTERIODataSource, projectId As Integer) As String
        Return Guid.NewGuid.ToString
    End Function

    ''' <summary>
    ''' Returns the first active camera row (END_DATE null, trade 1001) with this RKV_ID, or Nothing
    ''' if there is none.
    ''' </summary>
    Public Shared Function GetCamRow(ds As TORTERIODataSource, camRkvID As String) As DataRow

        Dim oResult As DataRow = Nothing

        Dim Sql As String = ""
        Sql &= "select * from QRR_360CAMS" & vbCrLf
        Sql &= "where GEWERK_ID = @GwID and END_DATE is null and RKV_ID = @RKVID" & vbCrLf

        Dim dt = ds.RunQuery(Sql, New Common.DbParameter() {ds.GetNewParameter("@RKVID", camRkvID),
                                    ds.GetNewParameter("@GwID", 1001)})

        If dt?.Rows.Count > 0 Then
            oResult = dt.Rows(0)
        End If

        Return oResult
    End Function

    ''' <summary>
    ''' Returns the active camera rows of one drawing. MarkupID is the metadata text with its
    ''' "MARKUP_ELEMENTID:" prefix removed.
    ''' </summary>
    Public Shared Function GetAllCams(ds As TORTERIODataSource, dwgName As String, Optional excludedCamIDs As List(Of String) = Nothing) As DataTable
        Dim resultTable As DataTable = Nothing


        Dim Sql As String = ""
        Sql &= "select *,REPLACE(metadata,'MARKUP_ELEMENTID:','') MarkupID from QRR_360CAMS" & vbCrLf
        Sql &= "where GEWERK_ID = @GwID and END_DATE is null and DWG_NAME = @dwgname" & vbCrLf

        resultTable = ds.RunQuery(Sql, New Common.DbParameter() {ds.GetNewParameter("@GwID", 1001),
                                                                 ds.GetNewParameter("@dwgname", dwgName)})
        If resultTable?.Rows.Count > 0 Then
            If excludedCamIDs Is Nothing Then
                excludedCamIDs = New List(Of String)
            End If
            ' The loop runs backwards so that RemoveAt does not shift the rows that are still to
            ' be checked.
            For i = resultTable.Rows.Count - 1 To 0 Step -1
                ' Rows whose block name fails the 360-camera check are removed, and so are rows
                ' whose RKV_ID is in the exclusion list.
                If Not BLL.Baudoku.Base.Check360KameraBlockName(CStr(resultTable.Rows(i)("BL_NAME"))) Then
                    resultTable.Rows.RemoveAt(i)
                Else
                    If excludedCamIDs.Contains(CStr(resultTable.Rows(i)("RKV_ID"))) Then
                        resultTable.Rows.RemoveAt(i)
                    End If
                End If
            Next

            ' Commits the row states of the filtered table.
            resultTable.AcceptChanges()
        End If

        Return resultTable
    End Function

End Class
