' Writes, aborts and reads process-control events in T_PM_EVROOT, plus one lookup in T_PM_TASK.
' Each event is inserted in State 0 under a new GUID string. It is later matched either by that id
' or by the triple Bereich/SubBereich/EventKey, and the abort calls and GetEvents only touch rows
' still in State 0, so an aborted event is never reopened here. CreateEventAbortExsisting runs an
' abort and then a create, so the triple's earlier open events are closed before the new one
' exists. Param travels as JSON text: CreateEvent serializes it and GetEventParam reads it back
' into a type the caller chooses.
Imports Newtonsoft.Json
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    ''' <summary>Ein Ereignis der Prozesssteuerung (Zeile von T_PM_EVROOT).</summary>
    Public Class PMEvent
        Public Property EventId As String
        Public Property Bereich As String
        Public Property SubBereich As String
        Public Property EventKey As String
        ''' <summary>
        ''' CRDAT and CRUID keep their type defaults when the column is NULL, because GetEvents only
        ''' assigns them for non-null values.
        ''' </summary>
        Public Property CRDAT As Date
        Public Property CRUID As Integer
    End Class

    ''' <summary>
    ''' Client der Prozesssteuerung: legt Ereignisse (T_PM_EVROOT: EventId, Bereich, SubBereich, EventKey, Param als
    ''' JSON) an, die der Prozessdienst abarbeitet (Mails über T_PM_EMAIL), bricht offene ab und liest sie.
    ''' State: 0 offen, 1 abgebrochen, 2 erledigt.
    ''' </summary>
    Public Class PMClient
        ''' <summary>
        ''' Only these two states are written or matched in this class.
        ''' </summary>
        Public Const StatusOffen As Integer = 0
        Public Const StatusAbgebrochen As Integer = 1

        ''' <summary>Legt ein offenes Ereignis an und liefert seine EventId.</summary>
        Public Shared Function CreateEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, eventKey As String, Optional param As Object = Nothing, Optional uid As Integer = 0) As String
            ' The fresh GUID string is the event's key; callers keep it to abort this exact event
            ' or read its parameter.
            Dim eventId As String = Guid.NewGuid().ToString()
            Dim sql As String = "INSERT INTO T_PM_EVROOT (EventId, Bereich, SubBereich, EventKey, Param, State, CRUID, CRDAT) VALUES (@eventid, @bereich, @sub, @key, @param, @state, @uid, @crdat)"
            ' A missing param is passed as Nothing and anything else as its Json.NET text; the
            ' creation time is the local clock (Now), and uid is 0 unless the caller gives one.
            ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@eventid", eventId), ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich),
                                ds.GetNewParameter("@key", eventKey), ds.GetNewParameter("@param", If(param Is Nothing, Nothing, JsonConvert.SerializeObject(param))),
                                ds.GetNewParameter("@state", StatusOffen), ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@crdat", Now))
            Return eventId
        End Function

        ''' <summary>Bricht die offenen Ereignisse gleicher Art ab und legt ein neues an.</summary>
        Public Shared Function CreateEventAbortExsisting(ds As TORTERIODataSource, bereich As String, subBereich As String, eventKey As String, Optional param As Object = Nothing, Optional uid As Integer = 0) As String
            ' The abort must come first; otherwise its State = open condition would also catch the
            ' event just created. Its Boolean result is ignored, so it makes no difference whether
            ' anything was open.
            AbortEvent(ds, bereich, subBereich, eventKey)
            Return CreateEvent(ds, bereich, subBereich, eventKey, param, uid)
        End Function

        ''' <summary>Bricht die offenen Ereignisse ab; True, wenn eines abgebrochen wurde.</summary>
        Public Shared Function AbortEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, eventKey As String) As Boolean
            ' ExcecuteNonQuery's affected-row count decides the result. For example, two open
            ' matching rows give 2 and True, and none gives False. Rows that are already aborted
            ' are not touched or re-dated.
            Return ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT SET State = @abort, CHDAT = @chdat WHERE Bereich = @bereich AND SubBereich = @sub AND EventKey = @key AND State = @offen",
                                       ds.GetNewParameter("@abort", StatusAbgebrochen), ds.GetNewParameter("@chdat", Now), ds.GetNewParameter("@bereich", bereich),
                                       ds.GetNewParameter("@sub", subBereich), ds.GetNewParameter("@key", eventKey), ds.GetNewParameter("@offen", StatusOffen)) > 0
        End Function

        ''' <summary>
        ''' Same rule for one event by id: False when the id is unknown or the event is no longer
        ''' open.
        ''' </summary>
        Public Shared Function AbortEvent(ds As TORTERIODataSource, eventId As String) As Boolean
            Return ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT SET State = @abort, CHDAT = @chdat WHERE EventId = @id AND State = @offen",
                                       ds.GetNewParameter("@abort", StatusAbgebrochen), ds.GetNewParameter("@chdat", Now), ds.GetNewParameter("@id", eventId),
                                       ds.GetNewParameter("@offen", StatusOffen)) > 0
        End Function

        ''' <summary>Die offenen Ereignisse je EventId.</summary>
        Public Shared Function GetEvents(ds As TORTERIODataSource, bereich As String, subBereich As String, eventKey As String) As Dictionary(Of String, PMEvent)
            ' Only open events of the triple are read, ordered by the table's ID column, so the
            ' loop fills the dictionary in that order.
            Dim dt As DataTable = ds.RunQuery("SELECT EventId, Bereich, SubBereich, EventKey, CRDAT, CRUID FROM T_PM_EVROOT WHERE Bereich = @bereich AND SubBereich = @sub AND EventKey = @key AND State = @offen ORDER BY ID",
                                              ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich), ds.GetNewParameter("@key", eventKey), ds.GetNewParameter("@offen", StatusOffen))
            Dim result As New Dictionary(Of String, PMEvent)
            For Each r As DataRow In dt.Rows
                Dim ev As New PMEvent With {.EventId = r("EventId").ToString, .Bereich = r("Bereich").ToString, .SubBereich = r("SubBereich").ToString, .EventKey = r("EventKey").ToString}
                If Not IsDBNull(r("CRDAT")) Then ev.CRDAT = CDate(r("CRDAT"))
                If Not IsDBNull(r("CRUID")) Then ev.CRUID = CInt(r("CRUID"))
                ' Indexer assignment rather than Add, so a repeated EventId replaces the earlier
                ' entry instead of throwing.
                result(ev.EventId) = ev
            Next
            Return result
        End Function

        ''' <summary>Der Parameter des Ereignisses als T; Nothing, wenn er fehlt oder sich nicht als T lesen lässt.</summary>
        Public Shared Function GetEventParam(Of T)(ds As TORTERIODataSource, eventId As String) As T
            Dim param As Object = ds.GetValue("SELECT Param FROM T_PM_EVROOT WHERE EventId = @id", ds.GetNewParameter("@id", eventId))
            ' Return Nothing yields T's default: null for reference types, zero or empty for value
            ' types. It covers an unknown id as well as a NULL Param.
            If param Is Nothing OrElse IsDBNull(param) Then Return Nothing
            Try
                ' MissingMemberHandling.Error makes JSON properties that T lacks throw a
                ' JsonException. A param written for another shape therefore yields Nothing
                ' through the catch instead of a half-filled object; other exception types still
                ' propagate.
                Return JsonConvert.DeserializeObject(Of T)(param.ToString, New JsonSerializerSettings With {.MissingMemberHandling = MissingMemberHandling.Error})
            Catch ex As JsonException
                Return Nothing
            End Try
        End Function

        ''' <summary>Id der Wartungsaufgabe (T_PM_TASK) zu RKV-Id, Bereich und Aufgabe, sonst Nothing.</summary>
        Public Shared Function TaskExists(ds As TORTERIODataSource, rkvId As String, range As String, task As String) As Integer?
            ' MIN(Id) returns one row even without a match, holding NULL, hence the DBNull check
            ' below; with several matches the smallest Id wins.
            Dim id As Object = ds.GetValue("SELECT MIN(Id) FROM T_PM_TASK WHERE RKV_Id = @rkvid AND Range = @range AND Task = @task",
                                           ds.GetNewParameter("@rkvid", rkvId), ds.GetNewParameter("@range", range), ds.GetNewParameter("@task", task))
            If id Is Nothing OrElse IsDBNull(id) Then Return Nothing
            Return CInt(id)
        End Function

    End Class

End Namespace
