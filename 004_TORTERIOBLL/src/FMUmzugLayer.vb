' Shared data-access helpers over a TORTERIODataSource that read and write the T_UM_ tables:
' Anlageklasse codes, projects and their per-project versions, the A_ and Z_ Orte lists,
' Uebeinheiten rows, inventory version rows and Sonderinventar records. Nearly every public method
' follows one pattern. It notes the connection state, opens the connection, builds a DbCommand
' from ds.Connection and runs it. It then closes the connection only if it was not open before, so
' a caller that opened it first keeps it open across several calls. Exceptions are caught and
' dropped there, so failure shows only as Nothing, 0 or an unchanged table.
' InsertUpdateSonderinventar instead works on a command the caller supplies and lets errors
' propagate.
Imports System.Data.Common
Imports TORTERIO.XMLStructure
''' <summary>
''' Holds no state: all members are Shared and each takes the data source explicitly, so calls share
''' a connection only through ds and need no set-up order.
''' </summary>
Public Class FMUmzugLayer
    ''' <summary>
    ''' Returns every row of t_um_anlageklasse, or Nothing when the query throws, since the
    ''' exception is swallowed and dt keeps its initial value.
    ''' </summary>
    Public Shared Function GetAllAnlagenklasse(ds As TORTERIODataSource) As DataTable
        Dim dt As DataTable = Nothing
        Dim constate As ConnectionState
        Try
            ' The state is read before OpenConnection so the Finally block can tell whether this
            ' call or the caller opened the connection.
            constate = ds.Connection.State
            ds.OpenConnection()
            Dim tsql As String = "select * from t_um_anlageklasse"
            dt = ds.RunQuery(tsql)
        Catch ex As Exception
        Finally
            ' Closing only when the connection was not already open leaves a caller's open
            ' connection usable for its next call.
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reports whether the given class code already exists in t_um_anlageklasse. retvalue starts
    ''' True, so any error, including a failed open, yields True and the code is treated as taken.
    ''' </summary>
    Public Shared Function IsAnlagenklasseUsed(ds As TORTERIODataSource, Anlageklasse As String) As Boolean
        Dim retvalue As Boolean = True
        Dim constate As ConnectionState
        Try
            constate = ds.Connection.State
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            tCmd.CommandText = "select anlkl from t_um_anlageklasse where anlkl=@anlkl"
            tCmd.Parameters.Add(ds.GetNewParameter("anlkl", Anlageklasse))
            ' Using disposes the command even when ExecuteScalar throws.
            Using tCmd
                ' ExecuteScalar returns Nothing when no row matches, so a matching row gives True
                ' and none gives False.
                retvalue = tCmd.ExecuteScalar IsNot Nothing
            End Using
        Catch ex As Exception
        Finally
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return retvalue
    End Function
    ''' <summary>
    ''' Sets the description of one class code; errors are swallowed, so the caller gets no sign
    ''' when no row changed.
    ''' </summary>
    Public Shared Sub UpdateAnlagenklasse(ds As TORTERIODataSource, Bezeichnung As String, Anlageklasse As String)
        ' Unlike the readers above, the state is read outside the Try, so a null ds throws to the
        ' caller here instead of being swallowed.
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "update t_fm_anlageklasse set bez=@bez where AnlKl =@anlkl"
            tCmd.CommandText = tSQL
            tCmd.Parameters.Add(ds.GetNewParameter("bez", Bezeichnung))
            tCmd.Parameters.Add(ds.GetNewParameter("anlkl", Anlageklasse))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            ' The success path closes here and the Catch repeats the same check, so the connection
            ' is released on both paths without a Finally block.
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the row for the class code; no check against other tables is made here.
    ''' </summary>
    Public Shared Sub DeleteAnlagenklasse(ds As TORTERIODataSource, Anlageklasse As String)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "delete from  t_um_anlageklasse where AnlKl =@anlkl"
            tCmd.CommandText = tSQL
            tCmd.Parameters.Add(ds.GetNewParameter("anlkl", Anlageklasse))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Inserts a class code with its description; the confirmation box appears only when the insert
    ''' ran without throwing, and after the connection has already been closed.
    ''' </summary>
    Public Shared Sub InsertAnlagenklasse(ds As TORTERIODataSource, Bezeichnung As String, Anlageklasse As String)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "insert into t_um_anlageklasse (anlkl,bezeichnung) values (@anlkl,@bez)"
            tCmd.CommandText = tSQL
            tCmd.Parameters.Add(ds.GetNewParameter("anlkl", Anlageklasse))
            tCmd.Parameters.Add(ds.GetNewParameter("bez", Bezeichnung))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
            MsgBox("Speicherung erfolgreich!", MsgBoxStyle.Information)
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Creates a project row and returns its new P_ID, or 0 when anything throws because the
    ''' function result is then never assigned.
    ''' </summary>
    Public Shared Function InsertProject(ds As TORTERIODataSource, Name As String, Desc As String, MaxApTag As Integer, APTol As Integer, AVers As Integer, ZVers As Integer, Reihung As Integer) As Integer
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            ' The next id is the current maximum plus one: a highest P_ID of 7 gives 8, and an
            ' empty table, where MAX yields DBNull, gives 1.
            tCmd.CommandText = "SELECT Max(P_ID) FROM T_UM_PROJEKTE"
            Dim lMax As Object = tCmd.ExecuteScalar
            If lMax Is Nothing OrElse IsDBNull(lMax) Then lMax = 0
            lMax += 1
            Dim tSQL As String = "insert into t_um_projekte (P_ID,P_BEZEICHNUNG,P_BESCHREIBUNG,P_MAX_AP_TAG,P_AP_TOLERANZ,P_A_VERSION,P_Z_VERSION,P_REIHUNG) VALUES "
            ' Only the Integer values are concatenated into the text; name and description go
            ' through parameters so their quotes and characters reach the database unchanged.
            tSQL &= "(" & lMax & ",@name,@desc," & MaxApTag & "," & APTol & "," & AVers & "," & ZVers & "," & Reihung & ")"
            tCmd.CommandText = tSQL
            tCmd.Parameters.Add(ds.GetNewParameter("name", Name))
            tCmd.Parameters.Add(ds.GetNewParameter("desc", Desc))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            ' Assigning the function name sets the return value while still letting the close
            ' below run before the function exits.
            InsertProject = CInt(lMax)
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overwrites all editable fields of the project identified by ID; an ID that matches no row
    ''' changes nothing and raises no error.
    ''' </summary>
    Public Shared Sub UpdateProject(ds As TORTERIODataSource, ID As Integer, Name As String, Desc As String, MaxApTag As Integer, APTol As Integer, AVers As Integer, ZVers As Integer, Reihung As Integer)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "update t_um_projekte set P_BEZEICHNUNG=@name, P_BESCHREIBUNG=@desc,P_MAX_AP_TAG=" & MaxApTag
            tSQL &= ",P_AP_TOLERANZ=" & APTol & ",P_A_VERSION=" & AVers & ",P_Z_VERSION=" & ZVers & ",P_REIHUNG=" & Reihung
            tSQL &= " WHERE P_ID=" & ID
            tCmd.CommandText = tSQL
            tCmd.Parameters.Add(ds.GetNewParameter("name", Name))
            tCmd.Parameters.Add(ds.GetNewParameter("desc", Desc))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Adds a version under project PID and returns its V_ID, or 0 on error; version numbers are
    ''' counted per project, not across the table.
    ''' </summary>
    Public Shared Function InsertVersion(ds As TORTERIODataSource, PID As Integer, Name As String, Desc As String, Gebucht As Boolean, AN_Datum As Date, TR_BEGIN As Date, MaxApTag As Integer, APTol As Integer, Reihung As Integer) As Integer
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            ' Restricting MAX to this P_ID means project 3 with versions 1 and 2 gets version 3,
            ' while another project's first version gets 1.
            tCmd.CommandText = "SELECT Max(V_ID) FROM T_UM_VERSIONEN WHERE P_ID=" & PID
            Dim lMax As Object = tCmd.ExecuteScalar
            If lMax Is Nothing OrElse IsDBNull(lMax) Then lMax = 0
            lMax += 1
            Dim tSQL As String = "insert into t_um_versionen (V_ID,P_ID,V_BEZEICHNUNG,V_NOTIZ,V_GEBUCHT,V_AN_DATUM,V_AEND_DATUM,V_TR_BEGINN,V_MAX_AP_TAG,V_AP_TOLERANZ,V_REIHUNG) VALUES "
            tSQL &= "(" & lMax & "," & PID & ",@name,@desc,@gebucht,@andatum,@aenddatum,@trbegin," & MaxApTag & "," & APTol & "," & Reihung & ")"
            tCmd.CommandText = tSQL
            ' Clears any parameters before binding, since the same command object has just run the
            ' MAX query.
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("name", Name))
            tCmd.Parameters.Add(ds.GetNewParameter("desc", Desc))
            tCmd.Parameters.Add(ds.GetNewParameter("gebucht", Gebucht))
            tCmd.Parameters.Add(ds.GetNewParameter("andatum", AN_Datum))
            ' The change date is always the local current time, not a value from the caller.
            tCmd.Parameters.Add(ds.GetNewParameter("aenddatum", Now))
            tCmd.Parameters.Add(ds.GetNewParameter("trbegin", TR_BEGIN))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            InsertVersion = CInt(lMax)
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the version identified by both PID and ID and stamps its change date with the local
    ''' current time; an unmatched pair changes nothing.
    ''' </summary>
    Public Shared Function UpdateVersion(ds As TORTERIODataSource, PID As Integer, ID As Integer, Name As String, Desc As String, Gebucht As Boolean, AN_Datum As Date, TR_BEGIN As Date, MaxApTag As Integer, APTol As Integer, Reihung As Integer) As Integer
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "update t_um_versionen set V_BEZEICHNUNG=@name, V_NOTIZ=@desc,V_MAX_AP_TAG=" & MaxApTag
            tSQL &= ",V_AP_TOLERANZ=" & APTol & ",V_GEBUCHT=@gebucht,V_AN_DATUM=@andatum,V_AEND_DATUM=@aenddatum,V_TR_BEGINN=@trbegin,V_REIHUNG=" & Reihung
            tSQL &= " WHERE V_ID=" & ID & " AND P_ID=" & PID
            tCmd.CommandText = tSQL
            tCmd.Parameters.Add(ds.GetNewParameter("name", Name))
            tCmd.Parameters.Add(ds.GetNewParameter("desc", Desc))
            tCmd.Parameters.Add(ds.GetNewParameter("gebucht", Gebucht))
            tCmd.Parameters.Add(ds.GetNewParameter("andatum", AN_Datum))
            tCmd.Parameters.Add(ds.GetNewParameter("aenddatum", Now))
            tCmd.Parameters.Add(ds.GetNewParameter("trbegin", TR_BEGIN))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one Ort row into the A_ or Z_ table chosen by Prefix; the cost-centre column is
    ''' always written as database null.
    ''' </summary>
    Public Shared Sub AddAOZrt(ds As TORTERIODataSource, PID As Integer, LiegId As String, ObjId As String, KOSTID As String, DSTNRZK As String, DVERSID As Integer, Prefix As String)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "INSERT INTO T_UM_@pfORTE (P_ID,@pfLIEG_ID,@pfOBJ_ID,@pfKOSTELLE,@pfDSTNRZK,@pfDVERSID) VALUES ("
            tSQL &= "@pid,@liegid,@objid,@kostid,@dstnrzk,@dversid)"
            ' Replacing "@pf" turns the template into real table and column names: Prefix "A_"
            ' yields T_UM_A_ORTE and A_LIEG_ID. The value placeholders such as @pid do not contain
            ' "@pf" and stay intact.
            tCmd.CommandText = tSQL.Replace("@pf", Prefix)
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("pid", PID))
            tCmd.Parameters.Add(ds.GetNewParameter("liegid", LiegId))
            tCmd.Parameters.Add(ds.GetNewParameter("objid", ObjId))
            tCmd.Parameters.Add(ds.GetNewParameter("kostid", DBNull.Value))
            tCmd.Parameters.Add(ds.GetNewParameter("dstnrzk", DSTNRZK))
            tCmd.Parameters.Add(ds.GetNewParameter("dversid", DVERSID))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Changes the Dienststelle and its version number for one Ort row, with Prefix "A_" or "Z_"
    ''' choosing the table and column names as in AddAOZrt.
    ''' </summary>
    Public Shared Sub UpdateAZOrt(ds As TORTERIODataSource, Prefix As String, OrtId As Integer, Dienststelle As String, DVersion As Integer)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "UPDATE T_UM_@pfORTE SET @pfDVERSID=" & DVersion & ", @pfDSTNRZK=@dstnrzk WHERE @pfORT_ID=" & OrtId
            tCmd.CommandText = tSQL.Replace("@pf", Prefix)
            tCmd.Parameters.Add(ds.GetNewParameter("dstnrzk", Dienststelle))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Thin wrappers that fix the prefix, so callers choose the A_ or Z_ Orte list without passing
    ''' table-name fragments.
    ''' </summary>
    Public Shared Function GetRKVIdsFromAOrte(ds As TORTERIODataSource, ProjectID As Integer, Optional SAPStandort As String = "") As DataTable
        Return GetRKVIdsFromOrte(ds, ProjectID, "A_", SAPStandort)
    End Function
    Public Shared Function GetRKVIdsFromZOrte(ds As TORTERIODataSource, ProjectID As Integer, Optional SAPStandort As String = "") As DataTable
        Return GetRKVIdsFromOrte(ds, ProjectID, "Z_", SAPStandort)
    End Function

    ''' <summary>
    ''' Lists the distinct rkv_id values of open area items whose first ten characters match a
    ''' project Ort, built as lieg_id + '-' + obj_id, optionally narrowed to one SAP_ANLAGEN_NR.
    ''' Returns Nothing on error.
    ''' </summary>
    Private Shared Function GetRKVIdsFromOrte(ds As TORTERIODataSource, ProjectID As Integer, Prefix As String, SAPStandort As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim constate As ConnectionState
        Try
            constate = ds.Connection.State
            ds.OpenConnection()
            Dim tsql As String = ""
            tsql = "select rkv_id, rkv_id as rkv_id_key from t_items_area" & vbCrLf
            tsql &= "left join t_um_@pforte on left(rkv_id,10)=t_um_@pforte.@pflieg_id + '-' + t_um_@pforte.@pfobj_id" & vbCrLf
            ' The first six characters of rkv_id are matched to t_liegenschaft.liegid; that table
            ' is used only by the optional SAP filter.
            tsql &= "left join t_liegenschaft on left(t_items_area.rkv_id,6)=t_liegenschaft.liegid" & vbCrLf
            ' Requiring a non-null lieg_id makes the Orte left join behave like an inner join, and
            ' a null end_date keeps only items that are still open.
            tsql &= "where t_um_@pforte.@pflieg_id Is Not null And t_items_area.gewerk_id = 49 And t_items_area.end_date Is null" & vbCrLf
            tsql &= "and t_um_@pforte.p_id=@pid" & vbCrLf
            If SAPStandort <> String.Empty Then
                ' Doubling single quotes keeps a quote inside the value from ending the string
                ' literal.
                tsql &= " and t_liegenschaft.SAP_ANLAGEN_NR= '" & SAPStandort.Replace("'", "''") & "'" & vbCrLf
            End If
            ' Grouping makes each rkv_id appear once, which the primary key set below needs;
            ' duplicate key values would make that assignment throw.
            tsql &= "group by t_items_area.rkv_id" & vbCrLf
            tsql &= "order by t_items_area.rkv_id"
            ' ProjectID is an Integer, so the replacement inserts only its digits; both
            ' replacements run on the finished text, after the optional filter was added.
            tsql = tsql.Replace("@pid", ProjectID)
            tsql = tsql.Replace("@pf", Prefix)
            dt = ds.RunQuery(tsql)
            If dt IsNot Nothing Then
                ' The copy column rkv_id_key serves as key so rows can be found with Rows.Find,
                ' while rkv_id stays an ordinary column.
                dt.PrimaryKey = New DataColumn() {dt.Columns("rkv_id_key")}
            End If
        Catch ex As Exception
        Finally
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Updates one person's Uebeinheit row, matched by P_ID, V_ID and PERSONALNR. It writes the
    ''' full Ist and Soll rkv ids, their Ort and Etage parts, both dates and the lock flag.
    ''' </summary>
    Public Shared Sub UpdateUebEinheiten(ds As TORTERIODataSource, PID As Integer, VID As String, Personalnr As String, IstRkvID As String, SollRkvID As String, Transporttag? As Date, Arbeitsbeginn? As Date, Gesperrt As Boolean)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            Dim AOrtId As String = ""
            Dim AEtage As String = ""
            Dim ZOrtId As String = ""
            Dim ZEtage As String = ""
            ' Only ids of at least 16 characters are split: characters 0–9 become the Ort id and
            ' 11–13 the Etage, skipping index 10. Shorter or empty ids leave both parts empty
            ' while the full id is still stored.
            If IstRkvID <> String.Empty AndAlso IstRkvID.Length > 15 Then
                AOrtId = IstRkvID.Substring(0, 10)
                AEtage = IstRkvID.Substring(11, 3)
            End If
            If SollRkvID <> String.Empty AndAlso SollRkvID.Length > 15 Then
                ZOrtId = SollRkvID.Substring(0, 10)
                ZEtage = SollRkvID.Substring(11, 3)
            End If
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "UPDATE T_UM_UEBEINHEITEN SET A_ORT_ID=@aortid,A_ETAGE=@aetage,A_RKVID=@arkvid," & vbCrLf
            tSQL &= "Z_ORT_ID=@zortid,Z_ETAGE=@zetage,Z_RKVID=@zrkvid," & vbCrLf
            tSQL &= "TRANSPORTTAG=@transdt,ARBEITS_BEGINN=@abegindt, LOCK=@lock WHERE P_ID=@pid AND V_ID=@vid AND PERSONALNR=@pnr"
            tCmd.CommandText = tSQL
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("aortid", AOrtId))
            tCmd.Parameters.Add(ds.GetNewParameter("aetage", AEtage))
            tCmd.Parameters.Add(ds.GetNewParameter("arkvid", IstRkvID))
            tCmd.Parameters.Add(ds.GetNewParameter("zortid", ZOrtId))
            tCmd.Parameters.Add(ds.GetNewParameter("zetage", ZEtage))
            tCmd.Parameters.Add(ds.GetNewParameter("zrkvid", SollRkvID))
            tCmd.Parameters.Add(ds.GetNewParameter("lock", Gesperrt))
            ' Dates are stored as eight-digit yyyyMMdd text, and a missing date is written as
            ' database null.
            If Transporttag.HasValue Then
                tCmd.Parameters.Add(ds.GetNewParameter("transdt", Transporttag.Value.ToString("yyyyMMdd")))
            Else
                tCmd.Parameters.Add(ds.GetNewParameter("transdt", DBNull.Value))
            End If
            If Arbeitsbeginn.HasValue Then
                tCmd.Parameters.Add(ds.GetNewParameter("abegindt", Arbeitsbeginn.Value.ToString("yyyyMMdd")))
            Else
                tCmd.Parameters.Add(ds.GetNewParameter("abegindt", DBNull.Value))
            End If
            tCmd.Parameters.Add(ds.GetNewParameter("pid", PID))
            tCmd.Parameters.Add(ds.GetNewParameter("vid", VID))
            tCmd.Parameters.Add(ds.GetNewParameter("pnr", Personalnr))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sets dates and lock for every Uebeinheit row of one A/Z location and department group, but
    ''' only where the current dates and lock still equal the Old values, so rows changed since they
    ''' were read stay untouched.
    ''' </summary>
    Public Shared Sub UpdateUebEinheiten(ds As TORTERIODataSource, PID As Integer, VID As String, AEtage As String, AOrt As String,
                                         ZOrt As String, ZEtage As String, Abteilung As String, UAbteilung As String,
                                         Transporttag? As Date, Arbeitsbeginn? As Date, Gesperrt As Boolean,
                                         OldTransporttag? As Date, OldArbeitsbeginn? As Date, OldGesperrt As Boolean)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "UPDATE T_UM_UEBEINHEITEN SET TRANSPORTTAG=@transdt,ARBEITS_BEGINN=@abegindt, LOCK=@lock" & vbCrLf
            tSQL &= " WHERE P_ID=@pid AND V_ID=@vid AND A_ORT_ID=@aortid AND A_ETAGE=@aetage AND Z_ORT_ID=@zortid AND Z_ETAGE=@zetage AND Z_ABTEILUNG=@zabt AND Z_UABTEILUNG=@zuabt"
            ' The old date becomes a quoted yyyyMMdd literal; because it comes from a formatted
            ' Date it holds only digits.
            If OldTransporttag.HasValue Then
                tSQL &= " AND TRANSPORTTAG='" & OldTransporttag.Value.ToString("yyyyMMdd") & "'"
            Else
                ' Without an old date, the stored value may be '*ND*', NULL or empty text, and all
                ' three forms match.
                tSQL &= " AND (TRANSPORTTAG='*ND*' OR TRANSPORTTAG IS NULL OR TRANSPORTTAG='') "
            End If
            If OldArbeitsbeginn.HasValue Then
                tSQL &= " AND ARBEITS_BEGINN='" & OldArbeitsbeginn.Value.ToString("yyyyMMdd") & "'"
            Else
                tSQL &= " AND (ARBEITS_BEGINN='*ND*' OR ARBEITS_BEGINN IS NULL OR ARBEITS_BEGINN='') "
            End If
            ' A true old lock matches any non-zero LOCK; a false one matches 0 or NULL.
            If OldGesperrt Then
                tSQL &= " AND LOCK<>0 "
            Else
                tSQL &= " AND (LOCK=0 OR LOCK is NULL) "
            End If
            tCmd.CommandText = tSQL
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("aortid", AOrt))
            tCmd.Parameters.Add(ds.GetNewParameter("aetage", AEtage))
            tCmd.Parameters.Add(ds.GetNewParameter("zortid", ZOrt))
            tCmd.Parameters.Add(ds.GetNewParameter("zetage", ZEtage))
            tCmd.Parameters.Add(ds.GetNewParameter("zabt", Abteilung))
            tCmd.Parameters.Add(ds.GetNewParameter("zuabt", UAbteilung))
            tCmd.Parameters.Add(ds.GetNewParameter("lock", Gesperrt))
            If Transporttag.HasValue Then
                tCmd.Parameters.Add(ds.GetNewParameter("transdt", Transporttag.Value.ToString("yyyyMMdd")))
            Else
                tCmd.Parameters.Add(ds.GetNewParameter("transdt", DBNull.Value))
            End If
            If Arbeitsbeginn.HasValue Then
                tCmd.Parameters.Add(ds.GetNewParameter("abegindt", Arbeitsbeginn.Value.ToString("yyyyMMdd")))
            Else
                tCmd.Parameters.Add(ds.GetNewParameter("abegindt", DBNull.Value))
            End If
            tCmd.Parameters.Add(ds.GetNewParameter("pid", PID))
            tCmd.Parameters.Add(ds.GetNewParameter("vid", VID))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sets only the lock flag of one person's row in a project version.
    ''' </summary>
    Public Shared Sub UpdateUebEinheiten(ds As TORTERIODataSource, PID As Integer, VID As String, Personalnr As String, Gesperrt As Boolean)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "UPDATE T_UM_UEBEINHEITEN SET LOCK=@lock WHERE P_ID=@pid AND V_ID=@vid AND PERSONALNR=@pnr"
            tCmd.CommandText = tSQL
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("lock", Gesperrt))
            tCmd.Parameters.Add(ds.GetNewParameter("pid", PID))
            tCmd.Parameters.Add(ds.GetNewParameter("vid", VID))
            tCmd.Parameters.Add(ds.GetNewParameter("pnr", Personalnr))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Lock-only counterpart of the grouped update above: changes LOCK for the group, but only
    ''' where the current lock still matches OldGesperrt.
    ''' </summary>
    Public Shared Sub UpdateUebEinheiten(ds As TORTERIODataSource, PID As Integer, VID As String, AEtage As String, AOrt As String,
                                         ZOrt As String, ZEtage As String, Abteilung As String, UAbteilung As String,
                                         Gesperrt As Boolean, OldGesperrt As Boolean)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "UPDATE T_UM_UEBEINHEITEN SET LOCK=@lock" & vbCrLf
            tSQL &= " WHERE P_ID=@pid AND V_ID=@vid AND A_ORT_ID=@aortid AND A_ETAGE=@aetage AND Z_ORT_ID=@zortid AND Z_ETAGE=@zetage AND Z_ABTEILUNG=@zabt AND Z_UABTEILUNG=@zuabt"
            If OldGesperrt Then
                tSQL &= " AND LOCK<>0 "
            Else
                tSQL &= " AND (LOCK=0 OR LOCK is NULL) "
            End If
            tCmd.CommandText = tSQL
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("aortid", AOrt))
            tCmd.Parameters.Add(ds.GetNewParameter("aetage", AEtage))
            tCmd.Parameters.Add(ds.GetNewParameter("zortid", ZOrt))
            tCmd.Parameters.Add(ds.GetNewParameter("zetage", ZEtage))
            tCmd.Parameters.Add(ds.GetNewParameter("zabt", Abteilung))
            tCmd.Parameters.Add(ds.GetNewParameter("zuabt", UAbteilung))
            tCmd.Parameters.Add(ds.GetNewParameter("lock", Gesperrt))
            tCmd.Parameters.Add(ds.GetNewParameter("pid", PID))
            tCmd.Parameters.Add(ds.GetNewParameter("vid", VID))
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sets Verwendung, Zielverwendung (taken from LiegId) and the target personnel number on the
    ''' version rows of the inventory items whose T_UM_INV ids are listed in IDs.
    ''' </summary>
    Public Shared Sub UpdateInventarVerwendung(ds As TORTERIODataSource, IDs As String, Verwendung As String, LiegId As String, Pnr As String, PID As Integer, VID As Integer)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "UPDATE T_UM_INV_VERS SET VERWENDUNG=@verw,ZIELVERWENDUNG=@zielverw, ZIELPERSNR=@zpnr" & vbCrLf
            tSQL &= " WHERE INVENTARNR in (select inventarnr from t_um_inv where id in (@invnr)) AND P_ID=" & PID & " AND V_ID=" & VID
            tCmd.CommandText = tSQL
            tCmd.Parameters.Clear()
            ' Empty strings are stored as database null instead of empty text; IIf returns Object,
            ' so both branch types fit one parameter value.
            tCmd.Parameters.Add(ds.GetNewParameter("verw", IIf(Verwendung <> String.Empty, Verwendung, DBNull.Value)))
            tCmd.Parameters.Add(ds.GetNewParameter("zielverw", IIf(LiegId <> String.Empty, LiegId, DBNull.Value)))
            tCmd.Parameters.Add(ds.GetNewParameter("zpnr", IIf(Pnr <> String.Empty, Pnr, DBNull.Value)))
            ' AddIdParameters adds one parameter per id and returns their names, so the single
            ' @invnr placeholder becomes a list such as @invnr0,@invnr1.
            tCmd.CommandText = tCmd.CommandText.Replace("@invnr", AddIdParameters(ds, tCmd, IDs))
            Dim i As Integer = tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sets Ist and Soll room ids on the version rows selected by IDs for one project version,
    ''' storing empty room ids as null.
    ''' </summary>
    Public Shared Sub UpdateInventarIstSollRaum(ds As TORTERIODataSource, IDs As String, IstRaum As String, SollRaum As String, PID As Integer, VID As Integer)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "UPDATE T_UM_INV_VERS SET IST_RAUM_ID=@istraum,SOLL_RAUM_ID=@sollraum" & vbCrLf
            tSQL &= " WHERE INVENTARNR in (SELECT INVENTARNR FROM T_UM_INV WHERE ID in (@invnr)) AND P_ID=" & PID & " AND V_ID=" & VID
            tCmd.CommandText = tSQL
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("istraum", IIf(IstRaum <> String.Empty, IstRaum, DBNull.Value)))
            tCmd.Parameters.Add(ds.GetNewParameter("sollraum", IIf(SollRaum <> String.Empty, SollRaum, DBNull.Value)))
            tCmd.Parameters.Add(ds.GetNewParameter("invnr", IDs))
            Dim i As Integer = tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Writes the Sonderbehandlung text for each inventory item listed in Ids. The version row of
    ''' the given project and version is always updated, and SI numbers also update
    ''' T_UM_INVENTAR_SONDER.
    ''' </summary>
    Public Shared Sub InvUpdateSBText(ds As TORTERIODataSource, Ids As String, SBText As String, UID As Integer, PID As Integer, VID As Integer)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            ' Each id becomes its own parameter through AddIdParameters, and all matching
            ' inventory numbers are loaded into a table before any update runs.
            tCmd.CommandText = "SELECT INVENTARNR FROM T_UM_INV WHERE ID in (" & AddIdParameters(ds, tCmd, Ids) & ")"
            Dim dt As New DataTable
            Using reader As DbDataReader = tCmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Dim tSQL As String = ""
            For Each dr As DataRow In dt.Rows
                ' SBText & "" turns Nothing into empty text. The flag is "S" for any text that is
                ' not Nothing, even an empty one; only Nothing sets it to "".
                Dim tparam() As DbParameter = {ds.GetNewParameter("sbtext", SBText & ""),
                                               ds.GetNewParameter("sonder", IIf(SBText Is Nothing, "", "S")),
                                               ds.GetNewParameter("ids", Ids),
                                               ds.GetNewParameter("inventarnr", dr("INVENTARNR").ToString)}
                ' Numbers longer than three characters that start with "SI" have the form
                ' InsertUpdateSonderinventar creates, "SI_" plus six digits.
                If dr("INVENTARNR").ToString.Length > 3 AndAlso dr("INVENTARNR").ToString.Substring(0, 2) = "SI" Then
                    tSQL = "UPDATE T_UM_INVENTAR_SONDER SET SB_TEXT=@sbtext, SI_AEND_USER=" & UID & ", SI_AEND_DATUM=GetDate(), SONDERBEHANDLUNG=@sonder" & vbCrLf
                    tSQL &= "WHERE I_INVENTARNR=@inventarnr"
                    ds.ExcecuteNonQuery(tSQL, tparam)
                End If
                ' New parameter objects are built for the second statement instead of passing the
                ' same instances to a second ExcecuteNonQuery call.
                tparam(0) = ds.GetNewParameter("sbtext", SBText & "")
                tparam(1) = ds.GetNewParameter("sonder", IIf(SBText Is Nothing, "", "S"))
                tparam(2) = ds.GetNewParameter("ids", Ids)
                tparam(3) = ds.GetNewParameter("inventarnr", dr("INVENTARNR").ToString)
                ' UID, PID and VID are Integers concatenated as digits; GetDate() takes the change
                ' date from the database server.
                tSQL = "UPDATE T_UM_INV_VERS SET AEND_DATUM=GetDate(), AEND_USER=" & UID & ",SB_TEXT=@sbtext, SONDERBEHANDLUNG=@sonder "
                tSQL &= "WHERE INVENTARNR=@inventarnr AND P_ID=" & PID & " AND V_ID=" & VID
                ds.ExcecuteNonQuery(tSQL, tparam)
            Next
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Removes a project and, in separate statements, its versions, Uebeinheiten, both Orte lists
    ''' and inventory version rows. No transaction wraps them, so an exception part-way through
    ''' leaves the earlier deletions in place.
    ''' </summary>
    Public Shared Sub DeleteProject(ds As TORTERIODataSource, PID As Integer)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            tCmd.CommandText = "DELETE FROM T_UM_PROJEKTE WHERE P_ID=" & PID
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "DELETE FROM T_UM_VERSIONEN WHERE P_ID=" & PID
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "DELETE FROM T_UM_UEBEINHEITEN WHERE P_ID=" & PID
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "DELETE FROM T_UM_A_ORTE WHERE P_ID=" & PID
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "DELETE FROM T_UM_Z_ORTE WHERE P_ID=" & PID
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "DELETE FROM T_UM_INV_VERS WHERE P_ID=" & PID
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Removes one version of a project together with its inventory version rows and Uebeinheiten,
    ''' each matched on both P_ID and V_ID.
    ''' </summary>
    Public Shared Sub DeleteVersion(ds As TORTERIODataSource, PID As Integer, VID As Integer)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            tCmd.CommandText = "DELETE FROM T_UM_VERSIONEN WHERE P_ID=" & PID & " AND V_ID=" & VID
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "DELETE FROM T_UM_INV_VERS WHERE P_ID=" & PID & " AND V_ID=" & VID
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "DELETE FROM T_UM_UEBEINHEITEN WHERE P_ID=" & PID & " AND V_ID=" & VID
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Prefix is the bare letter here because the template already has the underscore: "A" gives
    ''' t_um_A_orte and A_ort_id, whereas "A_" would give t_um_A__orte.
    ''' </summary>
    Public Shared Sub DeleteAZOrt(ds As TORTERIODataSource, OrtsID As Integer, Prefix As String)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            Dim tSQL As String = "delete from t_um_@prefix_orte where @prefix_ort_id=" & OrtsID
            tCmd.CommandText = tSQL.Replace("@prefix", Prefix)
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs the caller's SQL text unchanged and returns the result, or Nothing when it throws; the
    ''' caller owns the content and escaping of that text.
    ''' </summary>
    Public Shared Function GetInfoQrrRaum(ds As TORTERIODataSource, tsql As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim constate As ConnectionState
        Try
            constate = ds.Connection.State
            ds.OpenConnection()

            dt = ds.RunQuery(tsql)
        Catch ex As Exception
        Finally
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Creates or updates one Sonderinventar item across T_UM_INVENTAR_SONDER, T_UM_INV and
    ''' T_UM_INV_VERS using the caller's command. The caller supplies the open connection and any
    ''' transaction and receives any exception. Returns the new number on insert and "" on update.
    ''' </summary>
    Public Shared Function InsertUpdateSonderinventar(tCmd As DbCommand, ds As TORTERIODataSource, PID As Integer, VID As Integer, SINr As String, SIMod As String, si_l As Object, si_b As Object,
                                            si_h As Object, si_v As Object, si_g As Object, sbtext As String, si_anz As Object, uid As Integer, i_mod As String,
                                           anlk As Object, kategorie As Object, text1 As String, text2 As String, akost As Object, orgeh As Object,
                                            standort As Object, ist_rkvid As Object, soll_rkvid As Object) As String
        ' An empty SINr selects the insert branch; any other value is treated as an existing
        ' number to update.
        If SINr = String.Empty Then
            tCmd.CommandText = "select Max(I_INVENTARNR) FROM T_UM_INVENTAR_SONDER"
            Dim sinummer As Object = tCmd.ExecuteScalar
            ' With no rows, MAX yields DBNull, so counting starts from SI_000000 and the first
            ' number made is SI_000001.
            If IsDBNull(sinummer) OrElse sinummer = String.Empty Then sinummer = "SI_000000"
            ' Characters 3–8 hold the counter: SI_000041 gives 41, plus one is 42, and Right of
            ' "000000" & 42 keeps six digits, SI_000042. + binds tighter than &, so the addition
            ' happens before the padding.
            sinummer = "SI_" & Right("000000" & Val(sinummer.Substring(3, 6)) + 1, 6)
            SINr = sinummer
            tCmd.CommandText = "INSERT INTO T_UM_INVENTAR_SONDER (SI_MODUS,SI_LAENGE,SI_BREITE,SI_HOEHE,SI_VOLUMEN,SI_GEWICHT,SI_ANZAHL,SI_AEND_DATUM,SI_AEND_USER,SB_TEXT,I_MODUS,I_INVENTARNR) VALUES ("
            tCmd.CommandText &= "@si_mod,@si_l,@si_b,@si_h,@si_v,@si_g,@si_anz,@aend_dat,@aend_user,@sbtext,@i_mod,@i_inr)"
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("si_mod", SIMod))
            Dim tp As DbParameter = ds.GetNewParameter("si_l", si_l)
            ' The five measurement parameters are forced to Double, whatever type the Object
            ' values carry.
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tp = ds.GetNewParameter("si_b", si_b)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tp = ds.GetNewParameter("si_h", si_h)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tp = ds.GetNewParameter("si_v", si_v)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tp = ds.GetNewParameter("si_g", si_g)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tCmd.Parameters.Add(ds.GetNewParameter("sbtext", sbtext))
            tCmd.Parameters.Add(ds.GetNewParameter("si_anz", si_anz))
            tCmd.Parameters.Add(ds.GetNewParameter("aend_dat", Date.Now))
            tCmd.Parameters.Add(ds.GetNewParameter("aend_user", uid))
            tCmd.Parameters.Add(ds.GetNewParameter("i_mod", "I"))
            tCmd.Parameters.Add(ds.GetNewParameter("i_inr", SINr))
            tCmd.ExecuteNonQuery()
            ' The T_UM_INV row reuses the same number as INVENTARNR, which links it to the Sonder
            ' row's I_INVENTARNR.
            tCmd.CommandText = "INSERT INTO T_UM_INV (INVENTARNR,ANLAGEKLASSE,KATEGORIE,MODUS,KZ_AKTIV_NV,TEXT1,TEXT2) VALUES ("
            tCmd.CommandText &= "@inr,@anlkl,@kat,@mod,@aktiv,@text1,@text2)"
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("inr", SINr))
            tCmd.Parameters.Add(ds.GetNewParameter("anlkl", anlk))
            tCmd.Parameters.Add(ds.GetNewParameter("kat", kategorie))
            tCmd.Parameters.Add(ds.GetNewParameter("sb", "S"))
            tCmd.Parameters.Add(ds.GetNewParameter("sb_text", "Sonderbehandlung"))
            tCmd.Parameters.Add(ds.GetNewParameter("mod", "I"))
            tCmd.Parameters.Add(ds.GetNewParameter("aktiv", "1"))
            tCmd.Parameters.Add(ds.GetNewParameter("text1", text1))
            tCmd.Parameters.Add(ds.GetNewParameter("text2", text2))
            tCmd.ExecuteNonQuery()
            ' The version row ties the item to project PID and version VID; & "" stores Nothing
            ' room ids as empty text.
            tCmd.CommandText = "INSERT INTO T_UM_INV_VERS (P_ID,V_ID,INVENTARNR,AKOSTENSTELLE,ORGEINHEIT,STANDORT,IST_RAUM_ID,SOLL_RAUM_ID,SONDERBEHANDLUNG,SB_TEXT,KZ_AKTIV) VALUES ("
            tCmd.CommandText &= "@pid,@vid,@inr,@akost,@orgeh,@sap,@ist_rkvid,@soll_rkvid,@sb,@sb_text,@aktiv)"
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("pid", PID))
            tCmd.Parameters.Add(ds.GetNewParameter("vid", VID))
            tCmd.Parameters.Add(ds.GetNewParameter("inr", SINr))
            tCmd.Parameters.Add(ds.GetNewParameter("akost", akost))
            tCmd.Parameters.Add(ds.GetNewParameter("orgeh", orgeh))
            tCmd.Parameters.Add(ds.GetNewParameter("sap", standort))
            tCmd.Parameters.Add(ds.GetNewParameter("ist_rkvid", ist_rkvid & ""))
            tCmd.Parameters.Add(ds.GetNewParameter("soll_rkvid", soll_rkvid & ""))
            tCmd.Parameters.Add(ds.GetNewParameter("sb", ""))
            tCmd.Parameters.Add(ds.GetNewParameter("sb_text", "Sonderbehandlung"))
            tCmd.Parameters.Add(ds.GetNewParameter("mod", "I"))
            tCmd.Parameters.Add(ds.GetNewParameter("aktiv", "1"))
            tCmd.ExecuteNonQuery()
            Return SINr
        Else
            ' Here the server's GetDate() sets the change date, while the insert branch binds the
            ' client's Date.Now.
            tCmd.CommandText = "UPDATE T_UM_INVENTAR_SONDER SET SI_MODUS=@si_mod,SI_LAENGE=@si_l,SI_BREITE=@si_b,SI_HOEHE=@si_h,SI_VOLUMEN=@si_v,SI_GEWICHT=@si_g,SI_ANZAHL=@si_anz,SI_AEND_DATUM=GetDate(),SI_AEND_USER=@aend_user,SB_TEXT=@sbtext WHERE I_INVENTARNR=@i_inr"
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("si_mod", SIMod))
            Dim tp As DbParameter = ds.GetNewParameter("si_l", si_l)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tp = ds.GetNewParameter("si_b", si_b)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tp = ds.GetNewParameter("si_h", si_h)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tp = ds.GetNewParameter("si_v", si_v)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tp = ds.GetNewParameter("si_g", si_g)
            tp.DbType = DbType.Double
            tCmd.Parameters.Add(tp)
            tCmd.Parameters.Add(ds.GetNewParameter("sbtext", sbtext))
            tCmd.Parameters.Add(ds.GetNewParameter("si_anz", si_anz))
            tCmd.Parameters.Add(ds.GetNewParameter("aend_dat", Date.Now))
            tCmd.Parameters.Add(ds.GetNewParameter("aend_user", uid))
            tCmd.Parameters.Add(ds.GetNewParameter("i_mod", "I"))
            tCmd.Parameters.Add(ds.GetNewParameter("i_inr", SINr))
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "UPDATE T_UM_INV SET ANLAGEKLASSE=@anlkl,KATEGORIE=@kat, TEXT1=@text1, TEXT2=@text2 WHERE INVENTARNR=@inr"
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("inr", SINr))
            tCmd.Parameters.Add(ds.GetNewParameter("anlkl", anlk))
            tCmd.Parameters.Add(ds.GetNewParameter("kat", kategorie))
            tCmd.Parameters.Add(ds.GetNewParameter("text1", text1))
            tCmd.Parameters.Add(ds.GetNewParameter("text2", text2))
            tCmd.ExecuteNonQuery()
            ' Only the version row for this PID and VID changes; other versions of the same item
            ' keep their values.
            tCmd.CommandText = "UPDATE T_UM_INV_VERS SET AKOSTENSTELLE=@akost,ORGEINHEIT=@orgeh,STANDORT=@sap,IST_RAUM_ID=@ist_rkvid,SOLL_RAUM_ID=@soll_rkvid WHERE INVENTARNR=@inr and P_ID=" & PID & " and v_id=" & VID
            tCmd.Parameters.Clear()
            tCmd.Parameters.Add(ds.GetNewParameter("inr", SINr))
            tCmd.Parameters.Add(ds.GetNewParameter("akost", akost))
            tCmd.Parameters.Add(ds.GetNewParameter("orgeh", orgeh))
            tCmd.Parameters.Add(ds.GetNewParameter("sap", standort))
            ' A Nothing room id is replaced by the value already stored, so omitting the rooms
            ' does not erase them; SINr's quotes are doubled because it is inlined into the query.
            If ist_rkvid Is Nothing Then ist_rkvid = ds.GetValue("SELECT IST_RAUM_ID FROM T_UM_INV_VERS WHERE P_ID=" & PID & " AND V_ID=" & VID & " AND INVENTARNR='" & SINr.Replace("'", "''") & "'") & ""
            If soll_rkvid Is Nothing Then soll_rkvid = ds.GetValue("SELECT SOLL_RAUM_ID FROM T_UM_INV_VERS WHERE P_ID=" & PID & " AND V_ID=" & VID & " AND INVENTARNR='" & SINr.Replace("'", "''") & "'") & ""
            tCmd.Parameters.Add(ds.GetNewParameter("ist_rkvid", ist_rkvid))
            tCmd.Parameters.Add(ds.GetNewParameter("soll_rkvid", soll_rkvid))
            tCmd.ExecuteNonQuery()
            Return ""
        End If
    End Function
    Public Shared Sub DeleteSonderinventar(ds As TORTERIODataSource, Inventarnr As String)
        Dim constate As ConnectionState = ds.Connection.State
        Try
            ds.OpenConnection()
            Dim tCmd As DbCommand = ds.Connection.CreateCommand
            tCmd.Parameters.Add(ds.GetNewParameter("inr", Inventarnr))
            tCmd.CommandText = "delete from t_um_inv where inventarnr=@inr"
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "delete from t_um_inv_vers where inventarnr=@inr"
            tCmd.ExecuteNonQuery()
            tCmd.CommandText = "delete from t_um_inventar_sonder where i_inventarnr=@inr"
            tCmd.ExecuteNonQuery()
            tCmd.Dispose()
            If constate <> ConnectionState.Open Then
                ds.CloseConnection()
            End If
        Catch ex As Exception
            If ds IsNot Nothing Then
                If constate <> ConnectionState.Open Then
                    ds.CloseConnection()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Turns a comma-separated id list into one parameter per entry on tCmd and returns their names
    ''' joined by commas, ready for an IN clause.
    ''' </summary>
    Private Shared Function AddIdParameters(ds As TORTERIODataSource, tCmd As DbCommand, Ids As String) As String
        Dim names As New System.Collections.Generic.List(Of String)
        ' Ids & "" makes Nothing an empty string, which still yields one empty entry and so one
        ' parameter.
        For Each part As String In (Ids & "").Split(","c)
            Dim value As String = part.Trim()
            ' Entries wrapped in single quotes are unwrapped and doubled quotes collapsed, so
            ' 'A''B' becomes A'B; unquoted entries are only trimmed, so "12, 15" gives "12" and
            ' "15".
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' Names come from the running count, giving invnr0, invnr1 and so on in input order,
            ' each unique within the command.
            Dim name As String = "invnr" & names.Count
            tCmd.Parameters.Add(ds.GetNewParameter(name, value))
            names.Add("@" & name)
        Next
        Return String.Join(",", names)
    End Function
End Class
