' Benchmarks the database server with a fixed set of probes and bundles the raw timings into one
' record with a score. GetStatistics runs the probes one after another in the order written: file
' upload, data transfer, CPU, temp-table I/O, I/O in the connected database, and two single-row
' reads. Every probe except the first single-row read catches errors and returns a zero or empty
' result, and most of them log the error first. DatabasePerformanceStatistics divides each raw
' value by a constant in ReferenceValues and averages five of those ratios into the metric.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.DatabasePerformance)>
Public Class DatabasePerformanceStatisticsProvider
    Inherits StatisticsCollector(Of DatabasePerformanceStatisticsProvider.DatabasePerformanceStatistics)
    ''' <summary>
    ''' Spins a square-root loop on the server for 30 seconds and returns the last result, so a
    ''' larger value means more iterations finished in that time.
    ''' </summary>
    Private Const CPU_SQL = "DECLARE @T DATETIME, @i bigint = 2, @res float ;SET @T = GETDATE();WHILE DATEADD(SECOND,30, @T)> GETDATE() begin SET @res = sqrt(@i); set @i = @i+1 END;select @res"
    Private Const DATA_SQL = "select * from ((select top 2000 name from sys.all_columns) a cross join (select top 1000 * from sys.all_objects) b)"
    Private Const FILE_UPLOAD_SQL = "select @file tempfile into #tempfilebenchmark;drop table #tempfilebenchmark; select 0"
    Private Const IO_SQL = "select c.name a,o.name b into #tempbenchmark from (select top 10000 name from sys.all_columns) c cross join (select top 10000 * from sys.all_objects) o;drop table #tempbenchmark; select 0"
    Private Const IO_OWN_DB_SQL = "select c.name a,o.name b into StatistikTempData from (select top 10000 name from sys.all_columns) c cross join (select top 10000 * from sys.all_objects) o;drop table StatistikTempData; select 0"
    Private Const SINGLE_ROW_SQL = "select top 1 id from t_liegenschaft"
    Private Const SINGLE_ROW_SQL_OTHER_TABLE = "select top 1 id from StatistikSingleRow"

    Sub New(ds As TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Overrides Function GetStatistics() As DatabasePerformanceStatistics
        Dim fileUpload = GetFilePerformance
        Dim transfer = GetTransferPerformance
        Dim cpu = GetCPUPerformance
        Dim io = GetIOPerformance()
        Dim ioOwnDB = GetIOPerformanceOwnDB
        Dim singleRow = GetSingleRowPerformance()
        Dim singleRowOtherTable = GetSingleRowOtheTablePerformance()
        Return New DatabasePerformanceStatistics With {
            .BytesPerSecTransferRaw = transfer,
            .ElapsedTimeIORaw = io,
            .ResultsCPURaw = cpu,
            .ElapsedTimeFileUpload = fileUpload,
            .ElapsedTimeSingleRowQuery = singleRow,
            .ElapsedTimeSingleRowQueryOtherTable = singleRowOtherTable,
            .ElapsedTimeIOOwnDBRaw = ioOwnDB
    }
    End Function

    Private Function GetCPUPerformance() As DatabasePerformanceStatistics.CPUResult
        ' repeat once per local CPU
        Dim repCounter = Enumerable.Repeat(Of Integer)(1, Environment.ProcessorCount)
        ' Builds one lazy query per local processor; no query runs until its Value is read.
        Dim tasks = repCounter.Select(Function(__) New Lazy(Of DataTable)(Function() ds.RunQueryTimeOut(CPU_SQL, 900)))
        Try
            ' AsParallel reads the Lazy values on several threads, so the server loops run at the
            ' same time, and ToList forces all of them to run inside the Try.
            Dim tablesTasks = tasks.AsParallel.Select(Function(t) t.Value).ToList
            Dim rows = tablesTasks.SelectMany(Function(dt) dt.AsEnumerable.Select(Function(row) CType(row.Item(0), Double)))
            ' If no rows come back, Min throws, and the Catch turns that into an all-zero result.
            Return ParseCPUStatistics(rows)
        Catch ex As Exception
            LogHandler.LogError(Me.GetType(), "Fehler beim holen der DB-CPU-Statistik", ex)
            Return New DatabasePerformanceStatistics.CPUResult With {.Average = 0, .Max = 0, .Min = 0}
        End Try
    End Function

    Private Function GetFilePerformance() As TimeSpan
        Try
            ' The test file size is 500 * 1024^2 = 524,288,000 bytes.
            Using testFile = New Helpers.TestFile(500 * (1024 ^ 2))
                Dim res As TimeSpan
                Using fStream = IO.File.OpenRead(testFile.Path)
                    Dim path = testFile.Path
                    Dim sw = New Stopwatch
                    sw.Start()
                    ' Only the query that sends the stream as the @file parameter is timed; the
                    ' server copies it into a temp table and drops the table again.
                    ds.RunQueryTimeOut(FILE_UPLOAD_SQL, 500, {ds.GetNewParameter("file", fStream)})
                    sw.Stop()
                    res = sw.Elapsed
                End Using
                Return res
            End Using
        Catch ex As Exception
            ' Any failure yields a zero TimeSpan, and nothing is logged.
            Return New TimeSpan
        End Try
    End Function

    Private Function GetIOPerformance() As TimeSpan
        Dim sw = New Stopwatch
        sw.Start()
        Try
            ' Up to 10000 x 10000 rows are written into a temp table, so this mostly times the
            ' server's write work, plus the round trip.
            ds.RunQueryTimeOut(IO_SQL, 600)
        Catch ex As Exception
            LogHandler.LogError(Me.GetType(), "Fehler beim holen der DB-IO-Statistik", ex)
            ' Nothing for a TimeSpan is TimeSpan.Zero, which the weighted property turns into 0.
            Return Nothing
        End Try
        sw.Stop()
        Return sw.Elapsed
    End Function

    Private Function GetIOPerformanceOwnDB() As TimeSpan
        Dim sw = New Stopwatch
        sw.Start()
        Try
            ' Applies the same load as GetIOPerformance, but into a regular table in the connected
            ' database, which is dropped afterwards.
            ds.RunQueryTimeOut(IO_OWN_DB_SQL, 600)
        Catch ex As Exception
            LogHandler.LogError(Me.GetType(), "Fehler beim holen der DB-IO-Statistik", ex)
            Return Nothing
        End Try
        sw.Stop()
        Return sw.Elapsed
    End Function

    Private Function GetSingleRowPerformance() As TimeSpan
        Dim sw = New Stopwatch
        sw.Start()
        ' There is no Try here, so an error in this query propagates out of GetStatistics.
        ds.RunQuery(SINGLE_ROW_SQL)
        sw.Stop()
        Return sw.Elapsed
    End Function

    Private Function GetSingleRowOtheTablePerformance() As TimeSpan
        Dim sw = New Stopwatch
        sw.Start()
        Try
            ds.RunQuery(SINGLE_ROW_SQL_OTHER_TABLE)
        Catch ex As Exception
            LogHandler.LogError(Me.GetType(), "Fehler beim holen der DB-IO-Statistik", ex)
            Return Nothing
        End Try
        sw.Stop()
        Return sw.Elapsed
    End Function

    Private Function GetTransferPerformance() As Double
        Try
            Dim sw = New Stopwatch
            sw.Start()
            ' Only the fetch is timed; the serialization that follows only measures how large the
            ' data is.
            Dim data = ds.RunQueryTimeOut(DATA_SQL, 600)
            sw.Stop()
            Dim elapsedTime = sw.Elapsed
            Dim path = IO.Path.GetTempFileName
            Dim fStream = IO.File.OpenWrite(path)
            Dim serializer = Newtonsoft.Json.JsonSerializer.Create(New Newtonsoft.Json.JsonSerializerSettings With {.ReferenceLoopHandling = Newtonsoft.Json.ReferenceLoopHandling.Ignore})
            ' The DataTable is written as JSON to the temp file. Disposing the StreamWriter also
            ' closes fStream, so FileInfo sees the full length.
            Using streamWriter = New IO.StreamWriter(fStream)
                Using jsonWriter = New Newtonsoft.Json.JsonTextWriter(streamWriter)
                    serializer.Serialize(jsonWriter, data)
                End Using
            End Using
            Dim bytes = New IO.FileInfo(path).Length
            ' For example, 26,000,000 bytes in 1 s gives 26,000,000 bytes per second, which weighs
            ' exactly 1.0 against TransferTime.
            Dim bytesPerSecond = bytes / elapsedTime.TotalSeconds
            IO.File.Delete(path)
            Return bytesPerSecond
        Catch ex As Exception
            LogHandler.LogError(Me.GetType(), "Fehler beim holen der DB-Transfer-Statistik", ex)
            Return 0
        End Try
    End Function

    Private Function ParseCPUStatistics(results As IEnumerable(Of Double)) As DatabasePerformanceStatistics.CPUResult
        Return New DatabasePerformanceStatistics.CPUResult With {
            .Min = results.Min,
            .Average = results.Average,
            .Max = results.Max
        }
    End Function

    Public Class DatabasePerformanceStatistics
        Inherits StatisticsDataSet

        Public Sub New()
            ' Starts with an empty CPU result, so ResultsCPUWeighted never reads a member of
            ' Nothing.
            ResultsCPURaw = New CPUResult
        End Sub

        Public Overrides Function GetMetric() As Integer
            ' Only five ratios count; the I/O in the connected database and the other-table
            ' single-row values are stored but not averaged. For example, five ratios of 1.0
            ' average to 1.0 and give a metric of 100. The Double is converted to Integer on
            ' return.
            Dim avg = {ElapsedTimeIOWeighted, BytesPerSecTransferWeighted, ResultsCPUWeighted, ElapsedTimeFileUploadWeighted, ElapsedTimeSingleRowQueryWeighted}.Average
            Return avg * 100
        End Function

#Region "Properties"

        Public Property BytesPerSecTransferRaw As Double
        Public ReadOnly Property BytesPerSecTransferWeighted As Double
            Get
                Return BytesPerSecTransferRaw / ReferenceValues.TransferTime
            End Get
        End Property

        Public Property ElapsedTimeFileUpload As TimeSpan
        Public ReadOnly Property ElapsedTimeFileUploadWeighted As Double
            Get
                Return ElapsedTimeFileUpload.TotalMilliseconds / ReferenceValues.FileUploadTime
            End Get
        End Property

        Public Property ElapsedTimeIORaw As TimeSpan
        Public ReadOnly Property ElapsedTimeIOWeighted As Double
            Get
                Return ElapsedTimeIORaw.TotalMilliseconds / ReferenceValues.IOTime
            End Get
        End Property

        Public Property ElapsedTimeIOOwnDBRaw As TimeSpan
        Public ReadOnly Property ElapsedTimeIOOwnDBWeighted As Double
            Get
                Return ElapsedTimeIOOwnDBRaw.TotalMilliseconds / ReferenceValues.IOTime
            End Get
        End Property

        Public Property ElapsedTimeSingleRowQuery As TimeSpan
        Public ReadOnly Property ElapsedTimeSingleRowQueryWeighted As Double
            Get
                ' Ticks are 100 ns units, unlike the millisecond ratios above; 25881 ticks (about
                ' 2.6 ms) gives 1.0.
                Return ElapsedTimeSingleRowQuery.Ticks / ReferenceValues.SingleRowTime
            End Get
        End Property

        Public Property ElapsedTimeSingleRowQueryOtherTable As TimeSpan
        Public ReadOnly Property ElapsedTimeSingleRowOtherTableQueryWeighted As Double
            Get
                Return ElapsedTimeSingleRowQueryOtherTable.Ticks / ReferenceValues.SingleRowTime
            End Get
        End Property

        Public Property ResultsCPURaw As CPUResult
        Public ReadOnly Property ResultsCPUWeighted As Double
            Get
                Return ResultsCPURaw.Average / ReferenceValues.CPUScore
            End Get
        End Property

#End Region

        Public Class CPUResult
            Public Property Average As Double
            Public Property Max As Double
            Public Property Min As Double
        End Class

        ''' <summary>
        ''' Divisors that turn each raw value into 1.0 at the reference level. They are milliseconds
        ''' for file upload and I/O, ticks for the single-row read, bytes per second for transfer,
        ''' and the CPU loop result for CPU.
        ''' </summary>
        Private Class ReferenceValues
            Public Const CPUScore As Integer = 5318
            Public Const FileUploadTime As Integer = 10000
            Public Const IOTime As Integer = 22000
            Public Const SingleRowTime As Integer = 25881
            Public Const TransferTime As Integer = 26000000
        End Class
    End Class


End Class
End Namespace
