' Builds a key-to-room table for a set of ids and looks up locking-system rows.
' SelectSchluesselZuRaum takes the query text from GetSQLSchluesselZuRaum and fills its @tuerid
' placeholder with a list built by QuoteIdList. It then reads QRR_RAUM rows and the inner/outer
' room map from SelectInnenAussenRkvIdDict, adds eight string columns and fills them row by row. A
' second pass marks doors that have more than one cylinder system and drops repeated key-person
' rows. The GetSchliessanlage overloads each run a single query on t_schlm_anlage and return
' Nothing when there are no rows or the query fails.
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Public Class FMSchluessel
    Public Shared Function SelectSchluesselZuRaum(ds As XMLStructure.TORTERIODataSource, anlid As Integer, tuerids As String, geschossids As String, selectAllDoors As Boolean) As DataTable
        ' DAO-41533    Reporting: Raumbuchauswertung nach Schlüssel Leere Anlage berücksichtigen
        Dim sql As String = GetSQLSchluesselZuRaum()
        ' @tuerid is plain text in the template, not a database parameter, so it is replaced by a
        ' whole condition. With selectAllDoors, every row whose first 14 characters of tuer_id
        ' equal one of the geschossids is kept. Otherwise only exact tuerids match.
        If selectAllDoors = True Then
            sql = sql.Replace("@tuerid", " Left(TUERSONST.tuer_id,14) in (" & QuoteIdList(geschossids) & ")")
        Else
            sql = sql.Replace("@tuerid", " TUERSONST.tuer_id in (" & QuoteIdList(tuerids) & ")")
        End If


        ' we need the QRR-Raeume to get the default room if there are no doors 
        ' we do not have schlüssel for 
        Dim sqlRaeume As String
        ' Both parts come from the quote-stripped geschossids string, so only its first id counts.
        ' That string must have at least 14 characters, or Substring throws.
        Dim geschoss = geschossids.Replace("'", "").Substring(0, 6)
        Dim gebtr = geschossids.Replace("'", "").Substring(11, 3)
        ' SQL SUBSTRING is 1-based, so SUBSTRING(rkv_id,12,3) reads the same characters as the
        ' .NET Substring(11,3) above.
        sqlRaeume = "SELECT * FROM QRR_RAUM WHERE convert(nvarchar,left(rkv_id,6))  in ('" & geschoss.Replace("'", "''") & "') and  SUBSTRING(rkv_id,12,3) in ('" & gebtr.Replace("'", "''") & "')"


        Dim defaultRaeumeTable As DataTable = ds.RunQuery(sqlRaeume)
        Dim defaultRaeumeDict As New Dictionary(Of String, DataRow)

        ' Keyed by RKV_ID. If the query returns an id more than once, only its first row is kept.
        For Each raum As DataRow In defaultRaeumeTable.Rows
            If Not defaultRaeumeDict.ContainsKey(raum.Item("RKV_ID")) Then defaultRaeumeDict.Add(raum.Item("RKV_ID"), raum)
        Next

        Dim innenAussenRkvDict As Dictionary(Of String, DataRow) = SelectInnenAussenRkvIdDict(ds, geschossids)

        Dim dt As DataTable = ds.RunQuery(sql)

        ' These columns are added after the query, so they start as DBNull for every row and are
        ' filled only where a lookup below finds a match.
        dt.Columns.Add("innenRBNR", GetType(String))
        dt.Columns.Add("innenTRSNR", GetType(String))
        dt.Columns.Add("innenNUTZUNG", GetType(String))

        dt.Columns.Add("aussenRBNR", GetType(String))
        dt.Columns.Add("aussenTRSNR", GetType(String))
        dt.Columns.Add("aussenNUTZUNG", GetType(String))

        dt.Columns.Add("INNEN", GetType(String))
        dt.Columns.Add("AUSSEN", GetType(String))
        Dim TueerenSet As New HashSet(Of String)
        Dim ToreZylinderSet As New HashSet(Of String)
        Dim TueerenMehrfach As New HashSet(Of String)

        Dim starti As DateTime = Now
        ' This loop does two things in one pass over the rows: it detects doors with more than one
        ' cylinder system, and it copies the inner/outer room ids and their room data onto each
        ' row.
        For Each row As DataRow In dt.Rows

            ' Herausfinden, welche Türen mehrfach vorkommen.
            If TueerenSet.Contains(row.Item("tuer_id")) Then
                If ToreZylinderSet.Contains(row.Item("tuer_id") & "-" & row.Item("zylindersystem").ToString) Then
                Else
                    TueerenMehrfach.Add(row.Item("tuer_id"))
                End If
            End If
            TueerenSet.Add(row.Item("tuer_id"))
            ToreZylinderSet.Add(row.Item("tuer_id") & "-" & row.Item("zylindersystem").ToString)

            ' RKV_ID in the main query is TUER_ID under another name. An id missing from the map
            ' leaves INNEN and AUSSEN as DBNull, so the room lookups below find nothing for that
            ' row.
            If innenAussenRkvDict.ContainsKey(row.Item("RKV_ID")) Then
                row.Item("INNEN") = innenAussenRkvDict(row.Item("RKV_ID")).Item("INNEN")
                row.Item("AUSSEN") = innenAussenRkvDict(row.Item("RKV_ID")).Item("AUSSEN")
            End If

            ' default room check. If no door exists we take 
            ' the room-info read from the qrr_raum query
            If defaultRaeumeDict.ContainsKey(row.Item("INNEN").ToString) Then
                Dim defraumI = defaultRaeumeDict(row.Item("INNEN"))
                row.Item("innenRBNR") = defraumI.Item("RAUMBUCHNUMMER")
                row.Item("innenTRSNR") = defraumI.Item("TUERSNR")
                row.Item("innenNUTZUNG") = defraumI.Item("NUTZUNG")
            End If

            If defaultRaeumeDict.ContainsKey(row.Item("AUSSEN").ToString) Then
                Dim defraumA = defaultRaeumeDict(row.Item("AUSSEN"))
                row.Item("aussenRBNR") = defraumA.Item("RAUMBUCHNUMMER")
                row.Item("aussenTRSNR") = defraumA.Item("TUERSNR")
                row.Item("aussenNUTZUNG") = defraumA.Item("NUTZUNG")
            End If

        Next

        Dim stopi As DateTime = Now
        Dim span = DateDiff(DateInterval.Second, starti, stopi)
        ' Commits the values written above, so the returned table reports no pending changes.
        dt.AcceptChanges()

        ' Duplicates are collected here and removed after the loop, because removing rows from
        ' dt.Rows while it is being enumerated with For Each would break the enumeration.
        Dim deleteMe As New ArrayList
        Dim vorhandeneSchlId As New List(Of String)

        For Each row As DataRow In dt.Rows
            ' Only rows with a pnr are checked for duplicates. A row's key is
            ' tuer_id-zylinder_nr-schluessel_nr-pnr, and every later row with the same key is
            ' removed. Rows with a null pnr are all kept.
            If Not IsDBNull(row.Item("pnr")) Then
                If Not IsDBNull(row.Item("tuer_id") & "-" & row.Item("zylinder_nr") & "-" & row.Item("schluessel_nr") & "-" & row.Item("pnr")) Then
                    If Not vorhandeneSchlId.Contains(row.Item("tuer_id") & "-" & row.Item("zylinder_nr") & "-" & row.Item("schluessel_nr") & "-" & row.Item("pnr")) Then
                        vorhandeneSchlId.Add(row.Item("tuer_id") & "-" & row.Item("zylinder_nr") & "-" & row.Item("schluessel_nr") & "-" & row.Item("pnr"))
                    Else
                        deleteMe.Add(row)
                    End If
                End If
            End If
            ' Every row of a door found in TueerenMehrfach has its zylindersystem replaced by the
            ' text "Mehrfach", including the first row.
            If TueerenMehrfach.Contains(row.Item("tuer_id")) Then
                row.Item("zylindersystem") = "Mehrfach"
            End If
        Next

        For Each row As DataRow In deleteMe
            dt.Rows.Remove(row)
        Next
        Return dt

    End Function

    ''' <summary>
    ''' Returns query text, not results. All joins are LEFT joins from T_SCHLM_ZUWEISUNG_TUER_SONST,
    ''' so a door stays in the result even without a cylinder, key or person. DISTINCT drops
    ''' identical joined rows, and the ORDER BY keeps each door's rows together. On an exception the
    ''' error is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetSQLSchluesselZuRaum()
        Try
            Dim s As String = ""
            s &= "SELECT   distinct" & vbCrLf
            s &= "TUERSONST.TUER_ID, T_SCHLM_ZYLINDER.ZYLINDER_NR, T_SCHLM_ZYLINDER.ZYL_NAME, T_SCHLM_ZUWEISUNG_ZYLINDER.SCHLUESSEL_NR," & vbCrLf
            s &= "T_SCHLM_SCHLUESSEL.SCHL_NAME,  rtrim(ident) as ident ,pnr," & vbCrLf
            s &= " TUERSONST.TUER_ID as rkv_id,T_SCHLM_ZYLINDER.ZYLINDERSYSTEM,anlage.name as Anlagenname,anlage.id as anlagenid" & vbCrLf
            s &= "FROM T_SCHLM_ZUWEISUNG_TUER_SONST  AS TUERSONST " & vbCrLf
            s &= "left JOIN T_SCHLM_ZUWEISUNG_ZYLINDER ON TUERSONST.ZYLINDER_NR = T_SCHLM_ZUWEISUNG_ZYLINDER.ZYLINDER_NR and TUERSONST.anlagen_id = T_SCHLM_ZUWEISUNG_ZYLINDER.anlagen_id" & vbCrLf
            s &= "left JOIN T_SCHLM_ZUWEISUNG_PERSONAL ON T_SCHLM_ZUWEISUNG_ZYLINDER.SCHLUESSEL_NR = T_SCHLM_ZUWEISUNG_PERSONAL.SCHLUESSEL_NR and TUERSONST.anlagen_id = T_SCHLM_ZUWEISUNG_PERSONAL.anlagen_id" & vbCrLf
            ' Persons are joined only when DVERNR is 0, 1 or null. For any other person, pnr and
            ' ident come back null.
            s &= "left join t_fms_person on t_schlm_zuweisung_personal.personal_id = t_fms_person.pnr AND (T_FMS_PERSON.DVERNR=0 or  T_FMS_PERSON.DVERNR=1 or T_FMS_PERSON.DVERNR is null)" & vbCrLf
            s &= "left join T_SCHLM_ZYLINDER ON TUERSONST.ZYLINDER_NR = T_SCHLM_ZYLINDER.ZYLINDER_NR AND TUERSONST.Anlagen_ID=T_SCHLM_ZYLINDER.Anlagen_ID" & vbCrLf
            s &= "left join T_SCHLM_SCHLUESSEL ON T_SCHLM_ZUWEISUNG_ZYLINDER.SCHLUESSEL_NR = T_SCHLM_SCHLUESSEL.SCHLUESSEL_NR  AND T_SCHLM_ZUWEISUNG_ZYLINDER.Anlagen_ID=T_SCHLM_SCHLUESSEL.Anlagen_ID" & vbCrLf
            s &= "left join t_schlm_anlage anlage on anlage.id=tuersonst.anlagen_id" & vbCrLf
            s &= "left join QRR_TUER tuer on isnull(tuer.RKV_ID,'$$') = TUERSONST.TUER_ID" & vbCrLf
            s &= "left join QRR_FENSTER fenster on isnull(fenster.RKV_ID,'$$') = TUERSONST.TUER_ID" & vbCrLf
            s &= "left join qrr_moebel moebel on isnull(moebel.rkv_id,'$$') = tuersonst.tuer_id" & vbCrLf
            s &= "left join QRR_LOCKABLE_ITEMS items on isnull(items.rkv_id,'$$') = tuersonst.tuer_id" & vbCrLf
            s &= "WHERE @tuerid" & vbCrLf
            s &= "ORDER BY TUERSONST.tuer_id, T_SCHLM_ZYLINDER.ZYLINDER_NR, T_SCHLM_ZUWEISUNG_ZYLINDER.SCHLUESSEL_NR, rtrim(ident)" & vbCrLf
            Return s
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMSchluessel), " " & vbCrLf & ex.Message, ex)
        End Try

    End Function


    ''' <summary>
    ''' Splits a list on commas and whitespace. A token may be wrapped in single quotes, with ''
    ''' inside standing for one quote. Each value is then re-quoted for SQL. Example: "'a''b', c"
    ''' gives the values a'b and c, and the result 'a''b','c'. Nothing or a string holding only
    ''' separators gives an empty string.
    ''' </summary>
    Private Shared Function QuoteIdList(ids As String) As String
        Dim values As New List(Of String)
        Dim n As Integer = If(ids Is Nothing, 0, ids.Length)
        Dim i As Integer = 0
        While i < n
            Dim c As Char = ids(i)
            If Char.IsWhiteSpace(c) OrElse c = ","c Then
                i += 1
            ElseIf c = "'"c Then
                Dim sb As New System.Text.StringBuilder
                i += 1
                While i < n
                    If ids(i) = "'"c Then
                        If i + 1 < n AndAlso ids(i + 1) = "'"c Then
                            sb.Append("'"c)
                            i += 2
                        Else
                            i += 1
                            Exit While
                        End If
                    Else
                        sb.Append(ids(i))
                        i += 1
                    End If
                End While
                values.Add(sb.ToString)
            Else
                ' An unquoted token runs up to the next comma or whitespace, so unquoted values
                ' cannot contain either.
                Dim start As Integer = i
                While i < n AndAlso ids(i) <> ","c AndAlso Not Char.IsWhiteSpace(ids(i))
                    i += 1
                End While
                values.Add(ids.Substring(start, i - start))
            End If
        End While
        Dim quoted As New List(Of String)
        For Each v As String In values
            quoted.Add("'" & v.Replace("'", "''") & "'")
        Next
        Return String.Join(",", quoted)
    End Function

    ''' <summary>
    ''' Maps each rkv_id to its inner and outer room id, taken from doors, windows and lockable
    ''' items whose first 14 characters match geschossIds. Lockable items have a single ZU_RAUM_ID,
    ''' so it is used for both INNEN and AUSSEN. UNION ALL keeps duplicates, but only the first row
    ''' per RKV_ID goes into the dictionary.
    ''' </summary>
    Public Shared Function SelectInnenAussenRkvIdDict(ds As TORTERIODataSource, geschossIds As String) As Dictionary(Of String, DataRow)

        geschossIds = QuoteIdList(geschossIds)
        Dim s As String = ""
        s &= "select tuer.rkv_id,tuer.ZU_RAUM_INNEN as INNEN, tuer.ZU_RAUM_AUSSEN as AUSSEN" & vbCrLf
        s &= "from QRR_TUER tuer" & vbCrLf
        s &= "where left(tuer.rkv_id,14) in  (" & geschossIds & ")" & vbCrLf

        s &= "union all select fenster.rkv_id,fenster.ZU_RAUM_INNEN as INNEN, fenster.ZU_RAUM_AUSSEN as AUSSEN" & vbCrLf
        s &= "from QRR_FENSTER fenster" & vbCrLf
        s &= "where left(fenster.rkv_id,14) in  (" & geschossIds & ")" & vbCrLf

        s &= "union all select RKV_id,ZU_RAUM_ID as INNEN,ZU_RAUM_ID as AUSSEN " & vbCrLf
        s &= "from QRR_LOCKABLE_ITEMS " & vbCrLf
        s &= "where Left(rkv_id, 14) In (" & geschossIds & ")" & vbCrLf

        Dim dt = ds.RunQuery(s)
        Dim dict = New Dictionary(Of String, DataRow)

        For Each row As DataRow In dt.Rows
            If Not dict.ContainsKey(row.Item("RKV_ID")) Then dict.Add(row.Item("RKV_ID"), row)
        Next

        Return dict

    End Function


    ''' <summary>
    ''' Returns the first row with this id. If there is no such row, the function ends without a
    ''' Return and gives Nothing.
    ''' </summary>
    Public Shared Function GetSchliessanlage(ds As TORTERIODataSource, AnlagenID As Integer) As DataRow
        Try
            Dim sql As String = "select * from t_schlm_anlage where id=" & AnlagenID
            Dim tbl As DataTable = ds.RunQuery(sql)
            If tbl.Rows.Count > 0 Then
                Return tbl.Rows(0)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMSchluessel), "Fehler beim Auslesen der Schließanlage" & vbCrLf & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns all locking systems ordered by name, or Nothing when the table is empty.
    ''' </summary>
    Public Shared Function GetSchliessanlage(ds As TORTERIODataSource) As DataTable
        Try
            Dim sql As String = "select * from t_schlm_anlage order by name"
            Dim tbl As DataTable = ds.RunQuery(sql)
            If tbl.Rows.Count > 0 Then
                Return tbl
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMSchluessel), "Fehler beim Auslesen der Schließanlage" & vbCrLf & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the locking systems for one LIEGID, ordered by name. Quotes in LIEGID are doubled
    ''' before it is put into the SQL text.
    ''' </summary>
    Public Shared Function GetSchliessanlage(ds As TORTERIODataSource, LIEGID As String) As DataTable
        Try
            Dim sql As String = "select * from t_schlm_anlage" & vbCrLf
            sql &= "where lieg_id='" & Replace(LIEGID, "'", "''") & "'" & vbCrLf
            sql &= "order by name" & vbCrLf

            Dim tbl As DataTable = ds.RunQuery(sql)
            If tbl.Rows.Count > 0 Then
                Return tbl
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMSchluessel), "Fehler beim Auslesen der Schließanlage(nach LIEGID) " & vbCrLf & ex.Message, ex)
            Return Nothing
        End Try
    End Function
End Class
