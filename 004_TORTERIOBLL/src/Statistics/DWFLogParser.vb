' Turns drawing-open log rows into load-time statistics and ranks groups of them by average load
' time. GetStatistics queries the log table for a date range, and ParseLoadTimeRow turns each row
' into one LoadTimesStatistics entry, or Nothing when parsing fails. GetSlowestEntries can be
' called with a data source or with statistics already fetched. It groups the entries by drawing,
' device, user, weekday or hour, summarises each group with FromStatistics, and sorts the groups
' slowest first.
Imports System.Globalization
Imports System.IO
Imports TORTERIO.BLL.Statistics

Namespace Statistics

    <Helpers.StatisticScope(Helpers.StatisticsScope.DWFLog)>
    Public Class DWFLogParser
        Inherits StatisticsParser(Of DWFLogParser.DWFLogStatistics)


        ''' <summary>
        ''' The date bounds are inclusive on both ends. The userid column is computed in SQL from
        ''' uid, utc_bin and the minute and second of the row's date. ParseLoadTimeRow reads it as
        ''' an integer.
        ''' </summary>
        Private Const LOAD_TIME_SQL As String = "select date,context_info,uid / ((((utc_bin - (datename(ss,[date]) * 64) - datename(minute,[date])) / 4096) +7 ) * 73) userid, cnam, ip from t_fm_log where msg = 'OpenDrawingDetail'
										and date >= @datefrom and date <= @dateto"

        Public Sub New(ds As XMLStructure.TORTERIODataSource)
            MyBase.New(ds)
        End Sub


        Enum LoadTimeGrouping
            DWF
            User
            Device
            DayOfWeek
            HourOfDay
        End Enum

        Public Class GroupedLoadTimeStatistics
            Public Key As String
            Public WorstTime As TimeSpan
            Public BestTime As TimeSpan
            Public AverageTime As TimeSpan
            Public CountLoads As Integer
            Public AverageTimeDWF As TimeSpan
            Public AverageTimeModules As TimeSpan
            Public AverageTimePlandaten As TimeSpan
            Public WorstTimeDWF As TimeSpan
            Public BestTimeDWF As TimeSpan
            Public WorstTimeModules As TimeSpan
            Public BestTimeModules As TimeSpan
            Public WorstTimePlandaten As TimeSpan
            Public BestTimePlandaten As TimeSpan

            ''' <summary>
            ''' The GroupBy result selector calls this, so stats is never empty and Average, Max and
            ''' Min cannot throw. Totals add the three phases of each load. For example, 1 s DWF
            ''' plus 2 s modules plus 0.5 s Plandaten gives 3.5 s for that load before averaging.
            ''' </summary>
            Public Shared Function FromStatistics(key As String, stats As IEnumerable(Of DWFLogStatistics.LoadTimesStatistics)) As GroupedLoadTimeStatistics
                Return New GroupedLoadTimeStatistics With {
                    .Key = key,
                    .AverageTime = TimeSpan.FromMilliseconds(stats.Average(Function(loadTime) (loadTime.ElapsedTimeDWF + loadTime.ElapsedTimeModules + loadTime.ElapsedTimePlandaten).TotalMilliseconds)),
                    .CountLoads = stats.Count(),
                     .WorstTime = stats.Max(Function(loadTime) (loadTime.ElapsedTimeDWF + loadTime.ElapsedTimeModules + loadTime.ElapsedTimePlandaten)),
                    .BestTime = stats.Min(Function(loadTime) (loadTime.ElapsedTimeDWF + loadTime.ElapsedTimeModules + loadTime.ElapsedTimePlandaten)),
                    .AverageTimeDWF = TimeSpan.FromMilliseconds(stats.Average(Function(loadTime) (loadTime.ElapsedTimeDWF).TotalMilliseconds)),
                    .WorstTimeDWF = stats.Max(Function(loadTime) (loadTime.ElapsedTimeDWF)),
                    .BestTimeDWF = stats.Min(Function(loadTime) (loadTime.ElapsedTimeDWF)),
                    .AverageTimeModules = TimeSpan.FromMilliseconds(stats.Average(Function(loadTime) (loadTime.ElapsedTimeModules).TotalMilliseconds)),
                    .WorstTimeModules = stats.Max(Function(loadTime) (loadTime.ElapsedTimeModules)),
                    .BestTimeModules = stats.Min(Function(loadTime) (loadTime.ElapsedTimeModules)),
                    .AverageTimePlandaten = TimeSpan.FromMilliseconds(stats.Average(Function(loadTime) (loadTime.ElapsedTimePlandaten).TotalMilliseconds)),
                    .WorstTimePlandaten = stats.Max(Function(loadTime) (loadTime.ElapsedTimePlandaten)),
                    .BestTimePlandaten = stats.Min(Function(loadTime) (loadTime.ElapsedTimePlandaten))
                    }
            End Function

        End Class

        Public Class DWFLogStatistics
            Inherits StatisticsDataSet

            Public Property LoadTimes As List(Of LoadTimesStatistics)

            ''' <summary>
            ''' The metric is the number of load entries that parsed successfully.
            ''' </summary>
            Public Overrides Function GetMetric() As Integer
                Return LoadTimes.Count
            End Function

            Public Class LoadTimesStatistics

                Public Property CNAM As String
                Public Property DWF As String
                Public Property ElapsedTimeDWF As TimeSpan
                Public Property ElapsedTimeModules As TimeSpan
                Public Property ElapsedTimePlandaten As TimeSpan
                Public Property IP As String
                Public Property TimeStamp As Date
                Public Property UserID As Integer

            End Class

        End Class

        Public Shared Function GetSlowestEntries(ds As XMLStructure.TORTERIODataSource, dateFrom As Date, dateTo As Date, groupBy As DWFLogParser.LoadTimeGrouping, Optional topN As Integer = 0) As List(Of GroupedLoadTimeStatistics)

            Dim parser = New DWFLogParser(ds)

            Dim loadTimes = parser.GetStatistics(dateFrom, dateTo)

            Return GetSlowestEntries(loadTimes, groupBy, topN)
        End Function

        ''' <summary>
        ''' Every LoadTimeGrouping value has a case, so groupKeySelector is always assigned. The
        ''' weekday and hour keys come from the shared time-grouping selectors and are turned into
        ''' strings.
        ''' </summary>
        Public Shared Function GetSlowestEntries(stats As DWFLogStatistics, groupBy As DWFLogParser.LoadTimeGrouping, Optional topN As Integer = 0) As List(Of GroupedLoadTimeStatistics)

            Dim groupKeySelector As Func(Of DWFLogStatistics.LoadTimesStatistics, String)

            Select Case groupBy
                Case LoadTimeGrouping.Device
                    groupKeySelector = Function(loadTime) loadTime.CNAM
                Case LoadTimeGrouping.DWF
                    groupKeySelector = Function(loadTime) loadTime.DWF
                Case LoadTimeGrouping.User
                    groupKeySelector = Function(loadTime) loadTime.UserID.ToString
                Case LoadTimeGrouping.DayOfWeek
                    groupKeySelector = Function(loadTime) Helpers.StatisticsTimeGroupingSelectors(Helpers.StatisticsTimeGrouping.DayOfWeek)(loadTime.TimeStamp).ToString
                Case LoadTimeGrouping.HourOfDay
                    groupKeySelector = Function(loadTime) Helpers.StatisticsTimeGroupingSelectors(Helpers.StatisticsTimeGrouping.HourOfDay)(loadTime.TimeStamp).ToString
            End Select

            Dim filteredTimes = stats.LoadTimes

            ' Every grouping except DWF counts only loads whose file name contains "startplan",
            ' ignoring case. Grouping by DWF keeps every drawing.
            If groupBy <> LoadTimeGrouping.DWF Then
                filteredTimes = filteredTimes.Where(Function(loadTime) Path.GetFileName(loadTime.DWF).ToLower.Contains("startplan")).ToList()
            End If


            Dim loadTimesByDevice = filteredTimes.GroupBy(groupKeySelector, AddressOf GroupedLoadTimeStatistics.FromStatistics)

            ' Groups are ranked by the average of total load time, largest first. The sort does
            ' not use the worst time.
            Dim topNLoglines = loadTimesByDevice.OrderByDescending(Function(deviceTiming) deviceTiming.AverageTime)

            ' A topN of zero or less returns every group.
            If topN > 0 Then
                Return topNLoglines.Take(topN).ToList
            Else
                Return topNLoglines.ToList
            End If

        End Function

        Public Overrides Function GetStatistics(dateFrom As Date, dateTo As Date) As DWFLogStatistics

            Dim loadTimes = GetLoadTimes(dateFrom, dateTo)

            ' Rows that failed to parse come back as Nothing and are dropped here.
            Dim stats = New DWFLogStatistics With {
                .LoadTimes = loadTimes.Where(Function(loadTime) loadTime IsNot Nothing).ToList()
            }

            Return stats

        End Function

        Private Function GetLoadTimes(dateFrom As Date, dateTo As Date) As List(Of DWFLogStatistics.LoadTimesStatistics)
            ' ds.RunQuery runs the query with the two dates bound as parameters.
            Dim dbdata = ds.RunQuery(LOAD_TIME_SQL, ds.GetNewParameter("datefrom", dateFrom), ds.GetNewParameter("dateto", dateTo))

            Dim timers = dbdata.AsEnumerable().Select(AddressOf ParseLoadTimeRow)

            Return timers.ToList
        End Function

        ''' <summary>
        ''' Any exception while reading a row is caught and logged as a warning, and the row then
        ''' yields Nothing. Causes include context_info with fewer than two lines, a missing timer
        ''' key, or a null date or userid.
        ''' </summary>
        Private Function ParseLoadTimeRow(row As System.Data.DataRow) As DWFLogStatistics.LoadTimesStatistics
            Try
                ' The first line of context_info holds the pipe-separated timers, and the second
                ' line holds the drawing path.
                Dim contextInfo = row("context_info").ToString.Split(New String() {vbCrLf}, StringSplitOptions.None)

                Dim dwf = contextInfo(1).Trim()
                Dim timers = contextInfo(0).ToString.Split("|"c)

                ' Zip pairs each token with the token after it, so each key maps to the value that
                ' follows it. For example, "DWF|1,5|MODULES|2" gives DWF→"1,5", and it also gives
                ' harmless pairs such as "1,5"→"MODULES". A missing key produces an empty
                ' sequence, so First throws.
                Dim contextInfoParsed = timers.Zip(timers.Skip(1), AddressOf Tuple.Create).ToLookup(Function(pair) pair.Item1, Function(pair) pair.Item2)
                Dim manualLoadTimeDWF As Double
                Dim manualLoadTimeModules, manualLoadTimePlandaten As Double
                Dim usLoadTimeDWF, usLoadTimeModules, usLoadTimePlandaten As Double
                ' Each value is parsed twice, once with a comma decimal (de-AT) and once with a
                ' dot decimal (en-US). Only AllowDecimalPoint is set, so the other culture's
                ' separator makes that parse fail and leave 0. For example, "1,5" gives 1.5 and 0,
                ' and "1.5" gives 0 and 1.5.
                Double.TryParse(contextInfoParsed("DWF").First, NumberStyles.AllowDecimalPoint, New CultureInfo("de-AT"), manualLoadTimeDWF)
                Double.TryParse(contextInfoParsed("MODULES").First, NumberStyles.AllowDecimalPoint, New CultureInfo("de-AT"), manualLoadTimeModules)
                Double.TryParse(contextInfoParsed("PLANDATEN").First, NumberStyles.AllowDecimalPoint, New CultureInfo("de-AT"), manualLoadTimePlandaten)
                Double.TryParse(contextInfoParsed("DWF").First, NumberStyles.AllowDecimalPoint, New CultureInfo("en-US"), usLoadTimeDWF)
                Double.TryParse(contextInfoParsed("MODULES").First, NumberStyles.AllowDecimalPoint, New CultureInfo("en-US"), usLoadTimeModules)
                Double.TryParse(contextInfoParsed("PLANDATEN").First, NumberStyles.AllowDecimalPoint, New CultureInfo("en-US"), usLoadTimePlandaten)
                ' Math.Max keeps whichever parse succeeded. A value neither culture can read,
                ' including a negative one, ends as 0 seconds.
                Dim loadTimeDWF As Double = Math.Max(manualLoadTimeDWF, usLoadTimeDWF)
                Dim loadTimeMod As Double = Math.Max(manualLoadTimePlandaten, usLoadTimePlandaten)
                Dim loadTimePlandaten As Double = Math.Max(manualLoadTimeModules, usLoadTimeModules)


                ' Timer values are seconds. The Modules value reaches ElapsedTimeModules through
                ' loadTimePlandaten, and the Plandaten value reaches ElapsedTimePlandaten through
                ' loadTimeMod.
                Dim loadTimeEntry = New DWFLogStatistics.LoadTimesStatistics With {
                    .ElapsedTimeDWF = TimeSpan.FromSeconds(loadTimeDWF),
                    .ElapsedTimeModules = TimeSpan.FromSeconds(loadTimePlandaten),
                    .ElapsedTimePlandaten = TimeSpan.FromSeconds(loadTimeMod),
                    .DWF = dwf,
                    .CNAM = row("CNAM").ToString(),
                    .IP = row("IP").ToString(),
                    .TimeStamp = CDate(row("DATE")),
                    .UserID = CInt(row("userid"))
                }

                Return loadTimeEntry
            Catch ex As Exception
                LogHandler.LogWarn(Me.GetType(), $"Fehler beim Parsen von '{row("context_info")}': {ex}")
            End Try
            Return Nothing
        End Function

        Public Overrides Function GetTimeGroupedStatistics(dateFrom As Date, dateTo As Date, groupBy As Helpers.StatisticsTimeGrouping, countBeforeGrouping As Boolean) As List(Of GroupedStatistics)
            Throw New System.NotImplementedException()
        End Function
    End Class

End Namespace
