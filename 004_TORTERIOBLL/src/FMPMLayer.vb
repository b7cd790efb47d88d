' Task rows in T_PM_TASK are written and removed here, and inbox mail is read and marked as
' handled. Each method builds SQL text, passes it with any parameters to the given data source,
' and returns what that source yields; nothing is kept between calls. Mails returned as unhandled
' can afterwards be recorded in the handled table.
Imports TORTERIO.XMLStructure

''' <summary>
''' Shared data-access helpers for maintenance tasks and the e-mail inbox. Every method runs its SQL
''' through the TORTERIODataSource it is given.
''' </summary>
Public Class FMPMLayer
    'T_PM_TASK
    Public Shared Function AddTask(ds As TORTERIODataSource, RKVId As String, Range As String, Task As String, Value As String, Uid As Integer) As Integer
        Return AddTask(ds, RKVId, Range, Task, Value, Nothing, Nothing, 0, Uid)
    End Function
    Public Shared Function AddTask(ds As TORTERIODataSource, RKVId As String, Range As String, Task As String, Value As String, PNR As String, PNRSub As String, Uid As Integer) As Integer
        Return AddTask(ds, RKVId, Range, Task, Value, PNR, PNRSub, 0, Uid)
    End Function
    Public Shared Function AddTask(ds As TORTERIODataSource, RKVId As String, Range As String, Task As String, Value As String, ToUid As Integer, Uid As Integer) As Integer
        Return AddTask(ds, RKVId, Range, Task, Value, Nothing, Nothing, ToUid, Uid)
    End Function
    Public Shared Function AddTask(ds As TORTERIODataSource, RKVId As String, Range As String, Task As String, Value As String, PNR As String, PNRSub As String, ToUID As Integer, Uid As Integer) As Integer
        ' Any exception in the insert or the read-back is caught and discarded, so the caller
        ' receives -1 instead of an error.
        Try
            Dim Param As New List(Of System.Data.Common.DbParameter)
            Param.Add(ds.GetNewParameter("rkvid", RKVId))
            Param.Add(ds.GetNewParameter("range", Range))
            Param.Add(ds.GetNewParameter("task", Task))
            Param.Add(ds.GetNewParameter("value", IIf(Value Is Nothing, System.DBNull.Value, Value)))
            Param.Add(ds.GetNewParameter("pnr", IIf(PNR Is Nothing, System.DBNull.Value, PNR)))
            Param.Add(ds.GetNewParameter("pnrsub", IIf(PNRSub Is Nothing, System.DBNull.Value, PNRSub)))
            ' A recipient of 0 means no user, so the column gets NULL; ToUID 7, for example, is
            ' stored as 7.
            Param.Add(ds.GetNewParameter("uid", IIf(ToUID = 0, System.DBNull.Value, ToUID)))
            Param.Add(ds.GetNewParameter("cruid", Uid))
            Param.Add(ds.GetNewParameter("chuid", Uid))

            Dim SQL As String
            ' Creator and last changer are both set to Uid, and both dates are set to the
            ' database's current time.
            SQL = "INSERT INTO T_PM_TASK (RKV_Id,Range,Task,PNR,PNRSub,UID,CRDAT,CRUID,CHDAT,CHUID) "
            SQL &= "VALUES (@rkvid,@range,@task,@pnr,@pnrsub,@uid,GetDate(),@cruid,GetDate(),@chuid)"
            ds.ExcecuteNonQuery(SQL, Param.ToArray)

            ' The Id is taken as the highest Id in the table after the insert, not from the insert
            ' statement itself.
            Dim Id As Integer = ds.GetValue("SELECT MAX(Id) FROM T_PM_TASK")
            Return Id
        Catch ex As Exception

        End Try
        Return -1
    End Function
    Public Shared Sub DeleteTask(ds As TORTERIODataSource, Id As Integer)
        ' The integer Id is joined into the SQL text directly; if no row matches, nothing is
        ' deleted and no error is raised.
        Dim SQL As String = "DELETE FROM T_PM_TASK WHERE ID=" & Id
        ds.ExcecuteNonQuery(SQL)
    End Sub

    Public Shared Function SelectUnhandledInboxMails(ds As TORTERIODataSource) As DataTable
        Dim query As String =
            "select * from [dbo].[T_PM_EMAIL_INBOX] as mail
"
        ' The left join keeps every inbox mail, and the where clause keeps only those with no
        ' matching handled row.
        query &= "left join [dbo].[T_PM_EMAIL_INBOX_HANDLED] As handled On Mail.id = handled.email_id
"
        query &= "where handled.email_id is null
"

        Return ds.RunQuery(query)
    End Function
    Public Shared Sub InsertInboxMailHandled(ds As TORTERIODataSource, mailId As Integer)
        ds.ExcecuteNonQuery(
            "insert into T_PM_EMAIL_INBOX_HANDLED (mail_id,[HANDLED_DATE]) values (" & mailId & ",GETDATE() )")
    End Sub
End Class
