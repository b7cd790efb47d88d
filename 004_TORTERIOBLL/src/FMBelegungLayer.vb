''' <summary>
''' Reads and writes department, occupancy and desk-position data through a shared
''' TORTERIODataSource, and turns occupancy rows into per-department and per-direction report
''' tables. Several query methods record the connection state, open the connection, and close it
''' again only if it was not open on entry, so a caller that holds an open connection keeps it. Most
''' comma-separated list arguments become numbered parameters through BindInList before the SQL
''' runs. Report building passes data along a chain: GetRaumliste fetches rows, GetRaumlisteSortiert
''' annotates them and fills Abteilung and Direktion accumulators, and GetRaumlisteGruppiert turns
''' those accumulators into one summary row per department.
''' </summary>
Public Class FMBelegungLayer

    ''' <summary>
    ''' Returns all columns of the department with this ID, or Nothing when the query fails; the
    ''' exception is discarded. The ID is an Integer, so it is concatenated into the SQL as digits
    ''' only.
    ''' </summary>
    Public Shared Function GetAbteilungByID(ByVal ds As XMLStructure.TORTERIODataSource, ByVal ID As Integer) As DataTable
        Dim dt As DataTable = Nothing
        Dim tConState As ConnectionState
        Try
            ' The state is read before OpenConnection so the Finally block can tell whether this
            ' method or the caller opened the connection; only a connection that was not open on
            ' entry is closed again.
            tConState = ds.Connection.State
            ds.OpenConnection()
            dt = ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG WHERE ID=" & ID & " ORDER BY NAME_LANG")
        Catch ex As Exception
        Finally
            If tConState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Looks up a department by NAME within one RKV_ID using bound parameters. Unlike
    ''' GetAbteilungByID, a failure is written through LogHandler before Nothing is returned.
    ''' CopyAbteilung uses it to find an existing department of the same name under the destination
    ''' RKV_ID.
    ''' </summary>
    Public Shared Function GetAbteilungByName(ByVal ds As XMLStructure.TORTERIODataSource, ByVal rkvId As String, ByVal name As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim tConState As ConnectionState
        Try
            tConState = ds.Connection.State
            ds.OpenConnection()
            ' paras(1) declares two elements, indexes 0 and 1, one for each parameter below.
            Dim paras(1) As Common.DbParameter
            paras(0) = ds.GetNewParameter("@rkvid", rkvId)
            paras(1) = ds.GetNewParameter("@name", name)
            dt = ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG WHERE RKV_ID=@rkvid AND NAME=@name ORDER BY NAME_LANG", paras)
        Catch ex As Exception
            LogHandler.LogError(GetType(FMBelegungLayer), "GetAbteilungByName", ex)
        Finally
            If tConState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the departments of one RKV_ID with NAME_LANG rewritten into the display string built
    ''' by GetFormattedAbteilungsString. Rows stay in the order of the raw NAME_LANG the database
    ''' sorted on, not the formatted text. A failure is swallowed, which can leave Nothing or a
    ''' partly formatted table.
    ''' </summary>
    Public Shared Function GetAbteilungenByRKVId(ByVal ds As XMLStructure.TORTERIODataSource, ByVal RKVId As String) As DataTable
        Dim dtAbteilungen As DataTable = Nothing
        Dim tConState As ConnectionState
        Try
            tConState = ds.Connection.State
            ds.OpenConnection()
            dtAbteilungen = ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG WHERE RKV_ID=@rkvid ORDER BY NAME_LANG", New Common.DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})
            For Each dr In dtAbteilungen.Rows
                ' Only the returned DataTable changes; no update is sent to the database. With the
                ' template "{0} ({1})", a long name containing <BR> loses that tag and gets the
                ' short name appended in brackets.
                dr("NAME_LANG") = GetFormattedAbteilungsString(dr, "NAME_LANG", "NAME_KURZ", "ID")
            Next
        Catch ex As Exception
        Finally
            If tConState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dtAbteilungen
    End Function

    Public Shared Function GetAbteilungenByRKVIds(ByVal ds As XMLStructure.TORTERIODataSource, ByVal RKVIds As String) As DataTable
        Dim dtAbteilungen As DataTable = Nothing
        Dim tConState As ConnectionState
        Try
            tConState = ds.Connection.State
            ds.OpenConnection()
            Dim params As New List(Of Common.DbParameter)
            dtAbteilungen = ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG WHERE RKV_ID in (" & BindInList(ds, "@rk", RKVIds, params) & ") ORDER BY NAME_LANG", params.ToArray())
        Catch ex As Exception
        Finally
            If tConState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dtAbteilungen
    End Function

    ''' <summary>
    ''' Returns only departments of the given RKV_IDs that have an area assignment with ber_id 1 in
    ''' T_FM_BELEGFLAECHE or a person in T_FM_BELEGPERS, across all versions. UNION removes
    ''' departments that qualify through both branches, and the final ORDER BY sorts the combined
    ''' result.
    ''' </summary>
    Public Shared Function GetOnlyUsedAbteilungenBelegungByRKVIds(ByVal ds As XMLStructure.TORTERIODataSource, ByVal RKVIds As String) As DataTable
        Dim dtAbteilungen As DataTable = Nothing
        Dim tConState As ConnectionState
        Dim tQuery As String = ""
        Try
            tConState = ds.Connection.State
            ds.OpenConnection()
            Dim params As New List(Of Common.DbParameter)
            ' rkvIn is inserted into both branches of the UNION; both refer to the same @rk
            ' parameters, so each RKV_ID is bound only once.
            Dim rkvIn As String = BindInList(ds, "@rk", RKVIds, params)
            tQuery = " SELECT [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk " _
                     & "FROM T_FM_ABTEILUNG " _
                     & "inner join t_fm_belegflaeche on t_fm_Abteilung.id = t_fm_belegflaeche.beleg_id and t_fm_belegflaeche.ber_id = 1 and T_FM_ABTEILUNG.RKV_ID in(" & rkvIn & ") " _
                     & "union " _
                     & "select  [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk " _
                     & "FROM T_FM_ABTEILUNG " _
                     & "inner join t_fm_belegpers on t_fm_abteilung.id = t_fm_belegpers.abt_id and T_FM_ABTEILUNG.RKV_ID in(" & rkvIn & ") " _
                     & "group by [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk order by name_lang "
            dtAbteilungen = ds.RunQuery(tQuery, params.ToArray())
        Catch ex As Exception

        Finally
            If tConState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dtAbteilungen
    End Function

    ''' <summary>
    ''' Version-aware overload. With DVersionIDs given, the area branch is limited to the area
    ''' version GVersionId and the person branch to the listed person versions; otherwise both
    ''' branches span every version. Nothing compares equal to String.Empty in Visual Basic, so it
    ''' also takes the unfiltered branch. This overload neither opens nor closes the connection and
    ''' lets exceptions reach the caller.
    ''' </summary>
    Public Shared Function GetOnlyUsedAbteilungenBelegungByRKVIds(ByVal ds As XMLStructure.TORTERIODataSource, ByVal RKVIds As String, ByVal DVersionIDs As String, ByVal GVersionId As Integer) As DataTable
        Dim tQuery As String = ""
        Dim params As New List(Of Common.DbParameter)
        Dim rkvIn As String = BindInList(ds, "@rk", RKVIds, params)
        If DVersionIDs <> String.Empty Then
            tQuery = "SELECT [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk " & vbNewLine
            tQuery = tQuery & "FROM T_FM_ABTEILUNG " & vbNewLine

            tQuery = tQuery & "inner join t_fm_belegflaeche on t_fm_Abteilung.id = t_fm_belegflaeche.beleg_id and t_fm_belegflaeche.ber_id = 1 and T_FM_ABTEILUNG.RKV_ID in(" & rkvIn & ")" & vbNewLine
            tQuery = tQuery & "where t_fm_belegflaeche.vers_id=@gvers" & vbNewLine
            tQuery = tQuery & "union" & vbNewLine
            tQuery = tQuery & "select  [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk" & vbNewLine
            tQuery = tQuery & "FROM T_FM_ABTEILUNG" & vbNewLine
            tQuery = tQuery & "inner join t_fm_belegpers on t_fm_abteilung.id = t_fm_belegpers.abt_id and T_FM_ABTEILUNG.RKV_ID in(" & rkvIn & ")" & vbNewLine
            tQuery = tQuery & "where t_fm_belegpers.version_id in (@dvers)" & vbNewLine
            tQuery = tQuery & "group by [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk order by name_lang"
            ' The literal @dvers is swapped for the bound "@dv0,@dv1,…" names after the text is
            ' complete; @gvers stays a real parameter and is added last. The @dv prefix cannot
            ' collide with the @rk names already in params.
            tQuery = tQuery.Replace("@dvers", BindInList(ds, "@dv", DVersionIDs, params))
            params.Add(ds.GetNewParameter("@gvers", GVersionId))
        Else
            tQuery = " SELECT [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk" & vbNewLine
            tQuery = tQuery & "FROM T_FM_ABTEILUNG" & vbNewLine

            tQuery = tQuery & "inner join t_fm_belegflaeche on t_fm_Abteilung.id = t_fm_belegflaeche.beleg_id and t_fm_belegflaeche.ber_id = 1 and T_FM_ABTEILUNG.RKV_ID in(" & rkvIn & ")" & vbNewLine
            tQuery = tQuery & "union" & vbNewLine
            tQuery = tQuery & "select  [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk" & vbNewLine
            tQuery = tQuery & "FROM T_FM_ABTEILUNG" & vbNewLine
            tQuery = tQuery & "inner join t_fm_belegpers on t_fm_abteilung.id = t_fm_belegpers.abt_id and T_FM_ABTEILUNG.RKV_ID in(" & rkvIn & ")" & vbNewLine

            tQuery = tQuery & "group by [name],name_lang,name_kurz,id,Filter_dstnrk,filter_dstnrzk order by name_lang "
        End If
        Return ds.RunQuery(tQuery, params.ToArray())
    End Function

    ''' <summary>
    ''' Moves every area assignment of one department to another within a version by rewriting
    ''' BELEG_ID; the three Integers are concatenated as digits. The connection is opened only when
    ''' not already open and closed only when it was Closed on entry, and a failure is swallowed
    ''' after that cleanup.
    ''' </summary>
    Public Shared Sub ChangeAbtGBeleg(ByVal ds As XMLStructure.TORTERIODataSource, ByVal OldAbtId As Integer, ByVal NewAbtId As Integer, ByVal VersId As Integer)
        Dim tConState As ConnectionState = ds.Connection.State
        Try
            If tConState <> ConnectionState.Open Then ds.OpenConnection()
            Dim tCmd As IDbCommand = ds.Connection.CreateCommand
            tCmd.CommandText = "UPDATE T_FM_BELEGFLAECHE SET BELEG_ID=" & NewAbtId & " WHERE BELEG_ID=" & OldAbtId & " AND VERS_ID=" & VersId
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If tConState = ConnectionState.Closed Then ds.CloseConnection()
        Catch ex As Exception
            If tConState = ConnectionState.Closed Then ds.CloseConnection()
        End Try
    End Sub

    Public Shared Sub ChangeAbtGBeleg(ByVal ds As XMLStructure.TORTERIODataSource, ByVal OldAbtId As Integer, ByVal NewAbtId As Integer, ByVal VersId As Integer, ByVal RKVId As String)
        Dim tConState As ConnectionState = ds.Connection.State
        Try
            If tConState <> ConnectionState.Open Then ds.OpenConnection()
            Dim tCmd As IDbCommand = ds.Connection.CreateCommand
            tCmd.CommandText = "UPDATE T_FM_BELEGFLAECHE SET BELEG_ID=" & NewAbtId & " WHERE BELEG_ID=" & OldAbtId & " AND VERS_ID=" & VersId & " AND Left(RKV_ID," & RKVId.Length & ")=@rkvid"
            tCmd.Parameters.Add(ds.GetNewParameter("@rkvid", RKVId))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If tConState = ConnectionState.Closed Then ds.CloseConnection()
        Catch ex As Exception
            If tConState = ConnectionState.Closed Then ds.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a user ID to a comma-separated list of department IDs for the given person
    ''' versions. The PNR comes from ixUser; the person's departments are first widened to every
    ''' department sharing their grp_id, and only when that finds nothing does the method fall back
    ''' to the person's own ABT_IDs. Returns an empty string when there is no PNR or anything fails.
    ''' </summary>
    Public Shared Function GetAbtFromUIDByVersion(ByVal ds As XMLStructure.TORTERIODataSource, ByVal UID As Integer, ByVal VersionIDs As String) As String
        Dim sOut As String = ""
        Dim tConState As ConnectionState
        Dim dt As DataTable
        Dim NR As String
        Dim query As String
        Try
            tConState = ds.Connection.State
            ds.OpenConnection()
            ' UID is an Integer and is concatenated as digits. Both Nothing and an empty string
            ' from GetValue skip the lookup, because Visual Basic compares Nothing equal to
            ' String.Empty.
            NR = ds.GetValue("SELECT PNR FROM ixUser WHERE ID=" & UID)
            If NR <> String.Empty Then
                Dim params As New List(Of Common.DbParameter)
                params.Add(ds.GetNewParameter("@pnr", NR))
                query = "select id as abt_id from t_fm_abteilung " & vbNewLine
                query = query & "where grp_id in" & vbNewLine
                query = query & "(" & vbNewLine
                query = query & "select grp_id from t_fm_abteilung " & vbNewLine
                query = query & "where id in (SELECT ABT_ID FROM T_FM_BELEGPERS WHERE PNR=@pnr AND VERSION_ID in (" & BindInList(ds, "@vi", VersionIDs, params) & "))" & vbNewLine
                query = query & ")" & vbNewLine
                ' Only departments with a non-NULL grp_id of -1 or higher come back; a person
                ' whose departments have no such grp_id gets no rows here and drops to the
                ' fallback query.
                query = query & "AND GRP_id is not null and grp_id >= -1"
                dt = ds.RunQuery(query, params.ToArray())
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    ' A fresh parameter list is built because BindInList numbers from @vi0 on
                    ' every call; reusing the old list would add @pnr and @vi0 a second time.
                    params = New List(Of Common.DbParameter)
                    params.Add(ds.GetNewParameter("@pnr", NR))
                    dt = ds.RunQuery("SELECT ABT_ID FROM T_FM_BELEGPERS WHERE PNR=@pnr AND VERSION_ID in (" & BindInList(ds, "@vi", VersionIDs, params) & ")", params.ToArray())
                End If
                Dim res As String = ""
                For Each dr As DataRow In dt.Rows
                    ' Example: rows with ABT_ID 4, 7 and 9 build "4,7,9," and TrimEnd removes the
                    ' trailing comma; no rows leave an empty string.
                    res = res & dr.Item("ABT_ID") & ","
                Next
                res = res.TrimEnd(",")
                sOut = res
            End If
        Catch ex As Exception
        Finally
            If tConState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return sOut
    End Function

    ''' <summary>
    ''' Picks one department ID for a room RKV_ID from the room's person occupancy and its area
    ''' occupancy, returning -1 when nothing is found or any step fails. Person versions come from
    ''' the first ten characters of RKVId with BER_ID 2, area versions from the first six with
    ''' BER_ID 1, each limited to BESTAND &lt;&gt; 0.
    ''' </summary>
    Public Shared Function GetAbtIDFromRKVId(ByVal ds As XMLStructure.TORTERIODataSource, ByVal RKVId As String) As Integer
        Dim sOut As Integer = -1
        Dim tConState As ConnectionState
        Dim dt As DataTable
        Try
            tConState = ds.Connection.State
            ds.OpenConnection()

            ' RKVId must have at least ten characters; a shorter value makes Substring throw, and
            ' the Catch leaves the -1 result.
            Dim GesParent As String = RKVId.Substring(0, 6)
            Dim GesID As String = RKVId.Substring(0, 10)

            Dim dVersId As String = ""
            Dim gVersId As String = ""

            dt = ds.RunQuery("SELECT * FROM T_FM_VERSION WHERE RKV_ID=@rkvid AND BER_ID=2 AND BESTAND <> 0", New Common.DbParameter() {ds.GetNewParameter("@rkvid", GesID)})
            For Each dr As DataRow In dt.Rows
                ' The version IDs are collected as comma-separated text. An empty result leaves an
                ' empty string, so the IN list later reads "in ()", which the database rejects,
                ' again ending in -1.
                dVersId = dVersId & dr("ID") & ","
            Next
            dVersId = dVersId.TrimEnd(",")
            dt = ds.RunQuery("SELECT * FROM T_FM_VERSION WHERE RKV_ID=@rkvid AND BER_ID=1 AND BESTAND <> 0", New Common.DbParameter() {ds.GetNewParameter("@rkvid", GesParent)})
            For Each dr As DataRow In dt.Rows
                gVersId = gVersId & dr("ID") & ","
            Next
            gVersId = gVersId.TrimEnd(",")

            ' Each UNION branch yields abt_id values; UNION removes duplicates before the outer
            ' query groups them and orders by count descending. The left join can yield a NULL
            ' abt_id, whose COUNT is 0, so that group sorts after every non-NULL department.
            Dim query As String = "select count(abt_id), abt_id " & vbNewLine
            query = query & vbTab & "from" & vbNewLine
            query = query & "(" & vbNewLine
            query = query & "select db.abt_id as abt_id from t_fm_belegpers_raum dbr" & vbNewLine
            query = query & "left join t_fm_belegpers as db on dbr.raumnr = db.raumnr and db.version_id in (@dvers)" & vbNewLine
            query = query & "where dbr.rkv_id=@rkvid" & vbNewLine
            query = query & "union" & vbNewLine
            query = query & "select beleg_id as abt_id from t_fm_belegflaeche " & vbNewLine
            query = query & "where rkv_id=@rkvid and vers_id in ( @gvers) and ber_id=1" & vbNewLine
            query = query & ") as xx" & vbNewLine
            query = query & "group by xx.abt_id" & vbNewLine
            query = query & "order by count(abt_id) desc"
            ' The two version lists are pasted into the SQL as text instead of going through
            ' BindInList; the values are IDs read from T_FM_VERSION above. Only @rkvid remains a
            ' real parameter.
            query = query.Replace("@dvers", dVersId).Replace("@gvers", gVersId)
            dt = ds.RunQuery(query, New Common.DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})
            If dt.Rows.Count > 0 Then
                ' Only the first row is used. If its abt_id is NULL, the assignment to the Integer
                ' throws and the Catch leaves -1.
                sOut = dt.Rows(0).Item("abt_id")
            End If
        Catch ex As Exception

        Finally
            If tConState <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return sOut
    End Function

    ''' <summary>
    ''' Returns the first current placement of a person as a BelegungRow: the version must have
    ''' BESTAND &lt;&gt; 0, the desk must not be free (APFREI=0), the room number must be positive
    ''' and the room linked to an RKV_ID. Ordering by DVERNR then RKV_ID makes the lowest DVERNR
    ''' win. Nothing comes back for no match and for any error; the method does no connection
    ''' handling of its own.
    ''' </summary>
    Public Shared Function GetCurrentUserBelegung(ByVal ds As XMLStructure.TORTERIODataSource, ByVal PNR As String) As BelegungRow
        Dim dt As DataTable
        Dim query As String = ""
        Try
            query = "SELECT DB.* FROM T_FM_BELEGPERS AS DB" & vbNewLine
            query = query & "INNER JOIN T_FM_VERSION AS VERS ON DB.VERSION_ID=VERS.ID" & vbNewLine
            query = query & "INNER JOIN T_FM_BELEGPERS_RAUM AS DBR ON DB.RaumNr=DBR.RAUMNR and DB.VERSION_ID=DBR.VERSION_ID" & vbNewLine
            query = query & "WHERE VERS.BESTAND <> 0 AND DB.APFREI=0 AND DB.RAUMNR > 0 AND DBR.RKV_ID IS NOT NULL AND DB.PNR=@pnr" & vbNewLine
            query = query & "ORDER BY DB.DVERNR,DBR.RKV_ID"
            dt = ds.RunQuery(query, New Common.DbParameter() {ds.GetNewParameter("@pnr", PNR)})
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return New BelegungRow(dt.Rows(0))
            End If
        Catch ex As Exception
        Finally
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same filter and order as GetCurrentUserBelegung but returns only the room's RKV_ID, or
    ''' String.Empty when the person has no current placement. Errors are not caught here.
    ''' </summary>
    Public Shared Function GetUserBelegungRaum(ByVal ds As XMLStructure.TORTERIODataSource, ByVal PNR As String) As String
        Dim query As String = "SELECT DBR.RKV_ID FROM T_FM_BELEGPERS AS DB" & vbNewLine
        query = query & "INNER JOIN T_FM_VERSION AS VERS ON DB.VERSION_ID=VERS.ID" & vbNewLine
        query = query & "INNER JOIN T_FM_BELEGPERS_RAUM AS DBR ON DB.RaumNr=DBR.RAUMNR and DB.VERSION_ID=DBR.VERSION_ID" & vbNewLine
        query = query & "WHERE VERS.BESTAND <> 0 AND DB.APFREI=0 AND DB.RAUMNR > 0 AND DBR.RKV_ID IS NOT NULL AND DB.PNR=@pnr" & vbNewLine
        query = query & "ORDER BY DB.DVERNR,DBR.RKV_ID"
        Dim dtData As DataTable = ds.RunQuery(query, New Common.DbParameter() {ds.GetNewParameter("@pnr", PNR)})
        If dtData IsNot Nothing AndAlso dtData.Rows.Count > 0 Then
            Return dtData.Rows(0).Item("RKV_ID").ToString
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Lists everyone placed in one room across the given person versions. The Integer IDs are
    ''' joined into a literal list such as "1,2,3"; an empty sequence produces "in ()", which the
    ''' database rejects.
    ''' </summary>
    Public Shared Function GetBelegungFromRoom(ds As XMLStructure.TORTERIODataSource, roomId As String, dversIds As IEnumerable(Of Integer)) As DataTable
        Dim sDVersIDs As String = ""
        For Each gid As Integer In dversIds
            sDVersIDs = sDVersIDs & gid.ToString & ","
        Next

        sDVersIDs = sDVersIDs.TrimEnd(",")

        Dim query As String = ""
        query = query & "SELECT" & vbNewLine
        query = query & "T_FM_BELEGPERS.VERSION_ID,T_FM_BELEGPERS.ABT_ID,T_FM_BELEGPERS.PNR,T_FM_BELEGPERS.DVERNR," & vbNewLine
        ' Free desks keep their IDENT wrapped in a "*** FREIER AP (…) ***" marker, so they appear
        ' in the list without being read as a person.
        query = query & "CASE T_FM_BELEGPERS.APFREI WHEN 0 THEN T_FM_BELEGPERS.IDENT ELSE '*** FREIER AP (' + T_FM_BELEGPERS.IDENT + ') ***' END AS IDENT," & vbNewLine
        query = query & "T_FM_BELEGPERS.APFREI,T_FM_BELEGPERS.UABTEILUNG,T_FM_BELEGPERS.FUNKTION,T_FM_BELEGPERS.BEMERKUNG," & vbNewLine
        ' When a T_FM_BELEGPERS_AP row matches by door number and desk, its room and desk numbers
        ' replace the numeric ones; the numeric values are converted to nvarchar so both CASE
        ' branches return one type. RAUM_ID follows the same rule with ap_rkv_id.
        query = query & "case when apraum.ap_rkv_id is null  then convert(nvarchar(max),T_FM_BELEGPERS.RAUMNR) else apraum.raumnummer  end as RAUMNR," & vbNewLine
        query = query & "case when  apraum.ap_rkv_id is null  then  convert(nvarchar(max),T_FM_BELEGPERS.DESK) else apraum.tischnummer end as DESK,"
        query = query & "T_FM_BELEGPERS.FNAM,T_FM_BELEGPERS.VNAM,T_FM_BELEGPERS.IPA_PNR,T_FM_BELEGPERS.IPA_DVERNR," & vbNewLine
        query = query & "T_FM_BELEGPERS.IPA_DSTNRK,T_FM_BELEGPERS.IPA_DSTNRZK,T_FM_BELEGPERS.RKV_ID,T_FM_BELEGPERS.RKV_LEN,T_FM_BELEGPERS.ROW_ID," & vbNewLine
        query = query & "T_FM_BELEGPERS.CRUID,T_FM_BELEGPERS.CRDAT,T_FM_BELEGPERS.CHUID,T_FM_BELEGPERS.CHDAT, " & vbNewLine
        query = query & "T_FM_RAUMTYP.ID, T_FM_RAUMTYP.M2," & vbNewLine
        query = query & "case when apraum.ap_rkv_id is null then T_FM_BELEGPERS_RAUM.RKV_ID  else apraum.ap_rkv_id end AS RAUM_ID, " & vbNewLine
        ' AREA, TUERSNR, RAUMBUCHNUMMER and NUTZUNG are constant placeholders that give the result
        ' a fixed column set.
        query = query & "0 AS AREA, '' AS TUERSNR, '' AS RAUMBUCHNUMMER, '' AS NUTZUNG," & vbNewLine
        query = query & "T_FM_ABTEILUNG.FILTER_DSTNRK AS BEL_DSTNRK,T_FM_ABTEILUNG.FILTER_DSTNRZK AS BEL_DSTNRZK," & vbNewLine
        query = query & "T_FM_ABTEILUNG.NAME_LANG + ' (' + T_FM_ABTEILUNG.NAME_KURZ + ')' AS ABT_NAME_LANG," & vbNewLine
        query = query & "T_FMS_Person.DSTNRK AS FMS_DSTNRK,T_FMS_Person.DSTNRZK AS FMS_DSTNRZK, T_FMS_Person.DSTNRK  + ' / ' + T_FMS_Person.DSTNRZK  AS FMSDST,apraum.ap_rkv_id" & vbNewLine
        query = query & "FROM " & vbNewLine
        query = query & "T_FM_BELEGPERS " & vbNewLine
        query = query & "LEFT JOIN T_FM_BELEGPERS_RAUM ON T_FM_BELEGPERS.RAUMNR = T_FM_BELEGPERS_RAUM.RAUMNR AND T_FM_BELEGPERS.VERSION_ID=T_FM_BELEGPERS_RAUM.VERSION_ID " & vbNewLine
        query = query & "LEFT JOIN T_FM_RAUMTYP ON T_FM_BELEGPERS_RAUM.RAUMTYP = T_FM_RAUMTYP.ID " & vbNewLine
        query = query & "LEFT JOIN T_FM_ABTEILUNG ON T_FM_BELEGPERS.ABT_ID = T_FM_ABTEILUNG.ID " & vbNewLine
        query = query & "LEFT JOIN T_FMS_Person ON T_FM_BELEGPERS.PNR = T_FMS_Person.PNR AND T_FM_BELEGPERS.DVERNR = T_FMS_Person.DVERNR" & vbNewLine
        query = query & "left Join QRR_RAUM ON T_FM_BELEGPERS_RAUM.RKV_ID = QRR_RAUM.RKV_ID" & vbNewLine
        ' Door numbers are compared with every space removed on both sides, so "A 101" and "A101"
        ' match.
        query = query & "Left Join T_FM_BELEGPERS_AP APRaum On replace(Apraum.tuersnr,' ','') = replace(QRR_RAUM.TUERSNR, ' ' ,'') and APRaum.TischNummer = T_FM_BELEGPERS.DESK" & vbNewLine
        query = query & "WHERE T_FM_BELEGPERS_RAUM.RKV_ID=@roomid and T_FM_BELEGPERS.VERSION_ID in (" & sDVersIDs & ")"
        query = query & "ORDER BY T_FM_BELEGPERS.RAUMNR, T_FM_BELEGPERS.DESK" & vbNewLine

        Return ds.RunQuery(query, New Common.DbParameter() {ds.GetNewParameter("@roomid", roomId)})

    End Function

    Public Shared Function DeleteAbteilung(ByVal ds As XMLStructure.TORTERIODataSource, ByVal abtId As Integer)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when at least one department with this NAME exists under the RKV_ID. No return
    ''' type is declared, so the Boolean is returned as Object.
    ''' </summary>
    Public Shared Function ExistsAbteilung(ByVal ds As XMLStructure.TORTERIODataSource, ByVal rkvId As String, ByVal name As String)
        Dim params As New List(Of Common.DbParameter)
        params.Add(ds.GetNewParameter("@name", name))
        params.Add(ds.GetNewParameter("@rkvid", rkvId))
        Return ds.GetValue("SELECT ISNULL(COUNT(ID),0) FROM T_FM_ABTEILUNG WHERE NAME=@name AND RKV_ID=@rkvId", params.ToArray()) > 0
    End Function

    ''' <summary>
    ''' Returns the destination version's rows for people who also hold a non-free desk in the
    ''' source department and version. Free desks are excluded on both sides, so a PNR found only on
    ''' free desks is never reported.
    ''' </summary>
    Public Shared Function GetPersIntersections(ByVal ds As XMLStructure.TORTERIODataSource, ByVal srcVersion As Integer, ByVal srcAbt As Integer, ByVal destVersion As Integer) As DataTable
        Dim query As String = "select * from T_FM_BELEGPERS" & vbNewLine
        query = query & "WHERE VERSION_ID=@destvers and APFREI=0 AND PNR in (select pnr from T_FM_BELEGPERS where APFREI=0 AND VERSION_ID=@srcvers and abt_id=@srcabt)"
        Return ds.RunQuery(query, New Common.DbParameter() {ds.GetNewParameter("@destvers", destVersion), ds.GetNewParameter("@srcvers", srcVersion), ds.GetNewParameter("@srcabt", srcAbt)})
    End Function

    ''' <summary>
    ''' Inserts a department through InsertUpateManager, stamping creator and changer with the
    ''' current user's ID, or 0 when no user is set, and Now for both dates. The new ID is read back
    ''' by NAME and RKV_ID, so that pair is expected to identify the row just inserted.
    ''' </summary>
    Public Shared Function InsertAbteilung(ByVal ds As XMLStructure.TORTERIODataSource, ByVal name As String, ByVal nameKurz As String, ByVal nameLang As String, ByVal kopf As Integer, ByVal rkvId As String, ByVal filterDstnrk As String, ByVal filterDstnrzk As String, ByVal direktion As String) As Integer
        Dim dsm As New InsertUpateManager(ds, "T_FM_ABTEILUNG")
        dsm.AddDataParameter("NAME", name)
        dsm.AddDataParameter("NAME_KURZ", nameKurz)
        dsm.AddDataParameter("NAME_LANG", nameLang)
        dsm.AddDataParameter("KOPF", kopf)
        dsm.AddDataParameter("RKV_ID", rkvId)
        dsm.AddDataParameter("FILTER_DSTNRK", filterDstnrk)
        dsm.AddDataParameter("FILTER_DSTNRZK", filterDstnrzk)
        dsm.AddDataParameter("DIREKTION", direktion)
        Dim uid As Integer = 0
        If PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser IsNot Nothing Then
            uid = PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
        End If
        dsm.AddDataParameter("CRUID", uid)
        dsm.AddDataParameter("CRDAT", Now)
        dsm.AddDataParameter("CHUID", uid)
        dsm.AddDataParameter("CHDAT", Now)
        dsm.PerformInsert()
        Return ds.GetValue("SELECT ID FROM T_FM_ABTEILUNG WHERE NAME=@name AND RKV_ID=@rkvId", New Common.DbParameter() {ds.GetNewParameter("@name", name), ds.GetNewParameter("@rkvid", rkvId)})
    End Function

    ''' <summary>
    ''' Copies the non-free persons of one department from a source version into a destination
    ''' version and RKV_ID, creating the destination department by NAME when it does not exist.
    ''' Copied rooms get fresh numbers above the destination's highest RAUMNR, and their room rows
    ''' are created with a NULL RKV_ID. Returns the destination department ID; a failure rolls back
    ''' and rethrows.
    ''' </summary>
    Public Shared Function CopyAbteilung(ByVal ds As XMLStructure.TORTERIODataSource, ByVal srcVersion As Integer, ByVal srcAbt As Integer, ByVal destVersion As Integer, ByVal destRkvId As String) As Integer
        Dim query As String = ""
        query = query & "declare @maxnr int" & vbNewLine
        ' @maxnr is taken once, before either insert, so both statements number rooms from the
        ' same base. Example: destination max RAUMNR 40 and source rooms 3, 7 and 12 map to 41, 42
        ' and 43 in both statements. An empty destination version starts from 0.
        query = query & "select @maxnr = isnull((select max(raumnr) from T_FM_BELEGPERS where VERSION_ID=@destvers),0)" & vbNewLine
        query = query & "insert into T_FM_BELEGPERS ([VERSION_ID],[ABT_ID],[PNR],[DVERNR],[IDENT],[APFREI],[UABTEILUNG],[FUNKTION]," & vbNewLine
        query = query & "[BEMERKUNG],[RAUMNR],[DESK],[FNAM],[VNAM],[IPA_PNR],[IPA_DVERNR],[IPA_DSTNRK],[IPA_DSTNRZK],[RKV_ID]," & vbNewLine
        query = query & "[RKV_LEN],[CRUID],[CRDAT],[CHUID],[CHDAT])" & vbNewLine
        query = query & vbNewLine
        query = query & "select " & vbNewLine
        query = query & "@destvers,@destabt,[PNR],[DVERNR],[IDENT],[APFREI],[UABTEILUNG],[FUNKTION]," & vbNewLine
        query = query & "[BEMERKUNG]," & vbNewLine
        query = query & "newnr.NewRaumNr --[RAUMNR]" & vbNewLine
        query = query & ",[DESK],[FNAM],[VNAM],[IPA_PNR],[IPA_DVERNR],[IPA_DSTNRK],[IPA_DSTNRZK],@destrkvid," & vbNewLine
        query = query & "[RKV_LEN],[CRUID],[CRDAT],[CHUID],[CHDAT]" & vbNewLine
        query = query & "from T_FM_BELEGPERS " & vbNewLine
        query = query & "inner join" & vbNewLine
        query = query & "(" & vbNewLine
        query = query & vbTab & "select " & vbNewLine
        ' ROW_NUMBER over the grouped source room numbers gives each distinct room one new number,
        ' so all desks of a room stay together under that number.
        query = query & vbTab & "raumnr as OldRaumNr,@maxnr + ROW_NUMBER() over (order by raumnr) as NewRaumNr" & vbNewLine
        query = query & vbTab & "from T_FM_BELEGPERS " & vbNewLine
        query = query & vbTab & "where VERSION_ID=@srcvers and ABT_ID=@srcabt and APFREI=0" & vbNewLine
        query = query & vbTab & "group by RAUMNR" & vbNewLine
        query = query & ") as newnr on RAUMNR=newnr.OldRaumNr" & vbNewLine
        query = query & "where VERSION_ID=@srcvers and ABT_ID=@srcabt and APFREI=0" & vbNewLine
        query = query & "order by newnr.NewRaumNr,DESK" & vbNewLine

        ' The derived table is repeated so room rows get exactly the numbers used for the persons;
        ' DISTINCT collapses one row per person into one row per room. With RKV_ID NULL, these
        ' rooms are ignored by GetCurrentUserBelegung and GetUserBelegungRaum until an RKV_ID is
        ' set.
        query = query & "insert into T_FM_BELEGPERS_RAUM (VERSION_ID,RKV_ID,RAUMTYP,RAUMNR,CRUID,CRDAT,CHUID,CHDAT)" & vbNewLine
        query = query & vbNewLine
        query = query & "select distinct @destvers,NUll as RKV_ID,dbr.RAUMTYP,newnr.NewRaumNr,dbr.CRUID,dbr.CRDAT,dbr.CHUID,dbr.CHDAT" & vbNewLine
        query = query & "from T_FM_BELEGPERS_RAUM as dbr" & vbNewLine
        query = query & "inner join T_FM_BELEGPERS as db on dbr.VERSION_ID = db.VERSION_ID and db.RAUMNR = dbr.RAUMNR" & vbNewLine
        query = query & "inner join" & vbNewLine
        query = query & "(" & vbNewLine
        query = query & vbTab & "select " & vbNewLine
        query = query & vbTab & "raumnr as OldRaumNr,@maxnr + ROW_NUMBER() over (order by raumnr) as NewRaumNr" & vbNewLine
        query = query & vbTab & "from T_FM_BELEGPERS " & vbNewLine
        query = query & vbTab & "where VERSION_ID=@srcvers and ABT_ID=@srcabt and APFREI=0" & vbNewLine
        query = query & vbTab & "group by RAUMNR" & vbNewLine
        query = query & ") as newnr on db.RAUMNR=newnr.OldRaumNr" & vbNewLine
        query = query & "where db.VERSION_ID=@srcvers and db.ABT_ID=@srcabt and db.APFREI=0" & vbNewLine
        query = query & "order by newnr.NewRaumNr" & vbNewLine

        ' The source department is read before the transaction starts; if it is missing, Rows(0)
        ' throws here and nothing needs rolling back.
        Dim srcAbtDt As DataTable = GetAbteilungByID(ds, srcAbt)
        Dim srcAbtDr As DataRow = srcAbtDt.Rows(0)
        Dim destAbt As Integer = -1

        ds.BeginTransaction()
        Try
            ' Reuses a destination department with the same NAME under destRkvId; otherwise copies
            ' the source's names, KOPF, filters and DIREKTION into a new one. DIREKTION goes
            ' through ToString, so a NULL becomes an empty string.
            If ExistsAbteilung(ds, destRkvId, srcAbtDr("NAME")) Then
                Dim destAbtDt As DataTable = GetAbteilungByName(ds, destRkvId, srcAbtDr("NAME"))
                destAbt = destAbtDt.Rows(0)("ID")
            Else
                destAbt = InsertAbteilung(ds, srcAbtDr("NAME"), srcAbtDr("NAME_KURZ"), srcAbtDr("NAME_LANG"), srcAbtDr("KOPF"), destRkvId, srcAbtDr("FILTER_DSTNRK"), srcAbtDr("FILTER_DSTNRZK"), srcAbtDr("DIREKTION").ToString)
            End If
            Dim params As New List(Of Common.DbParameter)
            params.Add(ds.GetNewParameter("@destvers", destVersion))
            params.Add(ds.GetNewParameter("@srcvers", srcVersion))
            params.Add(ds.GetNewParameter("@destabt", destAbt))
            params.Add(ds.GetNewParameter("@srcabt", srcAbt))
            params.Add(ds.GetNewParameter("@destrkvid", destRkvId))
            ' The whole batch runs as one command: the declare, the person insert and the room
            ' insert share @maxnr and the five parameters.
            ds.ExcecuteNonQuery(query, params.ToArray)
            ds.CommitTransaction()
        Catch ex As Exception
            ds.RollbackTransaction()
            Throw ex
        End Try

        Return destAbt
    End Function

    ''' <summary>
    ''' Builds the raw room list that GetRaumlisteSortiert consumes: one row per area and, where
    ''' present, per person, with location, department, usage type, target size and workplace areas.
    ''' All four list arguments are comma-separated and bound through BindInList. The column
    ''' aliases, such as RaumNr, Desk, Mitarbeiter, UAbteilung, FLNutz, AbteilungKurz, beleg_id,
    ''' abt_id, Flaeche_Ist, Flaeche_Soll, flaeche_apr and raumtypKopf, are the names the sorting
    ''' step reads.
    ''' </summary>
    Public Shared Function GetRaumliste(ByVal ds As XMLStructure.TORTERIODataSource, ByVal dversid As String, ByVal gversid As String, ByVal flversid As String, ByVal rkvids As String) As DataTable
        Dim query As String = "select lig.LIEGID,obj.OBJID,lig.Wirtschaftskoerper,obj.BEZ,area.rkv_id,raumtyp.name as RaumTyp,raumtyp.kopf as raumtypKopf,BelDet.uabteilung ,detraum.raumnr,BelDet.desk," & vbNewLine
        ' A non-numeric area text in qrr.flaeche becomes 99999 instead of failing the conversion
        ' to float.
        query = query & "case when isnumeric(qrr.flaeche) = 1 then convert(float,qrr.flaeche) else '99999' end as Flaeche_Ist," & vbNewLine
        query = query & "apfl.flaeche_ap,aptfl.flaeche_apr,t_fm_abteilung.id as abt_id,T_fm_abteilung.name as AbteilungKurz," & vbNewLine
        query = query & "T_fm_abteilung.Name_lang AS AbteilungLang,t_fm_abteilung.direktion,T_fm_abteilung.KOPF,ipa.pkrk,ipa.BEXAUSM," & vbNewLine
        query = query & "raumtyp.m2 as Flaeche_Soll,BelDet.apfrei,belegfl.beleg_id," & vbNewLine
        ' Free desks produce a "*** FREIER ARBEITSPLATZ (vormals …) ***" text;
        ' GetRaumlisteSortiert recognises the leading asterisk and shortens ARBEITSPLATZ to AP.
        query = query & "case when  BelDet.apfrei <> 0 then '*** FREIER ARBEITSPLATZ (vormals' + BelDet.ident + ') ***'" & vbNewLine
        query = query & "else BelDet.ident + ' (' + BelDet.funktion + ')' end AS Mitarbeiter,RaumNutz.FLNutz_Text AS FLNutz,qrr.nutzung,5 as gversion" & vbNewLine
        query = query & "from t_items_area area" & vbNewLine
        query = query & "left join T_FM_BELEGPERS_RAUM detraum on area.rkv_id = detraum.rkv_id and detraum.version_id in (@dversid)" & vbNewLine
        query = query & "left join T_FM_BELEGPERS AS BelDet on detraum.raumnr = BelDet.raumnr" & vbNewLine
        query = query & "left join t_fms_person as ipa on beldet.pnr = ipa.pnr and beldet.dvernr = ipa.dvernr" & vbNewLine
        query = query & "left join t_fm_raumtyp raumtyp on raumtyp.id = detraum.raumtyp" & vbNewLine
        query = query & "left join qrr_raum qrr on area.rkv_id = qrr.rkv_id" & vbNewLine
        query = query & "left join T_FM_BELEGFLAECHE gbel on area.rkv_id = gbel.rkv_id and gbel.vers_id in(@gversid) and gbel.ber_id = 1 and gbel.beleg_id <> -1" & vbNewLine
        query = query & "left join T_FM_BELEGFLAECHE belegfl on area.rkv_id = belegfl.rkv_id and belegfl.beleg_id <> -1 and belegfl.vers_id in (@flversid) and belegfl.ber_id = 3" & vbNewLine
        query = query & "left join t_flnutz as RaumNutz on RaumNutz.flnutz_id = belegfl.beleg_id and RaumNutz.flnorm_id = 1" & vbNewLine
        ' The department is the person's ABT_ID when a person is present, otherwise the area
        ' assignment's beleg_id, and it must belong to the RKV_ID formed by the first ten
        ' characters of the area's RKV_ID.
        query = query & "left join T_fm_abteilung AS T_fm_abteilung ON Left(area.rkv_id,10) = T_fm_abteilung.rkv_id AND case when beldet.abt_id is null then gbel.beleg_id else beldet.abt_id end = T_fm_abteilung.ID" & vbNewLine
        query = query & "left join qrr_beleg_aptfl as apfl on beldet.VERSION_ID=apfl.version_id and beldet.ABT_ID=apfl.abt_id" & vbNewLine
        query = query & "and BelDet.RAUMNR=apfl.raumnr and BelDet.DESK=apfl.desk and BelDet.PNR = apfl.pnr and BelDet.DVERNR=apfl.dvernr" & vbNewLine
        ' Property and object data join on the first six characters of the area RKV_ID and, for
        ' the object, also on characters 8 to 10.
        query = query & "left join T_LIEGENSCHAFT as lig on left(area.rkv_id,6) = lig.LIEGID" & vbNewLine
        query = query & "left join T_OBJEKT as obj on left(area.rkv_id,6) = obj.LIEGID and substring(area.rkv_id,8,3) = obj.OBJID" & vbNewLine
        query = query & "left join(" & vbNewLine
        query = query & "select VERSION_ID,SUM(flaeche_ap) as flaeche_apr,ABT_NAME_KURZ,RKV_ID from" & vbNewLine
        query = query & "qrr_beleg_aptfl as aptfl" & vbNewLine
        query = query & "group by VERSION_ID,ABT_NAME_KURZ,RKV_ID" & vbNewLine
        ' aptfl sums flaeche_ap per version, department short name and RKV_ID, giving the per-room
        ' total that later becomes Flaeche_Ist on the first row of each room.
        query = query & ") as aptfl on beldet.VERSION_ID=aptfl.version_id and T_fm_abteilung.name_kurz=aptfl.abt_name_kurz AND area.RKV_ID=aptfl.rkv_id" & vbNewLine
        query = query & " where (area.rkv_id in (@rkvids) AND area.gewerk_id = 49 AND area.END_DATE is NULL)" & vbNewLine
        ' Conditions on left-joined tables accept either a match with the wanted values or NULL,
        ' so areas without persons or without area assignments still appear. Rows drop out when no
        ' department can be resolved.
        query = query & "AND ((gbel.ber_id=1 OR GBEL.BER_ID IS NULL) and (belegfl.ber_id=3 OR BELEGFL.BER_ID IS NULL))  and (detraum.raumnr <> 0 or detraum.raumnr is null)" & vbNewLine
        query = query & "and (BelDet.version_id in (@dversid) or BelDet.version_id is null) and (detraum.version_id in (@dversid) or detraum.version_id is null)" & vbNewLine
        query = query & "AND case when beldet.abt_id is null  then gbel.beleg_id else beldet.abt_id end IS NOT NULL " & vbNewLine
        query = query & "order by BelDet.RaumNr,BelDet.Desk"
        Dim params As New List(Of Common.DbParameter)
        ' @dversid appears three times in the text; Replace rewrites each occurrence with the same
        ' "@dv0,@dv1,…" names, so the versions are bound once. Each list has its own prefix, so
        ' the generated names never clash.
        query = query.Replace("@dversid", BindInList(ds, "@dv", dversid, params))
        query = query.Replace("@gversid", BindInList(ds, "@gv", gversid, params))
        query = query.Replace("@flversid", BindInList(ds, "@fv", flversid, params))
        query = query.Replace("@rkvids", BindInList(ds, "@rk", rkvids, params))
        Return ds.RunQuery(query, params.ToArray())
    End Function

    ''' <summary>
    ''' Returns the usage types of FLNORM_ID 1; GetRaumlisteGruppiert turns each flnutz_text into
    ''' report columns.
    ''' </summary>
    Public Shared Function GetFlNutz(ByVal ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim query As String = "select flnutz_id,flnutz_text from T_FLNUTZ" & vbNewLine
        query = query & " where FLNORM_ID=1" & vbNewLine
        Return ds.RunQuery(query)
    End Function

    ''' <summary>
    ''' Object-typed overload: copies only entries whose value is an Abteilung or a Direktion into
    ''' typed dictionaries, runs the typed overload, and replaces both ByRef arguments with new
    ''' Object dictionaries holding the results. Entries of any other type are missing from what the
    ''' caller gets back; a Nothing argument is treated as empty and comes back filled.
    ''' </summary>
    Public Shared Function GetRaumlisteSortiert(ByVal Data As DataTable, ByRef Abteilungen As Dictionary(Of String, Object), ByRef Direktionen As Dictionary(Of String, Object)) As DataTable
        Dim tDT As DataTable
        Dim tAbteilungen As New Dictionary(Of String, BLL.Abteilung)
        Dim tDirektionen As New Dictionary(Of String, BLL.Direktion)
        Dim nAbteilungen As Dictionary(Of String, Object)
        Dim nDirektionen As Dictionary(Of String, Object)

        If Abteilungen IsNot Nothing Then
            For Each tKey As String In Abteilungen.Keys
                If TypeOf Abteilungen(tKey) Is Abteilung Then
                    tAbteilungen.Add(tKey, Abteilungen(tKey))
                End If
            Next
        End If

        If Direktionen IsNot Nothing Then
            For Each tKey As String In Direktionen.Keys
                If TypeOf Direktionen(tKey) Is Direktion Then
                    tDirektionen.Add(tKey, Direktionen(tKey))
                End If
            Next
        End If

        tDT = GetRaumlisteSortiert(Data, tAbteilungen, tDirektionen)

        nAbteilungen = New Dictionary(Of String, Object)
        For Each tKey As String In tAbteilungen.Keys
            nAbteilungen.Add(tKey, tAbteilungen(tKey))
        Next

        nDirektionen = New Dictionary(Of String, Object)
        For Each tKey As String In tDirektionen.Keys
            nDirektionen.Add(tKey, tDirektionen(tKey))
        Next

        Abteilungen = nAbteilungen
        Direktionen = nDirektionen

        Return tDT

    End Function

    ''' <summary>
    ''' Annotates the raw room list in place, fills the department and direction accumulators and
    ''' returns a sorted copy. It works in passes: collect sub-departments per room, accumulate per
    ''' department in the original row order, number rooms and count persons in the sorted copy,
    ''' then sum departments into directions and write totals back onto each row. The passed
    ''' dictionaries are filled, not replaced, so objects already in them are added to.
    ''' </summary>
    Public Shared Function GetRaumlisteSortiert(ByVal Data As DataTable, ByVal Abteilungen As Dictionary(Of String, BLL.Abteilung), ByVal Direktionen As Dictionary(Of String, BLL.Direktion)) As DataTable
        Dim tDT As DataTable
        Dim Raeume As New Dictionary(Of String, String())
        Dim r As DataRow
        Dim cnt As Integer
        Dim cAp As String
        Dim cAbteilung As String
        Dim cRaumNr As String
        Dim cDesk As String

        ' Columns added with an empty expression are plain writable columns. Data must not already
        ' hold any of them except Direktion, or Columns.Add throws, so the same table cannot go
        ' through this method twice.
        Data.Columns.Add("DSH", GetType(Integer))
        Data.Columns.Add("DSHApCnt", GetType(Integer), "")
        Data.Columns.Add("DSHMitCnt", GetType(Integer), "")
        Data.Columns.Add("ApCnt", GetType(Integer), "")
        Data.Columns.Add("MitCnt", GetType(Integer), "")
        Data.Columns.Add("FLCalc_Soll", GetType(Double), "")
        Data.Columns.Add("FLCalc_Ist", GetType(Double), "")
        If Not Data.Columns.Contains("Direktion") Then Data.Columns.Add("Direktion", GetType(String))
        Data.Columns.Add("FL_BF_Faktor", GetType(Double), "")
        Data.Columns.Add("FL_ST_Faktor", GetType(Double), "")

        'Alle Werte für bereinigte Summen in Direktionen
        Data.Columns.Add("DIR_Freie", GetType(Integer), "")
        Data.Columns.Add("DIR_Kopf", GetType(Integer), "")
        Data.Columns.Add("DIR_DSHApCnt", GetType(Integer), "")
        Data.Columns.Add("DIR_DSHMitCnt", GetType(Integer), "")
        Data.Columns.Add("DIR_ApCnt", GetType(Integer), "")
        Data.Columns.Add("DIR_MitCnt", GetType(Integer), "")
        Data.Columns.Add("DIR_FLCalc_Soll", GetType(Double), "")
        Data.Columns.Add("DIR_FLCalc_Ist", GetType(Double), "")

        'Alle UAbteilungen sammeln
        For Each r In Data.Rows
            cRaumNr = r("RaumNr").ToString
            cAp = r("Mitarbeiter").ToString
            ' Free desks start with "*": the marker is shortened and cAp cleared, so a free desk
            ' neither adds a sub-department below nor triggers the Büroräume override.
            If cAp <> String.Empty AndAlso cAp.Substring(0, 1) = "*" Then
                r("Mitarbeiter") = cAp.Replace("ARBEITSPLATZ", "AP")
                cAp = String.Empty
            End If

            ' With the RaumBelegtFLNutzBuero setting on, which is the default, any row with a
            ' person is booked under the usage type "Büroräume" whatever the stored type is.
            If PropertyService.Get(Of Boolean)("RKVView.BelegMan.RaumBelegtFLNutzBuero", True) AndAlso cAp <> String.Empty Then
                r("FLNutz") = "Büroräume"
            End If

            If r("FLNutz").ToString = String.Empty Then r("FLNutz") = "Nicht zugewiesen"

            ' A room row with no sub-department gets a single space. That value trims to empty, so
            ' such rows still register their room below but add no name to it.
            If cRaumNr <> String.Empty AndAlso Trim(r("UAbteilung") & "") = String.Empty Then
                r("UAbteilung") = " "
            End If

            ' Raeume maps a room number to its sorted, distinct sub-department names, built only
            ' from rows with both a room and a person. Example: persons in room 101 with
            ' sub-departments "B", "A" and "B" leave {"A","B"}.
            If cRaumNr <> String.Empty AndAlso cAp <> String.Empty Then
                If Not Raeume.ContainsKey(cRaumNr) Then

                    If (r("UAbteilung") & "").ToString.Trim <> String.Empty Then
                        Raeume.Add(cRaumNr, New String() {r("UAbteilung").ToString})
                    Else
                        Raeume.Add(cRaumNr, New String() {})
                    End If
                Else
                    If (r("UAbteilung") & "").ToString.Trim <> String.Empty Then

                        Dim tStringArr() As String = Raeume(cRaumNr)

                        If Array.IndexOf(tStringArr, r("UAbteilung").ToString) = -1 Then
                            Array.Resize(tStringArr, tStringArr.Length + 1)
                            tStringArr(tStringArr.Length - 1) = r("UAbteilung").ToString
                            Array.Sort(tStringArr)
                            Raeume(cRaumNr) = tStringArr
                        End If

                    End If
                End If
            End If
        Next

        ' cDesk holds the previous row's room-desk key for the shared-desk check further down.
        cDesk = String.Empty

        For cnt = 0 To Data.Rows.Count - 1
            r = Data.Rows(cnt)

            ' The key has the form "101-2"; a row without room and desk gives "-", which the
            ' workplace block below uses to skip rows without a workplace.
            cRaumNr = r("RaumNr").ToString & "-" & r("Desk").ToString
            cAbteilung = r("AbteilungKurz").ToString
            Dim haus As Hashtable = New Hashtable

            ' A NULL Direktion becomes "" so the Abteilung constructor and the later direction
            ' grouping receive a string.
            If r("Direktion") & "" = String.Empty Then
                r("Direktion") = ""
            End If

            If r("RaumNr").ToString <> String.Empty Then

                If Raeume.ContainsKey(r("RaumNr")) Then
                    ' Every row of a room gets the room's joined list, separated by a comma and a
                    ' line break, in place of its own sub-department.
                    r("UAbteilung") = Join(Raeume(r("RaumNr")), "," & vbCrLf)
                End If
            End If

            ' Departments are keyed by AbteilungKurz; rows without a department share the key "",
            ' which the output later shows as "ND".
            If Not Abteilungen.ContainsKey(cAbteilung) _
            Then Abteilungen.Add(cAbteilung, New Abteilung(r("AbteilungKurz").ToString, r("AbteilungLang").ToString, r("Direktion").ToString))

            ' Area is counted only for rows with an area assignment and, when the abt_id column
            ' exists, a department ID.
            If Not IsDBNull(r("beleg_id")) AndAlso (Not Data.Columns.Contains("abt_id") OrElse Not IsDBNull(r("abt_id"))) Then

                Dim IstFlaechePlus As Boolean = True

                ' FlaechenKey remembers per usage type which rooms were already counted, so a room
                ' holding several persons adds its area once. Example: three rows of room 101
                ' under Büroräume add the area on the first row only; rows with a NULL RaumNr are
                ' never recorded and always add.
                If Abteilungen(cAbteilung).FlaechenKey.ContainsKey(r("FLNutz")) Then
                    If Not IsDBNull(r("RaumNr")) Then
                        If Abteilungen(cAbteilung).FlaechenKey(r("FLNutz")).Contains(r("RaumNr")) Then
                            IstFlaechePlus = False
                        Else
                            Abteilungen(cAbteilung).FlaechenKey(r("FLNutz")).Add(r("RaumNr"))
                        End If
                    End If
                Else
                    Abteilungen(cAbteilung).FlaechenKey.Add(r("FLNutz"), New HashSet(Of String))
                    If Not IsDBNull(r("RaumNr")) Then
                        Abteilungen(cAbteilung).FlaechenKey(r("FLNutz")).Add(r("RaumNr"))
                    End If
                End If

                If Abteilungen.ContainsKey(cAbteilung) And IstFlaechePlus Then
                    ' Flaeche collects every counted area; the beleg_id cases also sort it into
                    ' the GemRaeume, BeschRaeume and Kuechen lists.
                    Abteilungen(cAbteilung).Flaeche.Add(r("Flaeche_IST"))

                    Select Case r("beleg_id")
                        Case Is = 12 'GRP_AR
                            Abteilungen(cAbteilung).GemRaeume.Add(r("Flaeche_IST"))
                        Case Is = 23 'GRP_VR
                            Abteilungen(cAbteilung).BeschRaeume.Add(r("Flaeche_IST"))
                        Case Is = 38 'GRP_KR
                            Abteilungen(cAbteilung).Kuechen.Add(r("Flaeche_IST"))
                    End Select
                    ' Location fields and the department ID are copied from each counted row, so
                    ' the last one seen wins.
                    If Data.Columns.Contains("LIEGID") Then
                        Abteilungen(cAbteilung).LigId = r("LIEGID")
                    End If
                    If Data.Columns.Contains("Wirtschaftskoerper") Then Abteilungen(cAbteilung).LigBez = r("Wirtschaftskoerper")
                    If Data.Columns.Contains("OBJID") Then Abteilungen(cAbteilung).ObjId = r("OBJID")
                    If Data.Columns.Contains("BEZ") Then Abteilungen(cAbteilung).ObjBez = r("BEZ")
                    If Data.Columns.Contains("abt_id") Then Abteilungen(cAbteilung).Id = r("abt_id")

                    ' For each usage type the five size lists _Einzel to _Großraum are created
                    ' even when empty, so report columns of the same names find a list. For
                    ' beleg_id 21 the area goes into the list chosen by raumtypKopf: 1 to 4 pick
                    ' Einzel to Vierfach, 5 or more Großraum, and 0 or NULL (set to 0 just above)
                    ' none.
                    If Data.Columns.Contains("raumtypKopf") Then
                        If IsDBNull(r("raumtypKopf")) Then
                            r("raumtypKopf") = 0
                        End If

                        If Not Abteilungen(cAbteilung).Flaechen.ContainsKey(r("FLNutz") & "_Einzel") Then
                            Abteilungen(cAbteilung).Flaechen.Add(r("FLNutz") & "_Einzel", New List(Of Double))
                        End If
                        If Not Abteilungen(cAbteilung).Flaechen.ContainsKey(r("FLNutz") & "_Doppel") Then
                            Abteilungen(cAbteilung).Flaechen.Add(r("FLNutz") & "_Doppel", New List(Of Double))
                        End If
                        If Not Abteilungen(cAbteilung).Flaechen.ContainsKey(r("FLNutz") & "_Dreifach") Then
                            Abteilungen(cAbteilung).Flaechen.Add(r("FLNutz") & "_Dreifach", New List(Of Double))
                        End If
                        If Not Abteilungen(cAbteilung).Flaechen.ContainsKey(r("FLNutz") & "_Vierfach") Then
                            Abteilungen(cAbteilung).Flaechen.Add(r("FLNutz") & "_Vierfach", New List(Of Double))
                        End If
                        If Not Abteilungen(cAbteilung).Flaechen.ContainsKey(r("FLNutz") & "_Großraum") Then
                            Abteilungen(cAbteilung).Flaechen.Add(r("FLNutz") & "_Großraum", New List(Of Double))
                        End If

                        Select Case r("beleg_id")
                            Case Is = 21 'GRP_AP
                                Select Case r("raumtypKopf")
                                    Case Is <= 0
                                    Case Is = 1
                                        Abteilungen(cAbteilung).Flaechen(r("FLNutz") & "_Einzel").Add(r("Flaeche_IST"))
                                    Case Is = 2
                                        Abteilungen(cAbteilung).Flaechen(r("FLNutz") & "_Doppel").Add(r("Flaeche_IST"))
                                    Case Is = 3
                                        Abteilungen(cAbteilung).Flaechen(r("FLNutz") & "_Dreifach").Add(r("Flaeche_IST"))
                                    Case Is = 4
                                        Abteilungen(cAbteilung).Flaechen(r("FLNutz") & "_Vierfach").Add(r("Flaeche_IST"))
                                    Case Else
                                        Abteilungen(cAbteilung).Flaechen(r("FLNutz") & "_Großraum").Add(r("Flaeche_IST"))
                                End Select

                        End Select
                    End If

                    ' Besides any size list, every counted area also goes into the list for its
                    ' plain usage type.
                    If Not Abteilungen(cAbteilung).Flaechen.ContainsKey(r("FLNutz")) Then
                        Abteilungen(cAbteilung).Flaechen.Add(r("FLNutz"), New List(Of Double)(New Double() {r("Flaeche_IST")}))
                    Else
                        Abteilungen(cAbteilung).Flaechen(r("FLNutz")).Add(r("Flaeche_IST"))
                    End If

                End If
            End If

            ' Workplace counts run for every row with a room or desk, including free desks and
            ' rows without an area assignment.
            If cRaumNr <> "-" Then

                ' FL_Soll adds the room type's target area once per room, on the room's first row
                ' for this department; FL_Ist adds each row's workplace area.
                If Not Abteilungen(cAbteilung).Rooms.ContainsKey(r("RaumNr").ToString) Then

                    Abteilungen(cAbteilung).Rooms.Add(r("RaumNr").ToString, Nothing)
                    If IsNumeric(r("Flaeche_SOLL")) Then
                        Abteilungen(cAbteilung).FL_Soll += CDbl(r("Flaeche_SOLL"))
                    End If
                End If

                If IsNumeric(r("Flaeche_ap")) Then
                    Abteilungen(cAbteilung).FL_Ist += CDbl(r("Flaeche_ap"))
                End If

                ' Free desks still carry the "***" prefix after the shortening above and are
                ' counted in FreieAP.
                If r("Mitarbeiter").ToString.StartsWith("***") Then Abteilungen(cAbteilung).FreieAP += 1

                If Not Abteilungen(cAbteilung).AP.ContainsKey(cRaumNr) Then
                    Abteilungen(cAbteilung).AP.Add(cRaumNr, Nothing)
                End If

                ' The check relies on Data being ordered by room and desk, as GetRaumliste returns
                ' it, so persons on one desk are adjacent. Matching keys mark both rows DSH and
                ' enter the desk in the DSH set once. Example: rows 101-2, 101-2, 101-2 mark all
                ' three and add one DSH entry. Every key contains "-" and cDesk starts empty, so
                ' the first row never matches and cnt - 1 is never negative.
                If cRaumNr = cDesk Then
                    Data.Rows(cnt - 1)("DSH") = 1
                    r("DSH") = 1
                    If Not Abteilungen(cAbteilung).DSH.ContainsKey(cRaumNr) Then
                        Abteilungen(cAbteilung).DSH.Add(cRaumNr, Nothing)
                    End If
                End If

                ' Kopf is overwritten by each row with a non-NULL value, so the department keeps
                ' the last one seen.
                If Not IsDBNull(r("Kopf")) Then Abteilungen(cAbteilung).Kopf = r("Kopf")

            End If
            cDesk = cRaumNr

        Next


        ' The edits are committed before the DataView copies the rows in department,
        ' sub-department, room and desk order.
        Data.AcceptChanges()

        Dim dv As DataView
        dv = New DataView(Data, "", "AbteilungKurz,UAbteilung,RaumNr,Desk", DataViewRowState.CurrentRows)
        tDT = dv.ToTable

        ' Raeume2 holds the current department's name as a marker plus its rooms seen so far, and
        ' is cleared when a new department begins; the sort keeps each department's rows
        ' contiguous. Count - 1 is therefore the running room index within the department.
        Dim Raeume2 As New Dictionary(Of String, String)
        For Each dr As DataRow In tDT.Rows
            If Not IsDBNull(dr("RaumNr")) Then
                If Not Raeume2.ContainsKey(dr("AbteilungKurz").ToString) Then
                    Raeume2.Clear()
                    Raeume2.Add(dr("AbteilungKurz").ToString, Nothing)
                End If
                If Not Raeume2.ContainsKey(dr("RaumNr").ToString) Then
                    Raeume2.Add(dr("RaumNr").ToString, Nothing)
                    If Not IsDBNull(dr("Flaeche_apr")) Then
                        ' Only the first row of a room gets room totals: Flaeche_Ist and
                        ' FLCalc_Ist become the rounded per-room workplace area when one exists,
                        ' and FLCalc_Soll the target area or 0. Later rows of the same room leave
                        ' FLCalc_* empty, so summing those columns counts each room once.
                        dr("Flaeche_Ist") = Math.Round(dr("Flaeche_apr"), 2)
                        dr("FLCalc_Ist") = Math.Round(dr("Flaeche_apr"), 2)
                    End If
                    dr("FLCalc_Soll") = If(IsDBNull(dr("Flaeche_Soll")), 0, dr("Flaeche_Soll"))
                End If

                ' Example: the second room of a department, 205 of type "Büro", is labelled "2.
                ' (205) Büro" on every row of that room.
                dr("RaumTyp") = (Raeume2.Count - 1) & ". (" & dr("RaumNr").ToString & ") " & dr("RaumTyp").ToString
                ' Only occupied rows (apfrei False) of a known department count as persons; rows
                ' marked DSH also count as shared-desk persons.
                If Abteilungen.ContainsKey(dr("AbteilungKurz").ToString) _
                    AndAlso Not IsDBNull(dr("apfrei")) _
                    AndAlso dr("apfrei") = False Then

                    Dim tAbteilung As BLL.Abteilung = Abteilungen(dr("AbteilungKurz").ToString)
                    If tDT.Columns.Contains("HOTAGE") Then tAbteilung.Hotage += (dr("HOTAGE"))
                    If tDT.Columns.Contains("Arbeitstage") Then tAbteilung.Arbeitstage += (dr("Arbeitstage"))

                    tAbteilung.MitCnt += 1
                    If dr("DSH").ToString = "1" Then tAbteilung.DSHMitCnt += 1


                    If tDT.Columns.Contains("BEXAUSM") Then
                        ' A NULL or 0 BEXAUSM is taken as 100. Example: 50 on a non-shared desk
                        ' adds to Verteilt, VerteiltTZ40, VerteiltTZ20 and VerteiltTZ20oDS; 100
                        ' adds to Verteilt and VerteiltVZ only.
                        Dim tBexausm As Double = If(IsDBNull(dr("BEXAUSM")), 100, dr("BEXAUSM"))
                        If tBexausm = 0 Then tBexausm = 100
                        tAbteilung.BEXAUSM += tBexausm
                        tAbteilung.Verteilt += 1

                        Select Case tBexausm
                            Case Is >= 100
                                tAbteilung.VerteiltVZ += 1
                            Case Is < 100
                                tAbteilung.VerteiltTZ40 += 1
                                If tBexausm <= 50 Then
                                    tAbteilung.VerteiltTZ20 += 1
                                    If If(IsDBNull(dr("DSH")), 0, dr("DSH")) <> 1 Then
                                        tAbteilung.VerteiltTZ20oDS += 1

                                        ' Only beleg_id 21 rows are split further by raumtypKopf
                                        ' 1, 2 or 3; other sizes add to none of these counters.
                                        If dr("beleg_id") = 21 Then
                                            Select Case dr("raumtypKopf")
                                                Case 1
                                                    tAbteilung.VerteiltTZ20oDSEinzel += 1
                                                Case 2
                                                    tAbteilung.VerteiltTZ20oDSDoppel += 1
                                                Case 3
                                                    tAbteilung.VerteiltTZ20oDSDreifach += 1
                                            End Select
                                        End If

                                    End If
                                End If
                        End Select
                    End If

                End If
            Else
                ' Rows without a room keep their raw areas as calculated values.
                dr("FLCalc_Ist") = dr("Flaeche_Ist")
                dr("FLCalc_Soll") = dr("Flaeche_Soll")
            End If

            If Abteilungen.ContainsKey(dr("AbteilungKurz").ToString) Then
                ' These desk counts are final here because the accumulation pass has finished for
                ' every department.
                dr("ApCnt") = Abteilungen(dr("AbteilungKurz").ToString).AP.Count
                dr("DSHApCnt") = Abteilungen(dr("AbteilungKurz").ToString).DSH.Count
            End If

            If dr("AbteilungLang").ToString = String.Empty Then
                dr("AbteilungLang") = ""
            End If

            If dr("AbteilungKurz").ToString = String.Empty Then
                ' Empty short names show as "ND"; the last loop maps "ND" back to "" to find the
                ' department again.
                dr("AbteilungKurz") = "ND"
            End If

        Next

        Dim DirektionenValues = Abteilungen.Values

        ' Each department's totals are added to the Direktion of the same name, created on demand;
        ' a Nothing Direktion is grouped under "".
        For Each tAbt As Abteilung In DirektionenValues

            If Not Direktionen.ContainsKey(If(tAbt.Direktion, "")) Then
                Direktionen.Add(If(tAbt.Direktion, ""), New Direktion(If(tAbt.Direktion, "")))
            End If

            Dim tDir As Direktion = Direktionen(If(tAbt.Direktion, ""))

            tDir.DSHMitCnt += tAbt.DSHMitCnt
            tDir.FreieAP += tAbt.FreieAP
            tDir.MitCnt += tAbt.MitCnt
            tDir.FL_Ist += tAbt.FL_Ist
            tDir.FL_Soll += tAbt.FL_Soll
            tDir.APCnt += tAbt.AP.Count
            tDir.DSHApCnt += tAbt.DSH.Count
            tDir.Kopf += tAbt.Kopf
            tDir.Hotage += tAbt.Hotage
            tDir.Arbeitstage += 5 - tAbt.Arbeitstage

        Next

        ' Writes per-department and per-direction totals onto every row of that department; MitCnt
        ' and DSHMitCnt go only onto rows that have a room.
        For Each tDT_row As DataRow In tDT.Rows
            Dim cAbt As String = tDT_row("AbteilungKurz")
            If cAbt = "ND" Then cAbt = ""
            If Abteilungen.ContainsKey(cAbt) Then
                Dim tAbt As BLL.Abteilung = Abteilungen(cAbt)
                Dim tDir As BLL.Direktion = Direktionen(tAbt.Direktion)

                If Not IsDBNull(tDT_row("RaumNr")) Then
                    tDT_row("MitCnt") = tAbt.MitCnt
                    tDT_row("DSHMitCnt") = tAbt.DSHMitCnt
                End If
                ' When the column exists, each row's BEXAUSM is overwritten with the department
                ' average.
                If tDT.Columns.Contains("BEXAUSM") Then tDT_row("BEXAUSM") = tAbt.BexausmMittel

                tDT_row("FL_BF_Faktor") = tAbt.CalcBfFaktor
                tDT_row("FL_ST_Faktor") = tAbt.CalcStFaktor

                tDT_row("DIR_Freie") = tDir.FreieAP
                tDT_row("DIR_Kopf") = tDir.Kopf
                tDT_row("DIR_DSHAPCnt") = tDir.DSHApCnt
                tDT_row("DIR_DSHMitCnt") = tDir.DSHMitCnt
                tDT_row("DIR_ApCnt") = tDir.APCnt
                tDT_row("DIR_MitCnt") = tDir.MitCnt
                tDT_row("DIR_FLCalc_Soll") = tDir.FL_Soll
                tDT_row("DIR_FLCalc_Ist") = tDir.FL_Ist

            End If
        Next
        tDT.AcceptChanges()
        Return tDT
    End Function

    ''' <summary>
    ''' Object-typed wrapper in the same style as the one for GetRaumlisteSortiert: typed copy in,
    ''' typed overload, new Object dictionary back through ByRef.
    ''' </summary>
    Public Shared Function GetRaumlisteGruppiert(ByVal dt As DataTable, ByRef tAbteilungen As Dictionary(Of String, Object), ByVal reportName As String, ByVal isDirektionReport As Boolean) As DataTable
        Dim aAbteilungen As New Dictionary(Of String, BLL.Abteilung)
        Dim rDT As DataTable
        Dim nAbteilungen As Dictionary(Of String, Object)

        If tAbteilungen IsNot Nothing Then
            For Each tKey As String In tAbteilungen.Keys
                If TypeOf tAbteilungen(tKey) Is Abteilung Then
                    aAbteilungen.Add(tKey, tAbteilungen(tKey))
                End If
            Next
        End If

        rDT = GetRaumlisteGruppiert(dt, aAbteilungen, reportName, isDirektionReport)

        nAbteilungen = New Dictionary(Of String, Object)
        For Each tKey As String In aAbteilungen.Keys
            nAbteilungen.Add(tKey, aAbteilungen(tKey))
        Next

        tAbteilungen = nAbteilungen

        Return rDT

    End Function

    ''' <summary>
    ''' Turns the department accumulators filled by GetRaumlisteSortiert into one summary row per
    ''' department. dt is used only for the direction report's Kopf totals; counts and areas come
    ''' from tAbteilungen. Columns are added per usage type so the keys in Abteilung.Flaechen find
    ''' matching columns.
    ''' </summary>
    Public Shared Function GetRaumlisteGruppiert(ByVal dt As DataTable, ByVal tAbteilungen As Dictionary(Of String, BLL.Abteilung), ByVal reportName As String, ByVal isDirektionReport As Boolean) As DataTable
        Dim nDT As New DataTable

        nDT.Columns.Add("LiegID", GetType(String))
        nDT.Columns.Add("LiegBez", GetType(String))
        nDT.Columns.Add("ObjID", GetType(String))
        nDT.Columns.Add("ObjBez", GetType(String))
        nDT.Columns.Add("AbtID", GetType(Integer))

        nDT.Columns.Add("AbteilungLang", GetType(String))
        nDT.Columns.Add("AbteilungKurz", GetType(String))
        nDT.Columns.Add("AP", GetType(Integer))
        nDT.Columns.Add("Freie", GetType(Integer))
        nDT.Columns.Add("DSH", GetType(Integer))
        nDT.Columns.Add("Mit", GetType(Integer))
        nDT.Columns.Add("DSHMit", GetType(Integer))
        nDT.Columns.Add("FL_Soll", GetType(Double))
        nDT.Columns.Add("FL_Ist", GetType(Double))
        nDT.Columns.Add("FL_M2AP", GetType(Double))
        nDT.Columns.Add("FL_M2APOF", GetType(Double))
        nDT.Columns.Add("FL_BF_Faktor", GetType(Double), "")
        nDT.Columns.Add("FL_ST_Faktor", GetType(Double), "")

        nDT.Columns.Add("Direktion", GetType(String))
        nDT.Columns.Add("FreieAP", GetType(Integer))

        nDT.Columns.Add("Verteilt", GetType(Double))
        nDT.Columns.Add("VerteiltVZ", GetType(Double))
        nDT.Columns.Add("VerteiltTZk40", GetType(Double))
        nDT.Columns.Add("VerteiltTZk20", GetType(Double))
        nDT.Columns.Add("VerteiltTZk20oDS", GetType(Double))

        nDT.Columns.Add("FL_Gesammt_Anzahl", GetType(Integer))
        nDT.Columns.Add("FL_Gesammt_Flaeche", GetType(Double))

        nDT.Columns.Add("VerteiltTZ20oDSEinzel", GetType(Double))
        nDT.Columns.Add("VerteiltTZ20oDSDoppel", GetType(Double))
        nDT.Columns.Add("VerteiltTZ20oDSDreifach", GetType(Double))
        nDT.Columns.Add("HOTAGE", GetType(Double))
        nDT.Columns.Add("Arbeitstage", GetType(Double))

        If isDirektionReport Then
            ' For a direction report, every row's Kopf becomes the sum of Kopf over the distinct
            ' (kopf, abt_id) pairs of its AbteilungLang group, and empty names become "keine
            ' Direktion definiert"; this rewrites the caller's dt. Example: departments 4 and 9
            ' with Kopf 10 and 5 in one group, each on several rows, give 15 on all of them.
            Dim dv As DataTable = dt.DefaultView.ToTable(True, "AbteilungLang")
            For Each drv As DataRow In dv.Rows
                Dim dvAll As DataView = New DataView(dt, "AbteilungLang='" & drv("AbteilungLang").ToString & "'", "", DataViewRowState.CurrentRows)
                Dim dt2 As DataTable = dvAll.ToTable(True, "kopf", "abt_id")
                Dim kopf As Integer = 0
                For Each dr As DataRow In dt2.Rows
                    If Not IsDBNull(dr("Kopf")) Then
                        kopf = kopf + Val(dr("Kopf"))
                    End If
                Next
                For Each dr As DataRow In dt.Rows
                    If dr("AbteilungLang").ToString = drv("AbteilungLang").ToString Then
                        dr("Kopf") = kopf
                        If dr("AbteilungLang").ToString = String.Empty Then dr("AbteilungLang") = "keine Direktion definiert"
                    End If
                Next
            Next
        End If

        'Für sortierten Report durchlaufen
        For Each tAbt As Abteilung In tAbteilungen.Values
            ' A department is reported only when its FL_Ist is nonzero, unless the report name
            ' contains "excel", in which case every department is listed.
            If tAbt.FL_Ist <> 0 Or reportName.ToLower.Contains("excel") Then

                ' Usage types come from the active project's "DRARALIO_SQLServer" data source, not
                ' from a ds argument.
                Dim tFL As DataTable = GetFlNutz(XMLStructure.XMLProject.ActiveProject.GetDataSource("DRARALIO_SQLServer"))
                ' GetFlNutz runs once per reported department; Columns.Contains keeps later
                ' departments from adding the same columns again.
                If tFL IsNot Nothing Then
                    For Each tFL_Row As DataRow In tFL.Rows
                        If Not nDT.Columns.Contains(tFL_Row("flnutz_text") & "_M2") Then nDT.Columns.Add(tFL_Row("flnutz_text") & "_M2", GetType(Double))
                        If Not nDT.Columns.Contains(tFL_Row("flnutz_text") & "_Anzahl") Then nDT.Columns.Add(tFL_Row("flnutz_text") & "_Anzahl", GetType(Integer))

                        ' Usage type 21 gets five extra count columns whose names match the
                        ' Flaechen keys from GetRaumlisteSortiert. Example: a flnutz_text
                        ' "Büroräume" gives "Büroräume_Doppel_Anzahl", filled from the key
                        ' "Büroräume_Doppel".
                        If tFL_Row("flnutz_id") = 21 Then
                            If Not nDT.Columns.Contains(tFL_Row("flnutz_text") & "_Einzel" & "_Anzahl") Then nDT.Columns.Add(tFL_Row("flnutz_text") & "_Einzel" & "_Anzahl", GetType(Integer))
                            If Not nDT.Columns.Contains(tFL_Row("flnutz_text") & "_Doppel" & "_Anzahl") Then nDT.Columns.Add(tFL_Row("flnutz_text") & "_Doppel" & "_Anzahl", GetType(Integer))
                            If Not nDT.Columns.Contains(tFL_Row("flnutz_text") & "_Dreifach" & "_Anzahl") Then nDT.Columns.Add(tFL_Row("flnutz_text") & "_Dreifach" & "_Anzahl", GetType(Integer))
                            If Not nDT.Columns.Contains(tFL_Row("flnutz_text") & "_Vierfach" & "_Anzahl") Then nDT.Columns.Add(tFL_Row("flnutz_text") & "_Vierfach" & "_Anzahl", GetType(Integer))
                            If Not nDT.Columns.Contains(tFL_Row("flnutz_text") & "_Großraum" & "_Anzahl") Then nDT.Columns.Add(tFL_Row("flnutz_text") & "_Großraum" & "_Anzahl", GetType(Integer))
                        End If
                    Next
                End If
                If Not nDT.Columns.Contains("BEXAUSM") Then nDT.Columns.Add("BEXAUSM", GetType(Double))

                Dim nRow As DataRow = nDT.NewRow

                nRow("LiegID") = tAbt.LigId
                nRow("LiegBez") = tAbt.LigBez
                nRow("ObjID") = tAbt.ObjId
                nRow("ObjBez") = tAbt.ObjBez
                nRow("AbtID") = tAbt.Id

                ' Empty names show as "keine Direktion definiert" and "ND"; <BR> in long names
                ' becomes a space.
                nRow("AbteilungLang") = IIf(tAbt.NameLang = String.Empty, "keine Direktion definiert", tAbt.NameLang.Replace("<BR>", " "))
                nRow("AbteilungKurz") = IIf(tAbt.NameKurz = String.Empty, "ND", tAbt.NameKurz)
                nRow("AP") = tAbt.AP.Count
                nRow("Freie") = tAbt.FreieAP
                nRow("DSH") = tAbt.DSH.Count
                nRow("Mit") = tAbt.MitCnt
                nRow("DSHMit") = tAbt.DSHMitCnt
                nRow("FL_Soll") = tAbt.FL_Soll
                nRow("FL_Ist") = tAbt.FL_Ist
                nRow("FL_BF_Faktor") = tAbt.CalcBfFaktor
                nRow("FL_ST_Faktor") = tAbt.CalcStFaktor
                nRow("Direktion") = tAbt.Direktion

                nRow("FreieAP") = tAbt.FreieAP

                nRow("Verteilt") = tAbt.Verteilt
                nRow("VerteiltVZ") = tAbt.VerteiltVZ
                nRow("VerteiltTZk40") = tAbt.VerteiltTZ40
                nRow("VerteiltTZk20") = tAbt.VerteiltTZ20
                nRow("VerteiltTZk20oDS") = tAbt.VerteiltTZ20oDS
                nRow("VerteiltTZ20oDSDoppel") = tAbt.VerteiltTZ20oDSDoppel
                nRow("VerteiltTZ20oDSDreifach") = tAbt.VerteiltTZ20oDSDreifach

                ' FL_Gesammt_Anzahl is the number of area entries collected in Flaeche during the
                ' sorting pass.
                nRow("FL_Gesammt_Anzahl") = tAbt.Flaeche.Count
                nRow("FL_Gesammt_Flaeche") = tAbt.CalcFlaeche

                nRow("BEXAUSM") = tAbt.BexausmMittel
                nRow("HOTAGE") = tAbt.Hotage
                nRow("Arbeitstage") = tAbt.Arbeitstage

                ' Shared desks weigh 1.5 workplaces. Example: FL_Ist 120 with 10 desks, 2 of them
                ' shared, gives 120 / (8 + 3) ≈ 10.91. With no desks the divisor is 0 and Double
                ' division yields Infinity or NaN instead of an exception.
                nRow("FL_M2AP") = tAbt.FL_Ist / ((tAbt.AP.Count - tAbt.DSH.Count) + tAbt.DSH.Count * 1.5)

                ' This variant also subtracts free desks and is set to 0 when no desk remains
                ' after removing them. Example: the same department with 1 free desk gives 120 /
                ' (7 + 3) = 12.
                If (tAbt.AP.Count - tAbt.FreieAP) > 0 Then
                    nRow("FL_M2APOF") = tAbt.FL_Ist / ((tAbt.AP.Count - tAbt.DSH.Count - tAbt.FreieAP) + tAbt.DSH.Count * 1.5)
                Else
                    nRow("FL_M2APOF") = 0
                End If

                ' Only keys with a matching _M2 or _Anzahl column are written; keys for usage
                ' types not listed by GetFlNutz are left out.
                For Each key As String In tAbt.Flaechen.Keys
                    If nDT.Columns.Contains(key & "_M2") Then
                        nRow(key & "_M2") = tAbt.GetFlache(key)
                    End If
                    If nDT.Columns.Contains(key & "_Anzahl") Then
                        nRow(key & "_Anzahl") = tAbt.GetFlaechenCount(key)
                    End If
                Next

                nDT.Rows.Add(nRow)

            End If
        Next

        nDT.AcceptChanges()
        Return nDT
    End Function

    ''' <summary>
    ''' True when the version already has a room row for this RKV_ID; a Nothing result from GetValue
    ''' is taken as no row.
    ''' </summary>
    Public Shared Function ExistRoomRkvId(ByVal ds As XMLStructure.TORTERIODataSource, ByVal rkvId As String, ByVal versionId As Integer) As Boolean
        Dim existing As Object = ds.GetValue("SELECT ROW_ID FROM T_FM_BELEGPERS_RAUM where RKV_ID=@rkvid and VERSION_ID=@versid", New Common.DbParameter() {ds.GetNewParameter("@rkvid", rkvId), ds.GetNewParameter("@versid", versionId)})
        If existing Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Counts workplaces per room in QRR_ARBEITSPLATZ for rooms whose ZU_RAUM_ID starts with one of
    ''' the listed 14-character IDs.
    ''' </summary>
    Public Shared Function SelectCadAPCount(ds As XMLStructure.TORTERIODataSource, gesIdsSqlIn As String) As DataTable
        Dim params As New List(Of Common.DbParameter)
        Dim query As String = String.Format("select count (ZU_RAUM_ID) as AP_CNT, ZU_RAUM_ID from QRR_ARBEITSPLATZ 
		where left(ZU_RAUM_ID,14) in ({0})
		group by ZU_RAUM_Id", BindInList(ds, "@gi", gesIdsSqlIn, params))
        Return ds.RunQuery(query, params.ToArray())
    End Function

    ''' <summary>
    ''' Adds one named parameter per field to the caller's command, then runs the insert text stored
    ''' in the BLL resources. The caller owns the command, its connection and any transaction.
    ''' Parameters are appended, so the command must start with an empty parameter collection. Unset
    ''' fields default to a single space, GESCHL to "M", BEXAUSM to 0 and PERSTYPE to 20.
    ''' </summary>
    Public Shared Sub InsertIntoIPA(ByVal ds As XMLStructure.TORTERIODataSource, ByVal tCmd As Common.DbCommand, ByVal PNR As String, ByVal DVERNR As String, _
                                   Optional ByVal VONDAT As String = " ", Optional ByVal IDENT As String = " ", Optional ByVal FNAME As String = " ", Optional ByVal VNAM As String = " ", Optional ByVal AKGRK As String = " ", _
                                   Optional ByVal AKGRL As String = " ", Optional ByVal ATITK As String = " ", Optional ByVal ATITL As String = " ", Optional ByVal GEBDAT As String = " ", _
                                   Optional ByVal GESCHL As String = "M", Optional ByVal AKTPEN As String = " ", Optional ByVal BEXALSK As String = " ", _
                                   Optional ByVal BEXALSL As String = " ", Optional ByVal DSTNR As String = " ", Optional ByVal DSTNRK As String = " ", _
                                   Optional ByVal ORGBEZ As String = " ", Optional ByVal PLZ As String = " ", Optional ByVal ORT As String = " ", _
                                   Optional ByVal STR As String = " ", Optional ByVal DSTNRZ As String = " ", Optional ByVal DSTNRZK As String = " ", _
                                   Optional ByVal ORGBEZZ As String = " ", Optional ByVal PLZ2 As String = " ", Optional ByVal ORT2 As String = " ", _
                                   Optional ByVal STR2 As String = " ", Optional ByVal BEXAUSM As Integer = 0, Optional ByVal BEXARTK As String = " ", _
                                   Optional ByVal DVERWG As String = " ", Optional ByVal DPOABWE As String = " ", Optional ByVal ABWVON As String = " ", _
                                   Optional ByVal ABWBIS As String = " ", Optional ByVal EINDAT As String = " ", Optional ByVal AUSDAT As String = " ", _
                                   Optional ByVal PENSDAT As String = " ", Optional ByVal PKR As String = " ", Optional ByVal PKRK As String = " ", _
                                   Optional ByVal DZWK As String = " ", Optional ByVal DORT As String = " ", Optional ByVal AKGR2K As String = " ", _
                                   Optional ByVal AKGR2L As String = " ", Optional ByVal BTITK As String = " ", Optional ByVal BTITL As String = " ", _
                                   Optional ByVal FTITK As String = " ", Optional ByVal FTITL As String = " ", Optional ByVal PERSTYPE As Integer = 20, Optional ByVal MandantID As Integer? = 0)


        tCmd.Parameters.Add(ds.GetNewParameter("PNR", PNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERNR", DVERNR))
        tCmd.Parameters.Add(ds.GetNewParameter("VONDAT", VONDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("IDENT", IDENT))
        tCmd.Parameters.Add(ds.GetNewParameter("FNAM", FNAME))
        tCmd.Parameters.Add(ds.GetNewParameter("VNAM", VNAM))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRK", AKGRK))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRL", AKGRL))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITK", ATITK))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITL", ATITL))
        tCmd.Parameters.Add(ds.GetNewParameter("GEBDAT", GEBDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("GESCHL", GESCHL))
        tCmd.Parameters.Add(ds.GetNewParameter("AKTPEN", AKTPEN))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSK", BEXALSK))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSL", BEXALSL))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNR", DSTNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRK", DSTNRK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZ", ORGBEZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ", PLZ))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT", ORT))
        tCmd.Parameters.Add(ds.GetNewParameter("STR", STR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZ", DSTNRZ))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZK", DSTNRZK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZZ", ORGBEZZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ2", PLZ2))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT2", ORT2))
        tCmd.Parameters.Add(ds.GetNewParameter("STR2", STR2))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXAUSM", BEXAUSM))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXARTK", BEXARTK))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERWG", DVERWG))
        tCmd.Parameters.Add(ds.GetNewParameter("DPOABWE", DPOABWE))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWVON", ABWVON))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWBIS", ABWBIS))
        tCmd.Parameters.Add(ds.GetNewParameter("EINDAT", EINDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("AUSDAT", AUSDAT))
        ' The parameter is named PENSDT while the argument is PENSDAT; the name has to match the
        ' placeholder in the stored SQL text.
        tCmd.Parameters.Add(ds.GetNewParameter("PENSDT", PENSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PKR", PKR))
        tCmd.Parameters.Add(ds.GetNewParameter("PKRK", PKRK))
        tCmd.Parameters.Add(ds.GetNewParameter("DZWK", DZWK))
        tCmd.Parameters.Add(ds.GetNewParameter("DORT", DORT))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2K", AKGR2K))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2L", AKGR2L))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITK", BTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITL", BTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITK", FTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITL", FTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("PERSTYPE", PERSTYPE))
        ' MandantID defaults to 0, so only an explicit Nothing sends DBNull.
        If MandantID.HasValue Then
            tCmd.Parameters.Add(ds.GetNewParameter("Mandant_ID", MandantID))
        Else
            tCmd.Parameters.Add(ds.GetNewParameter("Mandant_ID", DBNull.Value))
        End If

        tCmd.CommandText = My.Resources.BLL.sqlFMSInsert
        tCmd.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Same parameter set as InsertIntoIPA, bound the same way and run with the stored update text;
    ''' DVERNR defaults to "0" here.
    ''' </summary>
    Public Shared Sub UpdateFromIPA(ByVal ds As XMLStructure.TORTERIODataSource, ByVal tCmd As Common.DbCommand, ByVal PNR As String,
                                Optional ByVal DVERNR As String = "0", Optional ByVal VONDAT As String = " ",
                                Optional ByVal IDENT As String = " ", Optional ByVal FNAME As String = " ", Optional ByVal VNAM As String = " ", Optional ByVal AKGRK As String = " ",
                                Optional ByVal AKGRL As String = " ", Optional ByVal ATITK As String = " ", Optional ByVal ATITL As String = " ", Optional ByVal GEBDAT As String = " ",
                                Optional ByVal GESCHL As String = "M", Optional ByVal AKTPEN As String = " ", Optional ByVal BEXALSK As String = " ",
                                Optional ByVal BEXALSL As String = " ", Optional ByVal DSTNR As String = " ", Optional ByVal DSTNRK As String = " ",
                                Optional ByVal ORGBEZ As String = " ", Optional ByVal PLZ As String = " ", Optional ByVal ORT As String = " ",
                                Optional ByVal STR As String = " ", Optional ByVal DSTNRZ As String = " ", Optional ByVal DSTNRZK As String = " ",
                                Optional ByVal ORGBEZZ As String = " ", Optional ByVal PLZ2 As String = " ", Optional ByVal ORT2 As String = " ",
                                Optional ByVal STR2 As String = " ", Optional ByVal BEXAUSM As Integer = 0, Optional ByVal BEXARTK As String = " ",
                                Optional ByVal DVERWG As String = " ", Optional ByVal DPOABWE As String = " ", Optional ByVal ABWVON As String = " ",
                                Optional ByVal ABWBIS As String = " ", Optional ByVal EINDAT As String = " ", Optional ByVal AUSDAT As String = " ",
                                Optional ByVal PENSDAT As String = " ", Optional ByVal PKR As String = " ", Optional ByVal PKRK As String = " ", Optional ByVal DZWK As String = " ",
                                Optional ByVal DORT As String = " ", Optional ByVal AKGR2K As String = " ", Optional ByVal AKGR2L As String = " ", Optional ByVal BTITK As String = " ",
                                Optional ByVal BTITL As String = " ", Optional ByVal FTITK As String = " ", Optional ByVal FTITL As String = " ", Optional ByVal PERSTYPE As Integer = 20, Optional ByVal MandantID As Integer? = 0)
        tCmd.Parameters.Add(ds.GetNewParameter("PNR", PNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERNR", DVERNR))
        tCmd.Parameters.Add(ds.GetNewParameter("VONDAT", VONDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("IDENT", IDENT))
        tCmd.Parameters.Add(ds.GetNewParameter("FNAM", FNAME))
        tCmd.Parameters.Add(ds.GetNewParameter("VNAM", VNAM))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRK", AKGRK))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGRL", AKGRL))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITK", ATITK))
        tCmd.Parameters.Add(ds.GetNewParameter("ATITL", ATITL))
        tCmd.Parameters.Add(ds.GetNewParameter("GEBDAT", GEBDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("GESCHL", GESCHL))
        tCmd.Parameters.Add(ds.GetNewParameter("AKTPEN", AKTPEN))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSK", BEXALSK))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXALSL", BEXALSL))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNR", DSTNR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRK", DSTNRK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZ", ORGBEZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ", PLZ))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT", ORT))
        tCmd.Parameters.Add(ds.GetNewParameter("STR", STR))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZ", DSTNRZ))
        tCmd.Parameters.Add(ds.GetNewParameter("DSTNRZK", DSTNRZK))
        tCmd.Parameters.Add(ds.GetNewParameter("ORGBEZZ", ORGBEZZ))
        tCmd.Parameters.Add(ds.GetNewParameter("PLZ2", PLZ2))
        tCmd.Parameters.Add(ds.GetNewParameter("ORT2", ORT2))
        tCmd.Parameters.Add(ds.GetNewParameter("STR2", STR2))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXAUSM", BEXAUSM))
        tCmd.Parameters.Add(ds.GetNewParameter("BEXARTK", BEXARTK))
        tCmd.Parameters.Add(ds.GetNewParameter("DVERWG", DVERWG))
        tCmd.Parameters.Add(ds.GetNewParameter("DPOABWE", DPOABWE))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWVON", ABWVON))
        tCmd.Parameters.Add(ds.GetNewParameter("ABWBIS", ABWBIS))
        tCmd.Parameters.Add(ds.GetNewParameter("EINDAT", EINDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("AUSDAT", AUSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PENSDT", PENSDAT))
        tCmd.Parameters.Add(ds.GetNewParameter("PKR", PKR))
        tCmd.Parameters.Add(ds.GetNewParameter("PKRK", PKRK))
        tCmd.Parameters.Add(ds.GetNewParameter("DZWK", DZWK))
        tCmd.Parameters.Add(ds.GetNewParameter("DORT", DORT))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2K", AKGR2K))
        tCmd.Parameters.Add(ds.GetNewParameter("AKGR2L", AKGR2L))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITK", BTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("BTITL", BTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITK", FTITK))
        tCmd.Parameters.Add(ds.GetNewParameter("FTITL", FTITL))
        tCmd.Parameters.Add(ds.GetNewParameter("PERSTYPE", PERSTYPE))
        If MandantID.HasValue Then
            tCmd.Parameters.Add(ds.GetNewParameter("Mandant_ID", MandantID))
        Else
            tCmd.Parameters.Add(ds.GetNewParameter("Mandant_ID", DBNull.Value))
        End If

        tCmd.CommandText = My.Resources.BLL.sqlFMSUpdate

        Dim rev As Integer = tCmd.ExecuteNonQuery()

    End Sub


    ''' <summary>
    ''' Wraps the whole RBI.Q_MIETFLAECHE view in a DataSet as a table named "Mietenliste".
    ''' </summary>
    Public Shared Function GetMietenlisteUniverse(ByVal ds As XMLStructure.TORTERIODataSource) As DataSet
        Dim out As New DataSet
        Dim dt_out As DataTable
        dt_out = ds.RunQuery("select * from RBI.Q_MIETFLAECHE")
        dt_out.TableName = "Mietenliste"
        out.Tables.Add(dt_out)

        Return out
    End Function

    ''' <summary>
    ''' Lists every placed person for the given versions and rooms whose RKV_ID starts with one of
    ''' the 14-character gesID values. For each person's room, freieAP counts distinct free desks
    ''' and anzahlAP all distinct desks, both keyed as "raumnr-desk" and 0 when absent. No return
    ''' type is declared, so the table is returned as Object.
    ''' </summary>
    Public Shared Function GetDetailBelegInfoPublish(ByVal ds As XMLStructure.TORTERIODataSource, ByVal gesID As String, ByVal dVersID_SQLIn As String)
        Dim query As String = "SELECT 
					T_FM_BELEGPERS.VERSION_ID,T_FM_ABTEILUNG.NAME_KURZ AS ABTEILUNG,  Replace(T_FM_ABTEILUNG.NAME_LANG,'<BR>','') AS ABTEILUNG_LANG,T_FM_BELEGPERS.UABTEILUNG,T_FM_BELEGPERS.FUNKTION,T_FM_BELEGPERS.DESK,
					CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_FM_BELEGPERS.IDENT ELSE '*** FREIER AP (' + T_FM_BELEGPERS.IDENT + ') ***' END AS [NAME],T_FM_BELEGPERS.RAUMNR, T_FM_RAUMTYP.[NAME] AS RNAME, T_FM_RAUMTYP.M2, 
					T_FM_BELEGPERS_RAUM.RKV_ID AS RAUM_ID, T_FM_ABTEILUNG.DIREKTION,T_FM_VERSION.NAME AS DVERSNAME,T_FM_VERSION.VERSION AS VERSION,T_FM_VERSION.ID AS DVERSID,
					T_FMS_PERSON.PKRK,T_FMS_PERSON.BEXAUSM,T_FMS_PERSON.FNAM,T_FMS_PERSON.VNAM
					 ,isnull(xx.DeskCount,0) as freieAP,isnull(apcnt.APCount,0) as anzahlAP,T_FMS_Person.dstnrzk,T_FMS_Person.dstnrk,ex.beschaeftigungsart   FROM T_FM_BELEGPERS 

					LEFT JOIN T_FM_BELEGPERS_RAUM ON T_FM_BELEGPERS.RAUMNR = T_FM_BELEGPERS_RAUM.RAUMNR AND T_FM_BELEGPERS.VERSION_ID=T_FM_BELEGPERS_RAUM.VERSION_ID
					LEFT JOIN T_FM_RAUMTYP ON T_FM_BELEGPERS_RAUM.RAUMTYP = T_FM_RAUMTYP.ID
					LEFT JOIN T_FM_ABTEILUNG ON T_FM_BELEGPERS.ABT_ID = T_FM_ABTEILUNG.ID
					LEFT JOIN T_FM_VERSION ON T_FM_BELEGPERS.VERSION_ID=T_FM_VERSION.ID
					LEFT JOIN T_FMS_PERSON ON T_FM_BELEGPERS.PNR = T_FMS_PERSON.PNR AND T_FM_BELEGPERS.DVERNR = T_FMS_PERSON.DVERNR
					left join (select  COUNT(distinct (convert(varchar(10),db.raumnr) + '-' + convert(varchar(10),desk))) as DeskCount,db.VERSION_ID,db.RAUMNR
								from T_FM_BELEGPERS as db
								inner join T_FM_BELEGPERS_RAUM as dbr on db.RAUMNR = dbr.RAUMNR and dbr.VERSION_ID = db.VERSION_ID
								where db.APFREI <> 0 and db.RAUMNR <> 0 
								group by db.version_id,db.RAUMNR,dbr.RKV_ID
					) as xx on T_FM_BELEGPERS.raumnr = xx.raumnr and T_FM_BELEGPERS.version_id = xx.version_id
					left join 
					(
						select  COUNT(distinct (convert(varchar(10),db.raumnr) + '-' + convert(varchar(10),desk))) as APCount,db.VERSION_ID,db.RAUMNR
						from T_FM_BELEGPERS as db
						inner join T_FM_BELEGPERS_RAUM as dbr on db.RAUMNR = dbr.RAUMNR and dbr.VERSION_ID = db.VERSION_ID
						where db.RAUMNR <> 0 
						group by db.version_id,db.RAUMNR,dbr.RKV_ID
					) as apcnt on T_FM_BELEGPERS.raumnr = apcnt.raumnr and T_FM_BELEGPERS.version_id = apcnt.version_id
					left join T_FMS_PERSON_EXTENDED ex on ex.pnr=t_fms_person.pnr
					WHERE 
					T_FM_BELEGPERS.VERSION_ID IN (@dvers) AND
					T_FM_BELEGPERS.RaumNr>0 AND 
					NOT (T_FM_BELEGPERS_RAUM.RKV_ID is NULL) AND LEFT(T_FM_BELEGPERS_RAUM.RKV_ID,14)  in (@gesid)
 
					ORDER BY 
					T_FM_BELEGPERS_RAUM.RKV_ID, T_FM_BELEGPERS.FNAM, T_FM_BELEGPERS.VNAM;"
        Dim params As New List(Of Common.DbParameter)
        ' @gesid is replaced before @dvers; the generated names @gi0… and @dv0… contain neither
        ' placeholder, so the second Replace cannot touch the first one's output.
        query = query.Replace("@gesid", BindInList(ds, "@gi", gesID, params))
        query = query.Replace("@dvers", BindInList(ds, "@dv", dVersID_SQLIn, params))

        Return ds.RunQuery(query, params.ToArray())
    End Function
    ''' <summary>
    ''' Publishes occupied desks (APFREI = 0) with phone directory data for the given person
    ''' versions, limited both by the room's 14-character prefix and by the person row's own RKV_ID.
    ''' DISTINCT in the inner query drops rows the left joins duplicate, and the result is ordered
    ''' by NAME.
    ''' </summary>
    Public Shared Function GetAPPublish(ByVal ds As XMLStructure.TORTERIODataSource, ByVal liegobj As String, ByVal gesid As String, ByVal dvers As String)
        Dim query As String = ""
        query = query & "SELECT * FROM" & vbNewLine
        query = query & "(" & vbNewLine
        query = query & "SELECT DISTINCT    " & vbNewLine
        query = query & "T_FM_ABTEILUNG.NAME_KURZ AS ABTEILUNG, T_FM_BELEGPERS.UABTEILUNG, T_FM_BELEGPERS.FUNKTION, " & vbNewLine
        query = query & "T_FM_BELEGPERS.DESK, " & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_FM_BELEGPERS.IDENT ELSE '*** FREIER AP ***' END AS [NAME]," & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_FM_BELEGPERS.FNAM ELSE '*** FREIER AP ***' END AS [FNAM]," & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_FM_BELEGPERS.VNAM ELSE '' END AS [VNAM]," & vbNewLine
        query = query & "T_FM_BELEGPERS.RAUMNR, " & vbNewLine
        query = query & "T_FM_BELEGPERS.RKV_ID AS RAUM_ID, " & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_telvz_vwMitarbeiterErw.hauptnrbez ELSE '' END AS hauptnrbez, " & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN Replace(T_telvz_vwMitarbeiterErw.klappe,' ','') ELSE '' END AS klappe, " & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_telvz_vwMitarbeiterErw.handy ELSE '' END AS handy, " & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_telvz_vwMitarbeiterErw.email ELSE '' END AS email," & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_FMS_PERSON.BEXAUSM ELSE 0 END AS BEXAUSM," & vbNewLine
        query = query & "CASE WHEN T_FM_BELEGPERS.APFREI=0 THEN T_FMS_PERSON.PKRK ELSE '' END AS PKRK," & vbNewLine
        query = query & "QRR_RAUM.TUERSNR," & vbNewLine
        query = query & "T_FM_VERSION.NAME AS DVERSNAME,T_FM_VERSION.VERSION AS VERSION,T_FM_VERSION.ID AS DVERSID" & vbNewLine
        query = query & ",apraum.raumnummer,apraum.tischnummer,APRaum.ap_rkv_id,ex.beschaeftigungsart" & vbNewLine
        query = query & "FROM" & vbNewLine
        query = query & "T_FM_BELEGPERS " & vbNewLine
        query = query & "LEFT JOIN T_telvz_vwMitarbeiterErw ON T_FM_BELEGPERS.PNR = T_telvz_vwMitarbeiterErw.id " & vbNewLine
        query = query & "LEFT JOIN T_FM_BELEGPERS_RAUM ON T_FM_BELEGPERS.RAUMNR = T_FM_BELEGPERS_RAUM.RAUMNR AND T_FM_BELEGPERS.VERSION_ID=T_FM_BELEGPERS_RAUM.VERSION_ID" & vbNewLine
        query = query & "LEFT JOIN T_FM_ABTEILUNG ON T_FM_BELEGPERS.ABT_ID=T_FM_ABTEILUNG.ID" & vbNewLine
        query = query & "LEFT JOIN T_FM_VERSION ON T_FM_BELEGPERS.VERSION_ID=T_FM_VERSION.ID" & vbNewLine
        query = query & "LEFT JOIN T_FMS_PERSON ON T_FM_BELEGPERS.PNR=T_FMS_PERSON.PNR AND T_FM_BELEGPERS.DVERNR=T_FMS_PERSON.DVERNR" & vbNewLine
        query = query & "LEFT JOIN QRR_RAUM ON T_FM_BELEGPERS_RAUM.RKV_ID = QRR_RAUM.RKV_ID" & vbNewLine
        ' Room and desk numbers from T_FM_BELEGPERS_AP are matched by number and version here,
        ' whereas GetBelegungFromRoom matches them by door number.
        query = query & "left join T_FM_BELEGPERS_AP APRaum on Apraum.raumnummer = T_FM_BELEGPERS.Raumnr and APRaum.TischNummer = T_FM_BELEGPERS.DESK and apraum.versionid=T_FM_BELEGPERS.VERSION_ID" & vbNewLine
        query = query & "left join T_FMS_PERSON_EXTENDED ex on ex.pnr=T_FMS_PERSON.pnr" & vbNewLine
        query = query & "WHERE " & vbNewLine
        query = query & "T_FM_BELEGPERS.RaumNr>0 AND " & vbNewLine
        query = query & "Left(T_FM_BELEGPERS_RAUM.RKV_ID,14) IN (@gesid) AND" & vbNewLine
        query = query & "T_FM_BELEGPERS.RKV_ID IN (@liegobj) AND" & vbNewLine
        query = query & "T_FM_BELEGPERS.VERSION_ID in (@dvers)" & vbNewLine
        query = query & "and    T_FM_BELEGPERS.APFREi = 0" & vbNewLine
        query = query & ") AS XX" & vbNewLine
        query = query & "ORDER BY " & vbNewLine
        query = query & "--T_FM_BELEGPERS_RAUM.RKV_ID;" & vbNewLine
        query = query & "XX.NAME" & vbNewLine
        Dim params As New List(Of Common.DbParameter)
        query = query.Replace("@liegobj", BindInList(ds, "@lo", liegobj, params))
        query = query.Replace("@gesid", BindInList(ds, "@gi", gesid, params))
        query = query.Replace("@dvers", BindInList(ds, "@dv", dvers, params))
        Return ds.RunQuery(query, params.ToArray())
    End Function
    ''' <summary>
    ''' Lists the area assignments of one area version for rooms whose RKV_ID starts with one of the
    ''' gesid values, with department and version names.
    ''' </summary>
    Public Shared Function GetGBelegInfoPublish(ByVal ds As XMLStructure.TORTERIODataSource, ByVal gesid As String, ByVal gVersID As String, ByVal objid As String)
        Dim query As String = "SELECT T_FM_ABTEILUNG.NAME_KURZ, Replace(T_FM_ABTEILUNG.NAME_LANG,'<BR>','') AS [NAME] , T_FM_BELEGFLAECHE.RKV_ID AS RKV_KEY,
				T_FM_ABTEILUNG.Direktion,T_FM_VERSION.NAME AS GVERSNAME,T_FM_VERSION.VERSION AS VERSION,T_FM_VERSION.ID AS GVERSID 
				FROM T_FM_BELEGFLAECHE 
				INNER JOIN T_FM_ABTEILUNG ON T_FM_BELEGFLAECHE.BELEG_ID = T_FM_ABTEILUNG.ID  
				INNER JOIN T_FM_VERSION ON T_FM_BELEGFLAECHE.VERS_ID = T_FM_VERSION.ID
				WHERE Left(T_FM_BELEGFLAECHE.RKV_ID,14) in (@gesid) 
				AND T_FM_BELEGFLAECHE.VERS_ID=@vers
				ORDER BY T_FM_BELEGFLAECHE.RKV_ID;"

        Dim params As New List(Of Common.DbParameter)
        query = query.Replace("@gesid", BindInList(ds, "@gi", gesid, params))
        ' gVersID is bound through BindInList as well, so @vers becomes @gv0 for a single ID.
        query = query.Replace("@vers", BindInList(ds, "@gv", gVersID, params))
        query = query.Replace("@objid", objid)
        Return ds.RunQuery(query, params.ToArray())
    End Function

    ''' <summary>
    ''' Formats a department display name from a configurable template in which {0} is the long name
    ''' with &lt;BR&gt; removed, {1} the short name and {2} the ID. Example with "{0} ({1})":
    ''' "Bau&lt;BR&gt;Planung", "BP" and 12 give "BauPlanung (BP)".
    ''' </summary>
    Public Shared Function GetFormattedAbteilungsString(dr As DataRow, abtNameLangColumn As String, abtNameKurzColumn As String, abtIdColumn As String) As String
        Dim sAbtName As String = PropertyService.Get(Of String)("RKVView.BelegMan.AbteilungenNameLangTemplate", "{0} ({1})")
        Dim abtname As String = dr(abtNameLangColumn).ToString.Replace("<BR>", "")
        Dim abtnameKurz As String = dr(abtNameKurzColumn).ToString
        Dim abtId As String = dr(abtIdColumn).ToString
        Return String.Format(sAbtName, abtname, abtnameKurz, abtId)
    End Function

    ''' <summary>
    ''' True when a row in the same version and room already uses newDeskNumber; the row itself
    ''' counts if its desk already equals that number. An unknown rowId makes Rows(0) throw.
    ''' </summary>
    Public Shared Function ExistsDeskNumber(ds As XMLStructure.TORTERIODataSource, rowId As Integer, newDeskNumber As Integer) As Boolean
        Dim dt As DataTable = ds.RunQuery("select * from t_fm_belegpers where row_id=@rowid", New Common.DbParameter() {ds.GetNewParameter("@rowid", rowId)})
        Dim dr As DataRow = dt.Rows(0)

        Dim params As New List(Of Common.DbParameter)
        params.Add(ds.GetNewParameter("@versid", dr("VERSION_ID")))
        params.Add(ds.GetNewParameter("@raumnr", dr("RAUMNR")))
        params.Add(ds.GetNewParameter("@newdesk", newDeskNumber))

        Dim existing As Object = ds.GetValue("select row_id from t_fm_belegpers where version_id = @versid and raumnr = @raumnr and desk = @newdesk", params.ToArray())
        Return existing IsNot Nothing
    End Function

    ''' <summary>
    ''' Renumbers the desk of the given row and of every other row in the same version and room on
    ''' the old desk, so all persons sharing a desk move together. Checking ExistsDeskNumber first
    ''' keeps the move from merging into an occupied desk.
    ''' </summary>
    Public Shared Sub ChangeDeskNumber(ds As XMLStructure.TORTERIODataSource, rowId As Integer, newDeskNumber As Integer)
        Dim dt As DataTable = ds.RunQuery("select * from t_fm_belegpers where row_id=@rowid", New Common.DbParameter() {ds.GetNewParameter("@rowid", rowId)})
        Dim dr As DataRow = dt.Rows(0)

        Dim params As New List(Of Common.DbParameter)
        params.Add(ds.GetNewParameter("@versid", dr("VERSION_ID")))
        params.Add(ds.GetNewParameter("@raumnr", dr("RAUMNR")))
        params.Add(ds.GetNewParameter("@olddesk", dr("DESK")))
        params.Add(ds.GetNewParameter("@newdesk", newDeskNumber))

        ds.ExcecuteNonQuery("update t_fm_belegpers set desk=@newdesk where version_id = @versid and raumnr = @raumnr and desk = @olddesk", params.ToArray())
    End Sub

    ''' <summary>
    ''' Returns the stored desk symbol positions of one DWF drawing for the listed versions, joined
    ''' to the persons on each desk and to the room's RKV_ID. TISCHNUMMER is compared with
    ''' lower(bel.DESK).
    ''' </summary>
    Public Shared Function GetApPositions(ByVal ds As XMLStructure.TORTERIODataSource, ByVal dwfName As String, versionID As String) As DataTable
        Dim params As New List(Of Common.DbParameter)
        params.Add(ds.GetNewParameter("@dwfname", dwfName))
        Dim query As String = String.Format("
													select pos.*, bel.*, raum.RKV_ID RKVIDRAUM  from [dbo].[T_FM_BELEGPERS_AP_POSITION] pos
													inner join T_FM_BELEGPERS bel on pos.RAUMNUMMER = bel.RAUMNR and pos.VERSIONID = bel.VERSION_ID and pos.TISCHNUMMER = lower(bel.DESK) and pos.RAUMNUMMER = lower(bel.RAUMNR)
													inner join T_FM_BELEGPERS_RAUM raum on bel.VERSION_ID = raum.VERSION_ID and bel.RAUMNR = raum.RAUMNR
													where [DWF_NAME] = @dwfname and VERSIONID in ({0})
", BindInList(ds, "@vi", versionID, params))

        Return ds.RunQuery(query, params.ToArray())
    End Function

    ''' <summary>
    ''' Stores a new desk symbol position for a drawing. DWG_PATH is the directory of the DWG path,
    ''' while DWG_NAME and DWF_NAME are built from the XML file name. The current user must be set,
    ''' as its ID is read without a check.
    ''' </summary>
    Public Shared Sub InsertAPPosition(ByVal ds As XMLStructure.TORTERIODataSource, ByVal doc As XMLStructure.XMLDocument.XMLDoc, ByVal x As Double, ByVal y As Double, ByVal raumNr As String, ByVal tischNr As String, ByVal versionId As String, _
                                   ByVal rotation As Double, ByVal scale As Integer, ByVal symboleName As String, ByVal zuRkvID As String, Optional posUid As Guid = Nothing, Optional zuGewerkId As Integer = 49)

        Dim dwgPath As String = doc.DWGPath
        Dim dwgFile As String = String.Empty
        Dim dwgName As String = String.Empty

        Dim xmlPath As String = doc.XMLPath
        Dim dwfFile As String = String.Empty
        Dim dwfName As String = String.Empty
        If dwgPath <> String.Empty Then
            dwgFile = System.IO.Path.GetDirectoryName(dwgPath)
            dwgName = System.IO.Path.GetFileNameWithoutExtension(xmlPath) & ".dwg"
        End If
        If xmlPath <> String.Empty Then
            dwfFile = System.IO.Path.GetDirectoryName(xmlPath)
            dwfName = System.IO.Path.GetFileNameWithoutExtension(xmlPath)
            ' The XML name loses two extensions before ".dwf" is added. Example: "plan.dwf.xml"
            ' becomes "plan.dwf", then "plan", then "plan.dwf".
            dwfName = System.IO.Path.GetFileNameWithoutExtension(dwfName) & ".dwf"
        End If

        Dim newUid As Guid = posUid
        ' An omitted posUid arrives as Guid.Empty, so a new GUID is generated for it.
        If newUid = Nothing OrElse newUid = Guid.Empty Then
            newUid = Guid.NewGuid
        End If

        Dim im As New InsertUpateManager(ds, "DBO.T_FM_BELEGPERS_AP_POSITION")
        im.AddDataParameter("POS_UID", newUid)
        im.AddDataParameter("RAUMNUMMER", raumNr)
        im.AddDataParameter("TISCHNUMMER", tischNr)
        im.AddDataParameter("VERSIONID", versionId)
        im.AddDataParameter("DWG_PATH", dwgFile)
        im.AddDataParameter("DWG_NAME", dwgName)
        im.AddDataParameter("DWF_PATH", dwfFile)
        im.AddDataParameter("DWF_NAME", dwfName)
        im.AddDataParameter("X", x)
        im.AddDataParameter("Y", y)
        im.AddDataParameter("Z", 0)
        im.AddDataParameter("COORD_SYSTEM", "GG")
        im.AddDataParameter("ZU_RKV_ID", zuRkvID)
        im.AddDataParameter("ZU_RKV_GEWERK_ID", zuGewerkId)
        im.AddDataParameter("Z_REL", 0)
        im.AddDataParameter("ROTATION", rotation)
        im.AddDataParameter("SYMBOL_NAME", symboleName)
        im.AddDataParameter("SCALE", scale)
        im.AddDataParameter("TEXTSCALE", 1)
        im.AddDataParameter("CRUID", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        im.AddDataParameter("CHUID", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        im.AddDataParameter("CRDAT", Now)
        im.AddDataParameter("CHDAT", Now)
        im.PerformInsert()

    End Sub

    ''' <summary>
    ''' Updates only X, Y and the change stamp of the position with this POS_UID.
    ''' </summary>
    Public Shared Sub UpdateAPPosition(ds As XMLStructure.TORTERIODataSource, posUid As Guid, x As Double, y As Double)
        Dim im As New InsertUpateManager(ds, "DBO.T_FM_BELEGPERS_AP_POSITION")
        im.AddDataParameter("X", x)
        im.AddDataParameter("Y", y)
        im.AddDataParameter("CHUID", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        im.AddDataParameter("CHDAT", Now)
        im.AddWhereParameter("POS_UID", posUid)
        im.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Updates only the rotation and the change stamp of the position with this POS_UID.
    ''' </summary>
    Public Shared Sub UpdateAPPositionRot(ds As XMLStructure.TORTERIODataSource, posUid As Guid, rotation As Double)
        Dim im As New InsertUpateManager(ds, "DBO.T_FM_BELEGPERS_AP_POSITION")
        im.AddDataParameter("ROTATION", rotation)
        im.AddDataParameter("CHUID", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        im.AddDataParameter("CHDAT", Now)
        im.AddWhereParameter("POS_UID", posUid)
        im.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Changes the stored desk number; since GetApPositions joins on TISCHNUMMER, this also changes
    ''' which persons the position is shown with.
    ''' </summary>
    Public Shared Sub UpdateAPDesk(ds As XMLStructure.TORTERIODataSource, posUid As Guid, deskNumber As String)
        Dim im As New InsertUpateManager(ds, "DBO.T_FM_BELEGPERS_AP_POSITION")
        im.AddDataParameter("TISCHNUMMER", deskNumber)
        im.AddDataParameter("CHUID", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        im.AddDataParameter("CHDAT", Now)
        im.AddWhereParameter("POS_UID", posUid)
        im.PerformUpdate()
    End Sub

    ''' <summary>
    ''' A Nothing posUid returns at once; otherwise the position with that POS_UID is removed.
    ''' </summary>
    Public Shared Sub DeleteAPPosition(ds As XMLStructure.TORTERIODataSource, posUid As Guid?)
        If posUid Is Nothing Then Exit Sub
        ds.ExcecuteNonQuery("DELETE FROM DBO.T_FM_BELEGPERS_AP_POSITION where pos_uid=@posid", New Common.DbParameter() {ds.GetNewParameter("posid", posUid)})
    End Sub
    ''' <summary>
    ''' Removes every stored position of one version.
    ''' </summary>
    Public Shared Sub DeleteAPPositionByVersion(ds As XMLStructure.TORTERIODataSource, version As Integer)
        ds.ExcecuteNonQuery("DELETE FROM DBO.T_FM_BELEGPERS_AP_POSITION where VERSIONID=@versid", New Common.DbParameter() {ds.GetNewParameter("versid", version)})
    End Sub

    ''' <summary>
    ''' Copies every position row of sourceVersion into destVersion, keeping drawing, coordinates
    ''' and the original creator and change stamps; POS_UID is not in the column list, so the copies
    ''' get whatever the table supplies for it.
    ''' </summary>
    Public Shared Sub CopyAPPositionVersion(ds As XMLStructure.TORTERIODataSource, sourceVersion As Integer, destVersion As Integer)
        ds.ExcecuteNonQuery("
													insert into [dbo].[T_FM_BELEGPERS_AP_POSITION] ([RAUMNUMMER],[TISCHNUMMER],[VERSIONID],[DWG_PATH],[DWG_NAME],[DWF_PATH],[DWF_NAME],[X],[Y],[Z],[COORD_SYSTEM],[ZU_RKV_ID],[ZU_RKV_GEWERK_ID],[Z_REL],[ROTATION],[SYMBOL_NAME],[SCALE],[TEXTSCALE],[CRUID],[CHUID],[CRDAT],[CHDAT])
													SELECT 
													[RAUMNUMMER],[TISCHNUMMER],@destversid,[DWG_PATH],[DWG_NAME],[DWF_PATH],[DWF_NAME],[X],[Y],[Z],[COORD_SYSTEM],[ZU_RKV_ID],[ZU_RKV_GEWERK_ID],[Z_REL],[ROTATION],[SYMBOL_NAME],[SCALE],[TEXTSCALE],[CRUID],[CHUID],[CRDAT],[CHDAT]
													FROM [dbo].[T_FM_BELEGPERS_AP_POSITION]
													WHERE VERSIONID = @sourversid
", New Common.DbParameter() {ds.GetNewParameter("sourversid", sourceVersion), ds.GetNewParameter("destversid", destVersion)})
    End Sub

    Private Shared Function BindInList(ByVal ds As XMLStructure.TORTERIODataSource, ByVal prefix As String, ByVal list As String, ByVal params As List(Of Common.DbParameter)) As String
        Dim names As New List(Of String)
        Dim text As String = If(list, String.Empty)
        Dim i As Integer = 0
        While i < text.Length
            ' Whitespace and extra commas before an entry are skipped, so ",,1" yields a single
            ' entry and empty entries are never bound.
            While i < text.Length AndAlso (Char.IsWhiteSpace(text(i)) OrElse text(i) = ","c)
                i += 1
            End While
            If i >= text.Length Then Exit While
            Dim value As Object
            ' An entry is quoted when it starts with ' or with N' or n'; an N followed by anything
            ' else starts a bare token.
            If text(i) = "'"c OrElse ((text(i) = "N"c OrElse text(i) = "n"c) AndAlso i + 1 < text.Length AndAlso text(i + 1) = "'"c) Then
                If text(i) <> "'"c Then i += 1
                i += 1
                Dim sb As New System.Text.StringBuilder
                While i < text.Length
                    If text(i) = "'"c Then
                        ' Two quotes inside a quoted entry stand for one quote, while a single
                        ' quote ends it; an unterminated quote takes the rest of the text.
                        If i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                            sb.Append("'"c)
                            i += 2
                        Else
                            i += 1
                            Exit While
                        End If
                    Else
                        sb.Append(text(i))
                        i += 1
                    End If
                End While
                value = sb.ToString
            Else
                Dim start As Integer = i
                While i < text.Length AndAlso text(i) <> ","c
                    i += 1
                End While
                Dim token As String = text.Substring(start, i - start).Trim
                Dim number As Integer
                ' Example: "42" becomes the Integer 42, while "4.2" or "x1" stay strings.
                If Integer.TryParse(token, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, number) Then
                    value = number
                Else
                    value = token
                End If
            End If
            ' Anything after a closing quote up to the next comma is ignored, so 'a'b yields "a".
            While i < text.Length AndAlso text(i) <> ","c
                i += 1
            End While
            ' Names restart at 0 on every call, so each list in one query needs its own prefix.
            Dim name As String = prefix & names.Count.ToString(System.Globalization.CultureInfo.InvariantCulture)
            params.Add(ds.GetNewParameter(name, value))
            names.Add(name)
        End While
        Return String.Join(",", names)
    End Function

End Class
