Imports Newtonsoft.Json
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    ''' <summary>Ein Ereignis der Prozesssteuerung (Zeile von T_PM_EVROOT).</summary>
    Public Class PMEvent
        Public Property EventId As Integer
        Public Property Bereich As String
        Public Property SubBereich As String
        Public Property ZuID As String
        Public Property CRDAT As Date
        Public Property CRUID As Integer
    End Class

    ''' <summary>
    ''' Client der Prozesssteuerung: legt Ereignisse (T_PM_EVROOT: Bereich, SubBereich, ZuID, Parameter als JSON)
    ''' an, die der Prozessdienst abarbeitet (Mails über T_PM_EMAIL), bricht offene ab und liest sie.
    ''' Status: 0 offen, 1 abgebrochen, 2 erledigt.
    ''' </summary>
    Public Class PMClient
        Public Const StatusOffen As Integer = 0
        Public Const StatusAbgebrochen As Integer = 1

        Public Shared Function CreateEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, zuId As String, Optional param As Object = Nothing, Optional uid As Integer = 0) As Integer
            Dim sql As String = "INSERT INTO T_PM_EVROOT (Bereich, SubBereich, ZuID, Param, ParamType, Status, CRUID, CRDAT) VALUES (@bereich, @sub, @zuid, @param, @type, @status, @uid, @crdat)"
            ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich), ds.GetNewParameter("@zuid", zuId),
                                ds.GetNewParameter("@param", If(param Is Nothing, Nothing, JsonConvert.SerializeObject(param))),
                                ds.GetNewParameter("@type", If(param Is Nothing, Nothing, param.GetType().FullName)),
                                ds.GetNewParameter("@status", StatusOffen), ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@crdat", Now))
            Return CInt(ds.GetValue("SELECT MAX(ID) FROM T_PM_EVROOT WHERE Bereich = @bereich AND SubBereich = @sub AND ZuID = @zuid",
                                    ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich), ds.GetNewParameter("@zuid", zuId)))
        End Function

        ''' <summary>Bricht die offenen Ereignisse gleicher Art ab und legt ein neues an.</summary>
        Public Shared Function CreateEventAbortExsisting(ds As TORTERIODataSource, bereich As String, subBereich As String, zuId As String, Optional param As Object = Nothing, Optional uid As Integer = 0) As Integer
            AbortEvent(ds, bereich, subBereich, zuId)
            Return CreateEvent(ds, bereich, subBereich, zuId, param, uid)
        End Function

        ''' <summary>Bricht die offenen Ereignisse ab; True, wenn eines abgebrochen wurde.</summary>
        Public Shared Function AbortEvent(ds As TORTERIODataSource, bereich As String, subBereich As String, zuId As String) As Boolean
            Return ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT SET Status = @abort WHERE Bereich = @bereich AND SubBereich = @sub AND ZuID = @zuid AND Status = @offen",
                                       ds.GetNewParameter("@abort", StatusAbgebrochen), ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich),
                                       ds.GetNewParameter("@zuid", zuId), ds.GetNewParameter("@offen", StatusOffen)) > 0
        End Function

        Public Shared Function AbortEvent(ds As TORTERIODataSource, eventId As Integer) As Boolean
            Return ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT SET Status = @abort WHERE ID = @id AND Status = @offen",
                                       ds.GetNewParameter("@abort", StatusAbgebrochen), ds.GetNewParameter("@id", eventId), ds.GetNewParameter("@offen", StatusOffen)) > 0
        End Function

        ''' <summary>Die offenen Ereignisse je EventId.</summary>
        Public Shared Function GetEvents(ds As TORTERIODataSource, bereich As String, subBereich As String, zuId As String) As Dictionary(Of String, PMEvent)
            Dim dt As DataTable = ds.RunQuery("SELECT ID, Bereich, SubBereich, ZuID, CRDAT, CRUID FROM T_PM_EVROOT WHERE Bereich = @bereich AND SubBereich = @sub AND ZuID = @zuid AND Status = @offen ORDER BY ID",
                                              ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich), ds.GetNewParameter("@zuid", zuId), ds.GetNewParameter("@offen", StatusOffen))
            Dim result As New Dictionary(Of String, PMEvent)
            For Each r As DataRow In dt.Rows
                Dim ev As New PMEvent With {.EventId = CInt(r("ID")), .Bereich = r("Bereich").ToString, .SubBereich = r("SubBereich").ToString, .ZuID = r("ZuID").ToString}
                If Not IsDBNull(r("CRDAT")) Then ev.CRDAT = CDate(r("CRDAT"))
                If Not IsDBNull(r("CRUID")) Then ev.CRUID = CInt(r("CRUID"))
                result(ev.EventId.ToString) = ev
            Next
            Return result
        End Function

        ''' <summary>Der Parameter des Ereignisses als T; Nothing, wenn er fehlt oder kein T ist.</summary>
        Public Shared Function GetEventParam(Of T)(ds As TORTERIODataSource, eventId As Integer) As T
            Dim row As DataTable = ds.RunQuery("SELECT Param, ParamType FROM T_PM_EVROOT WHERE ID = @id", ds.GetNewParameter("@id", eventId))
            If row.Rows.Count = 0 OrElse IsDBNull(row.Rows(0)("Param")) Then Return Nothing
            If Not IsDBNull(row.Rows(0)("ParamType")) AndAlso row.Rows(0)("ParamType").ToString <> GetType(T).FullName Then Return Nothing
            Try
                Return JsonConvert.DeserializeObject(Of T)(row.Rows(0)("Param").ToString)
            Catch ex As JsonException
                Return Nothing
            End Try
        End Function

        ''' <summary>Id der Wartungsaufgabe (T_PM_TASK) zu RKV-Id, Bereich und Aufgabe, sonst Nothing.</summary>
        Public Shared Function TaskExists(ds As TORTERIODataSource, rkvId As String, range As String, task As String) As Integer?
            Dim id As Object = ds.GetValue("SELECT MIN(Id) FROM T_PM_TASK WHERE RKV_Id = @rkvid AND Range = @range AND Task = @task",
                                           ds.GetNewParameter("@rkvid", rkvId), ds.GetNewParameter("@range", range), ds.GetNewParameter("@task", task))
            If id Is Nothing OrElse IsDBNull(id) Then Return Nothing
            Return CInt(id)
        End Function

    End Class

End Namespace
