' Writes uniform log rows into T_FM_LOG, the same table the statistics collectors query by
' application, sub-application and context. The connection-based WriteLog gathers the host name
' and first IPv4 address and derives two numbers from the current time and the UID. It optionally
' encrypts the context info, then inserts the row with a parameterized command. The data-source
' overload forwards its connection and reports exceptions through LogHandler, and TraceInstance
' exposes both overloads through PlugInLib.IDBTrace.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Statistics

''' <summary>
''' Eine Funkton zum einheitlichen Schreiben von Log-Einträgen. Die Routine bekommt eine schon geöffnete Datenbank mitgeliefert
''' </summary>
Public Class Trace


    Public Shared Sub WriteLog(cn As DbConnection, UID As Integer, AppName As String, SubAppName As String,
                               Msg As String, Context As String, ContextInfo As String, Optional EncodeContextInfo As Boolean = True)


        ' A single timestamp is taken so that the DATE column, UTC_BIN and the stored UID value
        ' all derive from the same instant.
        Dim newTime As DateTime = Now
        Dim i1 As Integer = 0
        Dim ip As String = String.Empty

        Dim cname As String = String.Empty
        ' If GetHostName fails, cname stays empty and ip becomes CANNOT RESOLVE. An empty address
        ' list leaves ip empty, while a list without IPv4 addresses gives NO IPV4.
        Try
            cname = Dns.GetHostName()
            Dim he = Dns.GetHostEntry(cname)
            If he.AddressList IsNot Nothing AndAlso he.AddressList.Length > 0 Then
                For Each a In he.AddressList
                    If a.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        ip = a.ToString
                        Exit For
                    End If
                Next
                If ip = String.Empty Then ip = "NO IPV4"
            End If

        Catch ex As Exception
            ip = "CANNOT RESOLVE"
        End Try

        Dim ms As Integer
        Dim sec As Integer
        Dim min As Integer

        ms = newTime.Millisecond
        sec = newTime.Second
        min = newTime.Minute

        ' The stored UID is derived rather than passed through; for example, UID 5 at millisecond
        ' 3 gives 5 * 10 * 73 = 3650.
        i1 = UID * (ms + 7) * 73
        ' Packs the time parts into one integer: the minute in bits 0 to 5, the second from bit 6
        ' and the millisecond from bit 12. For example, 3 ms, 10 s and 20 min give 12288 + 640 +
        ' 20 = 12948.
        Dim UTC = (ms << 12) + (sec << 6) + min

        Dim contextInfo2 As String = ContextInfo
        ' Empty context info is stored as it is; any other value is encrypted with a fixed
        ' password and salt unless the caller passes EncodeContextInfo as False.
        If ContextInfo <> String.Empty Then
            If EncodeContextInfo Then
                contextInfo2 = Crypto.AESCrypto.EncryptByPassword(ContextInfo, "<CONTEXT_PASSWORD>", "<CONTEXT_SALT>")
            End If
        End If

        Try
            ' A closed connection is opened here and left open, so closing it remains the caller's
            ' job.
            If cn.State <> ConnectionState.Open Then
                cn.Open()
            End If
            Dim dbComm As DbCommand = cn.CreateCommand
            dbComm.CommandText = "INSERT INTO T_FM_LOG (DATE,UTC_BIN,APP_NAME,SUBAPP_NAME,MSG,CONTEXT,CONTEXT_INFO,CNAM,IP,UID) " &
                                     "VALUES (@date,@utc,@appname,@subappname,@msg,@context,@context_info,@cnam,@ip,@uid)"

            Dim par1 = New SqlParameter("date", newTime)
            par1.DbType = DbType.DateTime
            dbComm.Parameters.Add(par1)
            dbComm.Parameters.Add(New SqlParameter("utc", UTC))
            dbComm.Parameters.Add(New SqlParameter("appname", AppName))
            dbComm.Parameters.Add(New SqlParameter("subappname", SubAppName))
            dbComm.Parameters.Add(New SqlParameter("msg", Msg))
            dbComm.Parameters.Add(New SqlParameter("context", Context))
            dbComm.Parameters.Add(New SqlParameter("context_info", contextInfo2))
            dbComm.Parameters.Add(New SqlParameter("cnam", cname))
            dbComm.Parameters.Add(New SqlParameter("ip", ip))
            dbComm.Parameters.Add(New SqlParameter("uid", i1))

            ' Errors from opening the connection, building the command or executing the insert are
            ' swallowed, so a failed insert never reaches the caller.
            dbComm.ExecuteNonQuery()
            dbComm.Dispose()

        Catch ex As Exception

        Finally
        End Try
    End Sub

    Public Shared Sub WriteLog(ds As TORTERIODataSource, UID As Integer, AppName As String, SubAppName As String,
                               Msg As String, Context As String, ContextInfo As String, Optional EncodeContextInfo As Boolean = True)

        Try
            ' The connection overload swallows its own database errors, so this handler only sees
            ' failures outside its try blocks, such as reading ds.Connection or encrypting the
            ' context info.
            WriteLog(ds.Connection, UID, AppName, SubAppName, Msg, Context, ContextInfo, EncodeContextInfo)
        Catch ex As Exception
            LogHandler.LogError(GetType(Trace), ex.ToString, ex)
        End Try

    End Sub


End Class

Public Class TraceInstance
    Implements PlugInLib.IDBTrace
    Public Sub WriteLog(ds As XMLStructure.TORTERIODataSource, UID As Integer, AppName As String, SubAppName As String,
                       Msg As String, Context As String, ContextInfo As String, Optional EncodeContextInfo As Boolean = True) Implements PlugInLib.IDBTrace.WriteLog
        Trace.WriteLog(ds, UID, AppName, SubAppName, Msg, Context, ContextInfo, EncodeContextInfo)
    End Sub


    ''' <summary>
    ''' Implements the connection-based IDBTrace.WriteLog overload by forwarding to Trace.
    ''' </summary>
    Public Sub WriteLog1(cn As Common.DbConnection, UID As Integer, AppName As String, SubAppName As String, Msg As String, Context As String, ContextInfo As String, Optional EncodeContextInfo As Boolean = True) Implements PlugInLib.IDBTrace.WriteLog
        Trace.WriteLog(cn, UID, AppName, SubAppName, Msg, Context, ContextInfo, EncodeContextInfo)
    End Sub
End Class
