' Static helpers for waste submissions, keyed by an RKV id and a year. They read and change rows
' in T_ABM_Zuw, its per-entry counterpart T_ABM_Zuw_EinzelEingabe and the header rows in
' T_ABM_EINZELEINGABE, and they keep PM events from PMClient in step with each submission's closed
' flag. Closing a year can create a "Submission" event for the following year, reopening aborts
' that event, and deleting reopens first. Purchasers, waste entries, the commissioner, the input
' dialog and the site list are also handled here. Every call goes through the TORTERIODataSource
' passed in, and the class holds no state besides its constants.
Imports System.Windows.Forms
Imports System.Data.Common
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface

Public Class FMAbfallLayer

#Region "Properties"

    ''' <summary>
    ''' PMTaskRange and PMTaskTask are passed to PMClient.TaskExists; whether that returns a value
    ''' decides if events are created or aborted for an RKV id.
    ''' </summary>
    Public Const PMTaskRange As String = "Abfall"
    Public Const PMTaskTask As String = "Required"
    Public Const PMTaskValue As String = "Required"
    ''' <summary>
    ''' Event type used for every CreateEvent, GetEvents and AbortEvent call in this class.
    ''' </summary>
    Public Const PMSubmissionRequired As String = "Submission"

#End Region

#Region "Methods"


    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, e.g. A'B becomes
    ''' A''B; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function

    ''' <summary>
    ''' True as soon as one row for the RKV id and year has a nonzero Abgeschlossen, so a year with
    ''' only some rows closed already counts as closed. The year is compared as a quoted text
    ''' literal, e.g. JAHR='2023'.
    ''' </summary>
    Public Shared Function SubmissionClosed(ByVal ds As TORTERIODataSource, RkvId As String, Year As Integer) As Boolean
        Dim sql As String = "SELECT count(*) FROM T_ABM_ZUW WHERE Abgeschlossen <> 0 AND RKV_ID='" & SqlText(RkvId) & "' AND JAHR='" & Year & "'"
        Dim result As Integer = ds.GetValue(sql)

        Return result > 0
    End Function

    ''' <summary>
    ''' Same count as SubmissionClosed, limited to the rows of one IDEinzeleingabe group.
    ''' </summary>
    Public Shared Function SubmissionClosedEinzelEingabe(ByVal ds As TORTERIODataSource, RkvId As String, Year As Integer, IDEinzeleingabe As Integer) As Boolean
        Dim sql As String = "SELECT count(*) FROM T_ABM_Zuw_EinzelEingabe WHERE Abgeschlossen <> 0 AND RKV_ID='" & SqlText(RkvId) & "' AND JAHR='" & Year & "' and IDEinzeleingabe=" & IDEinzeleingabe
        Dim result As Integer = ds.GetValue(sql)

        Return result > 0
    End Function

    ''' <summary>
    ''' Marks the year's rows closed, then the matching 'Summe' header row. Returns True only when a
    ''' follow-up event was created. It returns False both when no event was needed and when an
    ''' exception was caught and shown.
    ''' </summary>
    Public Shared Function CloseSubmission(ByVal ds As TORTERIODataSource, RKVId As String, Year As Integer, UID As Integer, ProvidedName As String) As Boolean
        Try
            Dim sql As String = "update T_ABM_Zuw set abgeschlossen=1 where rkv_id=@rkvid and jahr='" & Year & "'"
            ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})

            sql = "Update T_ABM_EINZELEINGABE set  abgeschlossen=1 where rkv_id=@rkvid and jahr='" & year & "' and Unterscheidung='Summe'"
            ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})

            ' Event handling runs only for RKV ids that have the PM task.
            If PMClient.TaskExists(ds, RKVId, PMTaskRange, PMTaskTask).HasValue Then
                ' Closing one year asks for the next one, e.g. closing 2023 creates a submission
                ' event carrying RKVId and 2024.
                Dim CloseYear As Integer = Year + 1
                ' No event is created when one already exists for that year or when that year is
                ' itself already closed.
                If Not EventExistsForSubmission(ds, ProvidedName, RKVId, CloseYear) AndAlso Not SubmissionClosed(ds, RKVId, CloseYear) Then
                    Dim Entry As AbfallEingabe = New AbfallEingabe(RKVId, CloseYear)
                    PMClient.CreateEvent(ds, ProvidedName, PMSubmissionRequired, RKVId, Entry, UID)
                    Return True
                End If
            End If
            Return False
            '***Info
            'Events abschließen wurde obsolet
            '******** Neuer Ansatz: Fehlenden Event anlegen 
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMAbfallLayer), "Fehler beim Event abschließen " & ex.Message, ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Per-entry variant of CloseSubmission. EinzelEingabeID serves both as the IDEinzeleingabe of
    ''' the detail rows and as the autoid of the header row in T_ABM_EINZELEINGABE. The check for
    ''' the following year uses SubmissionClosed on T_ABM_Zuw, not the per-entry table.
    ''' </summary>
    Public Shared Function CloseSubmissionEinzeleingabe(ByVal ds As TORTERIODataSource, RKVId As String, Year As Integer, UID As Integer, ProvidedName As String, EinzelBezeichnung As String, EinzelEingabeID As Integer) As Boolean
        Try
            Dim sql As String = "update T_ABM_Zuw_EinzelEingabe set abgeschlossen=1 where rkv_id=@rkvid and jahr='" & Year & "' and IDEinzeleingabe=" & EinzelEingabeID & vbCrLf
            ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})

            sql = "Update T_ABM_EINZELEINGABE set  abgeschlossen=1 where autoid=" & EinzelEingabeID
            ds.ExcecuteNonQuery(sql)


            ' Same follow-up event logic as CloseSubmission, with the same True/False meaning.
            If PMClient.TaskExists(ds, RKVId, PMTaskRange, PMTaskTask).HasValue Then
                Dim CloseYear As Integer = Year + 1
                If Not EventExistsForSubmission(ds, ProvidedName, RKVId, CloseYear) AndAlso Not SubmissionClosed(ds, RKVId, CloseYear) Then
                    Dim Entry As AbfallEingabe = New AbfallEingabe(RKVId, CloseYear)
                    PMClient.CreateEvent(ds, ProvidedName, PMSubmissionRequired, RKVId, Entry, UID)
                    Return True
                End If
            End If
            Return False
            '***Info
            'Events abschließen wurde obsolet
            '******** Neuer Ansatz: Fehlenden Event anlegen 
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMAbfallLayer), "Fehler beim Event abschließen " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Undoes CloseSubmission: clears the closed flags on the year's rows and on the 'Summe' header
    ''' row, then aborts the event for the following year if one is found.
    ''' </summary>
    Public Shared Sub ReOpenSubmission(ByVal ds As TORTERIODataSource, RKVId As String, Year As Integer, ProvidedName As String)
        Dim sql As String = "update T_ABM_Zuw set abgeschlossen=0 where rkv_id=@rkvid and jahr='" & Year & "'"
        ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})

        sql = "Update T_ABM_EINZELEINGABE set  abgeschlossen=0 where rkv_id=@rkvid and jahr='" & year & "' and Unterscheidung='Summe'"
        ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})


        If PMClient.TaskExists(ds, RKVId, PMTaskRange, PMTaskTask).HasValue Then
            Dim ReOpenYear As Integer = Year + 1
            If EventExistsForSubmission(ds, ProvidedName, RKVId, ReOpenYear) Then
                ' The abort is addressed by provider name, event type and RKV id only; the year
                ' matched by EventExistsForSubmission is not passed.
                PMClient.AbortEvent(ds, ProvidedName, PMSubmissionRequired, RKVId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Per-entry variant of ReOpenSubmission. IDEinzeleingabe is again used both as the group id
    ''' and as the header autoid.
    ''' </summary>
    Public Shared Sub ReOpenSubmissionEinzelEingabe(ByVal ds As TORTERIODataSource, RKVId As String, Year As Integer, ProvidedName As String, IDEinzeleingabe As Integer)
        Dim sql As String = "update T_ABM_Zuw_EinzelEingabe set abgeschlossen=0 where rkv_id=@rkvid and jahr='" & Year & "' and IDEinzeleingabe=" & IDEinzeleingabe
        ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})

        sql = "Update T_ABM_EINZELEINGABE set  abgeschlossen=0 where autoid =" & IDEinzeleingabe
        ds.ExcecuteNonQuery(sql)


        If PMClient.TaskExists(ds, RKVId, PMTaskRange, PMTaskTask).HasValue Then
            Dim ReOpenYear As Integer = Year + 1
            If EventExistsForSubmission(ds, ProvidedName, RKVId, ReOpenYear) Then
                PMClient.AbortEvent(ds, ProvidedName, PMSubmissionRequired, RKVId)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reopening first clears the flags and aborts the following year's event, so no event is left
    ''' behind for deleted data. The rows in T_ABM_ZUW, the 'Summe' header and the input-helper rows
    ''' are then removed, and the user is told by a message box.
    ''' </summary>
    Public Shared Sub DeleteSubmission(ByVal ds As TORTERIODataSource, RKVId As String, Year As Integer, ProvidedName As String)
        If SubmissionClosed(ds, RKVId, Year) Then
            ReOpenSubmission(ds, RKVId, Year, ProvidedName)
        End If

        ds.ExcecuteNonQuery("DELETE FROM T_ABM_ZUW WHERE RKV_ID=@rkvid AND JAHR='" & Year & "'", New DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})
        Dim sql As String = "delete from T_ABM_EINZELEINGABE where  RKV_ID=@rkvid AND JAHR='" & Year & "' and Unterscheidung='Summe'"
        ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", RKVId)})

        ' detailid LIKE @rkvid + '%' removes every helper row whose detail id starts with the RKV
        ' id, e.g. rkvid 123456 also matches 123456-01, but only in the 'Abfallmanagement' area
        ' and the given year.
        sql = "delete from T_ABM_EINGABEHILFE where bereich='Abfallmanagement' and detailid like @rkvid + '%' and jahr='" & year & "'"
        ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", RKVId & "")})
        MsgBox("Einträge für das Jahr " & Year & " und für die RKV-ID " & RKVId & " wurden entfernt.", MsgBoxStyle.Information)
    End Sub
    ''' <summary>
    ''' GrpEinzelID is a String but is passed where Integer parameters are expected. The language
    ''' converts it implicitly, and a non-numeric value raises an InvalidCastException before
    ''' anything is deleted.
    ''' </summary>
    Public Shared Sub DeleteSubmissionEinzelEingabe(ByVal ds As TORTERIODataSource, RKVId As String, Year As Integer, ProvidedName As String, GrpEinzelID As String)
        If SubmissionClosedEinzelEingabe(ds, RKVId, Year, GrpEinzelID) Then
            ReOpenSubmissionEinzelEingabe(ds, RKVId, Year, ProvidedName, GrpEinzelID)
        End If

        ' Only the group's detail rows and its header row (autoid = group id) are deleted; no
        ' input-helper rows are touched here.
        ds.ExcecuteNonQuery("DELETE FROM T_ABM_Zuw_EinzelEingabe WHERE RKV_ID=@rkvid AND JAHR='" & Year & "' and IDEinzeleingabe=@grpeinzelid", New DbParameter() {ds.GetNewParameter("@rkvid", RKVId), ds.GetNewParameter("@grpeinzelid", GrpEinzelID)})
        Dim sql As String = "delete from T_ABM_EINZELEINGABE where autoid =@grpeinzelid"
        ds.ExcecuteNonQuery(sql, New DbParameter() {ds.GetNewParameter("@grpeinzelid", GrpEinzelID)})

        MsgBox("Einträge für das Jahr " & Year & " und für die RKV-ID " & RKVId & " wurden entfernt.", MsgBoxStyle.Information)

    End Sub
    ''' <summary>
    ''' GROUP BY returns one entry per distinct year and closed flag, sorted by year. A year that
    ''' has both open and closed rows therefore yields two entries, and a NULL flag is read as open.
    ''' </summary>
    Public Shared Function GetSumbissions(ByVal ds As TORTERIODataSource, RKVId As String) As List(Of AbfallEingabe)
        Dim sql As String = "SELECT RKV_ID,JAHR,Abgeschlossen FROM T_ABM_Zuw WHERE RKV_ID='" & SqlText(RKVId) & "'" & vbCrLf
        sql &= "GROUP BY RKV_ID,JAHR,Abgeschlossen" & vbCrLf
        sql &= "ORDER BY RKV_ID,JAHR,Abgeschlossen"

        Dim result As DataTable = ds.RunQuery(sql)
        Dim entry As List(Of AbfallEingabe) = New List(Of AbfallEingabe)
        For Each row As DataRow In result.Rows
            entry.Add(New AbfallEingabe(RKVId, row("Jahr"), If(IsDBNull(row("abgeschlossen")), False, row("abgeschlossen"))))
        Next

        Return entry
    End Function

    ''' <summary>
    ''' When the PM task exists, each open year without an event gets one, and the current calendar
    ''' year is ensured. Without the task, every submission event for the RKV id is aborted.
    ''' </summary>
    Public Shared Sub HandlePMEvents(ByVal ds As TORTERIODataSource, ProvidedName As String, RKVId As String, UID As Integer)
        Dim exists As Integer? = PMClient.TaskExists(ds, RKVId, PMTaskRange, PMTaskTask)
        Dim entries As List(Of AbfallEingabe) = GetSumbissions(ds, RKVId)
        If exists.HasValue Then
            Dim CurrentYearHLP As Boolean = False
            For Each entry In entries
                If entry.Closed = False Then
                    If Not EventExistsForSubmission(ds, ProvidedName, RKVId, entry.Year) Then
                        PMClient.CreateEvent(ds, ProvidedName, PMSubmissionRequired, RkvId, entry, UID)
                    End If
                End If
                ' The flag is overwritten on each pass, so after the loop it reflects only the
                ' last entry, which is the latest year. Example: years 2022 and 2024 with Now in
                ' 2024 give True; years 2024 and 2025 give False.
                CurrentYearHLP = entry.Year = Now.Year
            Next

            ' When the latest entry is not the current year, an event for Now.Year is created
            ' directly, without the EventExistsForSubmission check used in the loop.
            If CurrentYearHLP = False Then
                'Den aktuellen Event anlegen
                Dim Entryakt As AbfallEingabe = New AbfallEingabe(RKVId, Now.Year)
                PMClient.CreateEvent(ds, ProvidedName, PMSubmissionRequired, RkvId, Entryakt, UID)
            End If

        Else
            ' Here the events are aborted one by one by their event id, unlike the reopen methods.
            Dim events As Dictionary(Of String, PMEvent) = PMClient.GetEvents(ds, ProvidedName, PMSubmissionRequired, RKVId)
            For Each evnt As PMEvent In events.Values
                PMClient.AbortEvent(ds, evnt.EventId)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the parameter of every submission event as an AbfallEingabe and returns True at the
    ''' first one whose Year matches. A Nothing result from GetEvents gives False, and events
    ''' without a parameter are skipped.
    ''' </summary>
    Public Shared Function EventExistsForSubmission(ByVal ds As TORTERIODataSource, ProvidedName As String, RkvId As String, Year As Integer) As Boolean
        Dim events As Dictionary(Of String, PMEvent) = PMClient.GetEvents(ds, ProvidedName, PMSubmissionRequired, RkvId)
        If events Is Nothing Then
            Return False
        Else
            Dim Result As Boolean = False
            For Each evnt As PMEvent In events.Values
                Dim param As AbfallEingabe = PMClient.GetEventParam(Of AbfallEingabe)(ds, evnt.EventId)
                If param IsNot Nothing Then
                    If param.Year = Year Then
                        Result = True
                        Exit For
                    End If
                End If
                If Result = True Then
                    Exit For
                End If
            Next
            Return Result
        End If
    End Function


    ''' <summary>
    ''' With AddEmptyRow, a row with a NULL ID and the text "(kein Abnehmer)" is put at index 0 so a
    ''' list can offer no purchaser. The row is only added to the returned table and is not written
    ''' to the database.
    ''' </summary>
    Public Shared Function GetPurchasers(ByVal ds As TORTERIODataSource, Optional AddEmptyRow As Boolean = False) As DataTable
        Dim dt As DataTable = ds.RunQuery("SELECT * FROM T_ABM_ABNEHMER ORDER BY NAME")

        If AddEmptyRow Then
            Dim dr As DataRow = dt.NewRow
            dr("ID") = DBNull.Value
            dr("Name") = "(kein Abnehmer)"
            dt.Rows.InsertAt(dr, 0)
        End If

        Return dt
    End Function

    ''' <summary>
    ''' The left join returns purchasers linked to this site plus purchasers with no site link at
    ''' all (liegid NULL); purchasers linked only to other sites are left out. Errors are shown and
    ''' give Nothing.
    ''' </summary>
    Public Shared Function GetPurchasersByLiegID(ByVal ds As TORTERIODataSource, ByVal LIEGID As String) As DataTable
        Try
            Dim sql As String = ""
            sql &= "SELECT * FROM T_ABM_ABNEHMER  abm" & vbCrLf
            sql &= "left join T_ABM_ABNEHMER_LIEGENSCHAFT abmlieg on abm.id = abmlieg.abnehmerid" & vbCrLf
            sql &= "where liegid='" & SqlText(LIEGID) & "' or liegid is null" & vbCrLf
            sql &= "ORDER BY NAME" & vbCrLf

            Dim dt As DataTable = ds.RunQuery(sql)

            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMAbfallLayer), "Fehler beim Auslesen " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Updates the name when an Id is given. Otherwise it inserts a row and returns the highest ID
    ''' in the table, read after the insert, as the new id. Name &amp; "" turns Nothing into an
    ''' empty string.
    ''' </summary>
    Public Shared Function SavePurchaser(ByVal ds As TORTERIODataSource, Id As Integer?, Name As String) As Integer
        If Id.HasValue Then
            ds.ExcecuteNonQuery("UPDATE T_ABM_Abnehmer SET Name=@name WHERE ID=" & Id.Value, New DbParameter() {ds.GetNewParameter("@name", Name & "")})
        Else
            ds.ExcecuteNonQuery("INSERT INTO T_ABM_Abnehmer (Name) VALUES (@name)", New DbParameter() {ds.GetNewParameter("@name", Name & "")})
            Id = ds.GetValue("SELECT Max(ID) FROM T_ABM_Abnehmer")
        End If

        Return Id.Value
    End Function

    ''' <summary>
    ''' A purchaser still referenced in the table chosen by Einzeleingabe is refused with an
    ''' InvalidOperationException; otherwise it is deleted by ID.
    ''' </summary>
    Public Shared Sub DeletePurchaser(ByVal ds As TORTERIODataSource, Id As Integer, Einzeleingabe As Boolean)
        If IsPurchaserUsed(ds, Id, Einzeleingabe) Then
            Throw New InvalidOperationException("Abnehmer kann nicht gelöscht werden, da dieser noch in verwendung ist.")
        Else
            ds.ExcecuteNonQuery("DELETE FROM T_ABM_ABNEHMER WHERE ID=" & Id)
        End If
    End Sub

    ''' <summary>
    ''' GetValue's result &amp; "" turns Nothing or DBNull into an empty string, so any referencing
    ''' row makes the result True. If the query throws, the error is shown and the function ends
    ''' without a Return, which yields the Boolean default False.
    ''' </summary>
    Public Shared Function IsPurchaserUsed(ByVal ds As TORTERIODataSource, Id As Integer, Einzeleingabe As Boolean) As Boolean
        Try
            If Einzeleingabe = True Then
                Return ((ds.GetValue("SELECT AbnehmerId FROM T_ABM_Zuw_EinzelEingabe WHERE AbnehmerId=" & Id) & "") <> String.Empty)
            Else
                Return ((ds.GetValue("SELECT AbnehmerId FROM T_ABM_Zuw WHERE AbnehmerId=" & Id) & "") <> String.Empty)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMAbfallLayer), "Fehler bei der Abfrage " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Overload that counts only references whose rkv_id equals Liegid. A failure is handled the
    ''' same way and gives False.
    ''' </summary>
    Public Shared Function IsPurchaserUsed(ByVal ds As TORTERIODataSource, Id As Integer, Einzeleingabe As Boolean, Liegid As String) As Boolean
        Try
            If Einzeleingabe = True Then
                Return ((ds.GetValue("SELECT AbnehmerId FROM T_ABM_Zuw_EinzelEingabe WHERE rkv_id='" & SqlText(Liegid) & "' and AbnehmerId=" & Id) & "") <> String.Empty)
            Else
                Return ((ds.GetValue("SELECT AbnehmerId FROM T_ABM_Zuw WHERE rkv_id='" & SqlText(Liegid) & "' and AbnehmerId=" & Id) & "") <> String.Empty)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMAbfallLayer), "Fehler bei der Abfrage " & ex.Message, ex)
        End Try
    End Function

    Public Shared Sub SaveWasteEntry(ByVal ds As TORTERIODataSource, RKVId As String, AbfallartId As Integer, Jahr As String, Gewicht As Double, Einzelpreis As Double, kosten As Double, Erloes As Double, Begleitschein As Boolean, Kommentar As String, AbnehmerId As Integer?, zurkvid As String, nebenkosten As Double)
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@rkvid", RKVId))
        params.Add(ds.GetNewParameter("@abfallartid", AbfallartId))
        params.Add(ds.GetNewParameter("@gewicht", Gewicht))
        params.Add(ds.GetNewParameter("@preis", Einzelpreis))
        params.Add(ds.GetNewParameter("@kosten", kosten))
        params.Add(ds.GetNewParameter("@erloes", Erloes))
        params.Add(ds.GetNewParameter("@jahr", Jahr))
        params.Add(ds.GetNewParameter("@begleitschein", Begleitschein))
        params.Add(ds.GetNewParameter("@kommentar", Kommentar))
        ' IIf stores DBNull when no purchaser is chosen, so the column is written as NULL.
        params.Add(ds.GetNewParameter("@abnehmerid", IIf(AbnehmerId.HasValue, AbnehmerId, DBNull.Value)))
        params.Add(ds.GetNewParameter("@zurkvid", zurkvid))
        params.Add(ds.GetNewParameter("@nebenkosten", nebenkosten))

        Dim Sql As String = "select id from t_abm_zuw where rkv_id='" & SqlText(RKVId) & "' and abfallartid=" & AbfallartId & " and jahr='" & SqlText(Jahr) & "'"
        ' An empty result means no row exists yet for this key, so an INSERT is built.
        If (ds.GetValue(Sql) & "") = String.Empty Then
            Sql = "insert into t_abm_zuw(rkv_id,abfallartid,gewicht,einzelpreis,jahr,erloes,begleitschein,kommentar,abnehmerid,zurkvid,nebenkosten,kosten) values " & vbCrLf
            Sql &= "(@rkvid,@abfallartid,@gewicht,@preis,@jahr,@erloes,@begleitschein,@kommentar,@abnehmerid,@zurkvid,@nebenkosten,@kosten)" & vbCrLf
        Else
            Sql = "update t_abm_zuw  set gewicht=@gewicht,einzelpreis=@preis,erloes=@erloes,begleitschein=@begleitschein,kommentar=@kommentar," & vbCrLf
            Sql &= "abnehmerid=@abnehmerid,zurkvid=@zurkvid,nebenkosten=@nebenkosten,kosten=@kosten " & vbCrLf
            Sql &= "where rkv_id=@rkvid and abfallartid=@abfallartid and jahr=@jahr" & vbCrLf
        End If
        ds.ExcecuteNonQuery(Sql, params.ToArray)
    End Sub

    ''' <summary>
    ''' Upsert keyed additionally by IDEinzeleingabe. InsertFuerStruktur forces an INSERT even when
    ''' a matching row exists. Bezeichnung and Bemerkung are written only on INSERT; an UPDATE
    ''' leaves them unchanged. Exceptions are only logged, not shown or rethrown.
    ''' </summary>
    Public Shared Sub SaveWasteEntryEinzelEingabe(ByVal ds As TORTERIODataSource, RKVId As String, AbfallartId As Integer, Jahr As String, Gewicht As Double, Einzelpreis As Double, kosten As Double, Erloes As Double, Begleitschein As Boolean, Kommentar As String, AbnehmerId As Integer?, zurkvid As String, nebenkosten As Double, Bezeichnung As String, Bemerkung As String, UID As Integer, GrpEinzelEingabeID As Integer, Optional InsertFuerStruktur As Boolean = False)
        Try
            Dim Sql As String = ""
            Dim params As List(Of DbParameter) = New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@rkvid", RKVId))
            params.Add(ds.GetNewParameter("@abfallartid", AbfallartId))
            params.Add(ds.GetNewParameter("@gewicht", Gewicht))
            params.Add(ds.GetNewParameter("@preis", Einzelpreis))
            params.Add(ds.GetNewParameter("@kosten", kosten))
            params.Add(ds.GetNewParameter("@erloes", Erloes))
            params.Add(ds.GetNewParameter("@jahr", Jahr))
            params.Add(ds.GetNewParameter("@begleitschein", Begleitschein))
            params.Add(ds.GetNewParameter("@kommentar", Kommentar))
            params.Add(ds.GetNewParameter("@abnehmerid", IIf(AbnehmerId.HasValue, AbnehmerId, DBNull.Value)))
            params.Add(ds.GetNewParameter("@zurkvid", zurkvid))
            params.Add(ds.GetNewParameter("@nebenkosten", nebenkosten))
            params.Add(ds.GetNewParameter("@bezeichnung", Bezeichnung))
            params.Add(ds.GetNewParameter("@bemerkung", Bemerkung))
            params.Add(ds.GetNewParameter("@chuid", UID))
            params.Add(ds.GetNewParameter("@chdat", Now))

            Sql = "select id from T_ABM_Zuw_EinzelEingabe where rkv_id='" & SqlText(RKVId) & "' and abfallartid=" & AbfallartId & " and jahr='" & SqlText(Jahr) & "' and IDEinzeleingabe= " & GrpEinzelEingabeID

            ' OrElse means the existence query still runs when InsertFuerStruktur is True, but its
            ' result is then ignored.
            If (ds.GetValue(Sql) & "") = String.Empty OrElse InsertFuerStruktur = True Then
                Sql = "insert into T_ABM_Zuw_EinzelEingabe(rkv_id,abfallartid,gewicht,einzelpreis,jahr,erloes,begleitschein,kommentar, " & vbCrLf
                Sql &= "abnehmerid,zurkvid,nebenkosten,bezeichnung," & vbCrLf
                Sql &= "bemerkung,chuid,chdat,IDEinzeleingabe,kosten) values " & vbCrLf
                Sql &= "(@rkvid,@abfallartid,@gewicht,@preis,@jahr,@erloes,@begleitschein" & vbCrLf
                Sql &= ",@kommentar,@abnehmerid,@zurkvid,@nebenkosten,@bezeichnung" & vbCrLf
                Sql &= ",@bemerkung,@chuid,@chdat," & GrpEinzelEingabeID & ",@kosten) " & vbCrLf
            Else
                Sql = "update T_ABM_Zuw_EinzelEingabe  set gewicht=@gewicht,einzelpreis=@preis,erloes=@erloes," & vbCrLf
                Sql &= "begleitschein=@begleitschein,kommentar=@kommentar," & vbCrLf
                Sql &= "abnehmerid=@abnehmerid,zurkvid=@zurkvid,nebenkosten=@nebenkosten," & vbCrLf
                Sql &= "chuid=@chuid,chdat=@chdat,kosten=@kosten " & vbCrLf
                Sql &= " where rkv_id=@rkvid and abfallartid=@abfallartid and jahr=@jahr  and IDEinzeleingabe= " & GrpEinzelEingabeID & vbCrLf
            End If

            ds.ExcecuteNonQuery(Sql, params.ToArray)

        Catch ex As Exception
            LogHandler.LogError(GetType(FMAbfallLayer), "Fehler bei Einfügen einer Einzeleingabe", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Saves the commissioner and zuRKVID on T_ABM_EINZELEINGABE for an RKV id and year. The first
    ''' save creates the 'Summe' header row named "Summeneingabe" with creator and date. Later saves
    ''' update every row of that RKV id and year, not only the 'Summe' row, and stamp the change
    ''' user and date.
    ''' </summary>
    Public Shared Sub SaveCommisary(ByVal ds As TORTERIODataSource, RKVId As String, Beauftragter As String, Jahr As String, UserID As String, ZuRKVID As String)
        Try
            Dim Sql As String = "select * from T_ABM_EINZELEINGABE where rkv_id='" & SqlText(RKVId) & "' and jahr='" & SqlText(Jahr) & "'"
            Dim dt As DataTable = ds.RunQuery(Sql)

            Dim issm As InsertUpateManager = New InsertUpateManager(ds, "T_ABM_EINZELEINGABE")
            issm.AddDataParameter("beauftragter", Beauftragter)
            issm.AddDataParameter("zuRKVID", ZuRKVID)


            ' The branch depends on any row for RKV id and year, whatever its Unterscheidung.
            If dt.Rows.Count = 0 Then

                issm.AddDataParameter("rkv_id", RKVId)
                issm.AddDataParameter("Jahr", Jahr)
                issm.AddDataParameter("Unterscheidung", "Summe")
                issm.AddDataParameter("CRUID", UserID)
                issm.AddDataParameter("CRDAT", Now)
                issm.AddDataParameter("nameEinzeleingabe", "Summeneingabe")

                issm.PerformInsert()
            Else
                issm.AddDataParameter("CHUID", UserID)
                issm.AddDataParameter("CHDAT", Now)
                issm.AddWhereParameter("rkv_id", RKVId)
                issm.AddWhereParameter("Jahr", Jahr)

                issm.PerformUpdate()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMAbfallLayer), "Fehler beim Speichern des Abfallbeauftagten " & vbCrLf & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Takes the first assignment row, keeps the part before the first ';' and left-pads it with
    ''' zeros to seven characters. Example: "4711;99" gives "0004711", while "123456789" keeps only
    ''' its last seven characters, "3456789". An empty value pads to "0000000" and is returned as
    ''' "".
    ''' </summary>
    Public Shared Function GetBeauftragterFromRKVId(ByVal ds As TORTERIODataSource, RKVId As String) As String
        Dim Sql As String = "SELECT beauftragter from T_ABM_BereichLiegZuw where RKV_ID='" & SqlText(RKVId) & "'"
        Dim dt As DataTable = ds.RunQuery(Sql)
        Dim Beauftragter As String = ""
        If dt.Rows.Count > 0 Then
            Dim beauft = dt.Rows(0)("beauftragter").ToString.Split(";")
            If beauft.Length > 0 Then
                Beauftragter = Right("0000000" & beauft(0), 7)
            End If
        End If
        If Beauftragter = "0000000" Then
            Beauftragter = ""
        End If
        Return Beauftragter
    End Function


    ''' <summary>
    ''' Opens the input form modally, centred on its parent. After it closes, the result is read
    ''' from the shared member FAbfallEingabe.PSumme, not from the form instance. No return type is
    ''' declared, so the function returns Object.
    ''' </summary>
    Public Shared Function ShowWerteEingabe(ByVal ds As TORTERIODataSource, Bereich As String, DetailID As String, Ueberschrift As String, Jahr As String, Art As String, ico As System.Drawing.Icon)
        Dim frmAbfallEingabe = New FAbfallEingabe(ds, Bereich, DetailID, Ueberschrift, Jahr, Art)
        With frmAbfallEingabe
            .StartPosition = FormStartPosition.CenterParent
            .Icon = ico
            .ShowDialog()
        End With
        Return FAbfallEingabe.PSumme
    End Function


    ''' <summary>
    ''' Builds the site list from a UNION of three sources: sites (Status '1', rkv_id = liegid),
    ''' objects (Status '2', rkv_id = liegid + '-' + objid, e.g. 123456-7) and extra areas (Status
    ''' '3'). Each row is then joined to its area assignment, area name and owning site. UNION also
    ''' drops exact duplicate rows.
    ''' </summary>
    Public Shared Function GetAlleAbfallLiegenschaften(ByVal m_ds As TORTERIODataSource, ShowAufgelassen As Boolean) As DataTable
        Try
            Dim Sql As String = ""
            Sql = "select standort,ergebnis.liegid,status,ergebnis.rkv_id,bereichid,bereichname,ergebnis.objekttyp,0 as [Required], " & vbCrLf
            Sql &= "lieg.aufgelassen from" & vbCrLf
            Sql &= "(" & vbCrLf
            Sql &= "		select wirtschaftskoerper + ', '+ strasse + ' '+ convert(nvarchar,hausnr) + ', ' + convert(nvarchar,plz) +  ' ' + ort as standort, liegid,'1'  as Status," & vbCrLf
            Sql &= "		liegid as rkv_id,objekttyp as objekttyp" & vbCrLf
            Sql &= "		from t_liegenschaft" & vbCrLf
            ' Without ShowAufgelassen, sites whose owner is 'AUFGELASSEN' are dropped, and objects
            ' are also dropped when they carry a nonzero AufgelassenDatum.
            If ShowAufgelassen = False Then
                Sql &= "		where  t_liegenschaft.Eigentuemer  Not Like 'AUFGELASSEN'" & vbCrLf
            End If
            Sql &= "		union" & vbCrLf
            Sql &= "		select T_LIEGENSCHAFT.Wirtschaftskoerper + ', ' + isnull(a.bez,'') + '' + case when a.strasse is null or LEN(a.strasse) = 0 then ' ' else ',' + a.STRASSE end  + convert(nvarchar,isnull(a.hausnr,'')) + ', ' + convert(nvarchar,isnull(plz,'')) +  ' ' + isnull(ort,''),a.liegid,'2',a.liegid + '-' + a.[objid] as rkv_id,t_liegenschaft.objekttyp" & vbCrLf
            Sql &= "		from t_objekt a " & vbCrLf
            Sql &= "		left join t_liegenschaft on a.liegid = t_liegenschaft.liegid      " & vbCrLf
            If ShowAufgelassen = False Then
                Sql &= "		where t_liegenschaft.Eigentuemer  Not Like 'AUFGELASSEN' " & vbCrLf
                Sql &= "		and (a.AufgelassenDatum is null or a.AufgelassenDatum = 0)" & vbCrLf
            End If
            Sql &= "		union" & vbCrLf
            Sql &= "		select standort,rkv_id_rechte,'3',rkv_id,'' from t_abm_zusaetzlicheBereiche" & vbCrLf
            Sql &= ") as ergebnis " & vbCrLf
            ' The assignment's rkv_id is cut to its first ten characters before matching. The site
            ' used for the aufgelassen column is found from the first six characters of the
            ' result's rkv_id.
            Sql &= "left join t_abm_bereichliegZuw on ergebnis.rkv_id = left(t_abm_bereichliegzuw.rkv_id,10) " & vbCrLf
            Sql &= "left join t_abm_bereichdef on t_abm_bereichliegzuw.bereichid = t_abm_bereichdef.id  " & vbCrLf
            Sql &= "left join t_liegenschaft as lieg on left(ergebnis.rkv_id,6)=lieg.liegid" & vbCrLf
            Sql &= "order by ergebnis.rkv_id"

            Dim dt As DataTable = m_ds.RunQuery(Sql)
            Return dt
        Catch ex As Exception
            ' Errors are shown to the user and the caller gets Nothing instead of a table.
            LogHandler.ShowError(GetType(FMAbfallLayer), "Fehler beim Auslesen der Liegenschaften " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

#End Region

End Class
