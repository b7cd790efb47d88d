' Finds statistics collectors and providers in the executing assembly by reflection, picks them by
' the scope in their StatisticScopeAttribute and constructs each with the given data source.
' GenerateDataset wraps a collector's query to time it and stamp scope, time and metric on the
' result. GetGroupedStatistics sends one request to each matching provider and keys the results by
' scope. XML messages stored in a row's msg column become statistics objects by way of JSON.
Imports DWF.XMLDefinitions
Imports TORTERIO.XMLStructure
Imports System.IO
Imports MetroSuite
Imports Newtonsoft.Json
Imports System.Xml.Linq
Imports System.Reflection
Imports System.Windows
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Diagnostics

Namespace Statistics
Public Module Helpers

    ''' <summary>
    ''' Maps each grouping kind to an integer bucket taken from a timestamp: DayOfWeek gives 0 for
    ''' Sunday through 6 for Saturday, and HourOfDay gives 0 to 23, so 14:30 on a Wednesday yields 3
    ''' or 14.
    ''' </summary>
    Public StatisticsTimeGroupingSelectors As New Dictionary(Of StatisticsTimeGrouping, Func(Of DateTime, Integer)) From {
        {StatisticsTimeGrouping.DayOfWeek, Function(d) d.DayOfWeek},
        {StatisticsTimeGrouping.HourOfDay, Function(d) d.Hour}
    }

    ''' <summary>
    ''' Only the provider call is timed; Scope, TimeStamp and QueryDuration are set afterwards, and
    ''' GetMetric is called last, after those fields are stamped.
    ''' </summary>
    Public Function GenerateDataset(Of TStats As StatisticsDataSet)(providerFunction As Func(Of TStats), scope As StatisticsScope) As TStats
        Dim watch = New Stopwatch
        watch.Start()
        Dim result = providerFunction.Invoke()
        watch.Stop()
        result.Scope = scope
        result.TimeStamp = Now()
        result.QueryDuration = watch.Elapsed
        result.Metric = result.GetMetric()
        Return result
    End Function
    ''' <summary>
    ''' Selects each type assignable to IStatisticsProvider whose StatisticScopeAttribute names one
    ''' of the requested scopes, skipping types without the attribute; each is created through a
    ''' constructor taking the data source, so such a constructor must exist.
    ''' </summary>
    Public Function GetActivatedStatisticsProviders(ds As TORTERIODataSource, ParamArray scopes As StatisticsScope()) As List(Of IStatisticsProvider)
        Dim isProv As [Func](Of Type, Boolean) = Function(c) GetType(IStatisticsProvider).IsAssignableFrom(c)
        Return GetLoadableTypes(Assembly.GetExecutingAssembly()).Where(isProv).Where(Function(c)
                                                                                          Dim attr = c.GetCustomAttribute(Of StatisticScopeAttribute)()
                                                                                          Return attr IsNot Nothing AndAlso scopes.Contains(attr.Scope)
                                                                                      End Function).Select(Function(prov) DirectCast(Activator.CreateInstance(prov, ds), IStatisticsProvider)).ToList()
    End Function
    Public Function GetCollectorFromScope(scope As StatisticsScope) As Type
        ' Collectors are built with a Nothing data source only to read the type of the first one
        ' for the scope; First throws if none declares that scope.
        Return GetStatisticsCollectors({scope}, Nothing).First().GetType()
    End Function
    Public Function GetGroupedStatistics(ds As TORTERIODataSource, dateFrom As DateTime, dateTo As DateTime, groupBy As StatisticsTimeGrouping, ParamArray scopes As StatisticsScope()) As Dictionary(Of StatisticsScope, List(Of GroupedStatistics))
        Dim provs = GetActivatedStatisticsProviders(ds, scopes)
        ' ToDictionary throws ArgumentException if two providers report the same Scope;
        ' countBeforeGrouping is always passed as True here.
        Return provs.ToDictionary(Function(prov) prov.Scope, Function(prov) prov.GetTimeGroupedStatistics(dateFrom, dateTo, groupBy, True))
    End Function

    Public Function GetLoadableTypes(assembly As Assembly) As Type()
        Dim types As Type()
        Dim loadabletypes As New List(Of Type)
        Try
            ' If some types fail to load, GetTypes throws and the exception's Types array holds
            ' the loaded ones with Nothing in place of each failure, which the loop drops.
            types = assembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types
        End Try

        For Each type In types.Where(Function(t) t IsNot Nothing)
            loadabletypes.Add(type)
        Next

        Return loadabletypes.ToArray()
    End Function
    Public Function GetStatisticsCollectors(ds As TORTERIODataSource) As List(Of IStatisticsCollector(Of StatisticsDataSet))
        Dim collectors = GetStatisticsCollectorTypes()
        Return GetActivatedProviders(collectors, ds).ToList()
    End Function
    Public Function GetStatisticsCollectors(scopes As IEnumerable(Of StatisticsScope), ds As TORTERIODataSource) As List(Of IStatisticsCollector(Of StatisticsDataSet))
        Dim collectors = GetStatisticsProviderTypes(scopes)
        Return GetActivatedProviders(collectors, ds).ToList()
    End Function
    Public Function GetStatisticsDataTypeFromScope(scope As StatisticsScope) As Type
        Dim collectorType = GetCollectorFromScope(scope)
        Dim candidate As [Func](Of Type, Boolean) = Function(t) t.IsSubclassOf(GetType(StatisticsDataSet))
        ' The first nested class of the collector that derives from StatisticsDataSet serves as
        ' the scope's data type; First throws if there is none.
        Return collectorType.GetNestedTypes().First(candidate)
    End Function

    Private Function GetActivatedProviders(collectorTypes As IEnumerable(Of Type), ds As TORTERIODataSource) As IEnumerable(Of IStatisticsCollector(Of StatisticsDataSet))
        Return collectorTypes.Select(Function(prov) DirectCast(Activator.CreateInstance(prov, ds), IStatisticsCollector(Of StatisticsDataSet)))
    End Function
    Private Function GetStatisticsCollectorTypes() As IEnumerable(Of Type)
        ' Only concrete classes pass, so interfaces and abstract bases are never activated.
        Dim isCollector As [Func](Of Type, Boolean) = Function(c) GetType(IStatisticsCollector(Of StatisticsDataSet)).IsAssignableFrom(c) AndAlso Not c.IsInterface AndAlso Not c.IsAbstract
        Return GetLoadableTypes(Assembly.GetExecutingAssembly()).Where(isCollector)
    End Function
    Private Function GetStatisticsProviderTypes(scopes As IEnumerable(Of StatisticsScope)) As IEnumerable(Of Type)
        Dim statscollectors = GetStatisticsCollectorTypes()
        Return statscollectors.Where(Function(c) scopes.Contains(c.GetCustomAttribute(Of StatisticScopeAttribute)().Scope))
    End Function

    Public Function ParseStatsXML(Of T)(datarow As DataRow) As T
        Dim sxml = datarow("msg").ToString()
        Dim xdoc = XDocument.Parse(sxml)
        ' The root element is omitted from the JSON, so its children map directly onto the
        ' properties of T.
        Dim json = JsonConvert.SerializeXNode(xdoc, Formatting.None, True)
        Dim obj As T = JsonConvert.DeserializeObject(Of T)(json)
        Return obj
    End Function

    Public Function ParseStatsXML(datarow As DataRow, type As Type) As StatisticsDataSet
        Dim sxml = datarow("msg").ToString()
        Dim xdoc = XDocument.Parse(sxml)
        Dim json = JsonConvert.SerializeXNode(xdoc, Formatting.None, True)
        ' Same conversion for a type known only at run time; the returned Object is converted to
        ' StatisticsDataSet, so type must derive from it.
        Dim generic = JsonConvert.DeserializeObject(json, type)
        Return generic
    End Function

    Public Enum StatisticsScope
        Auftrag
        User
        Liegenschaft
        Objekt
        Dox
        Dokument
        AuftragPosition
        DatabaseSize
        DatabasePerformance
        DuplicateRKVIDs
        T_ITEMS_AREA
        DWFLog
        ErrorLog
        FilePerformance
        ReportLog
        LoginLog
        DatabaseIndex
        DatabaseInformation
    End Enum

    ''' <summary>
    ''' Marks a class with the one scope it serves, read back by the lookups above and by
    ''' StatisticsParser.Scope.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class StatisticScopeAttribute
        Inherits Attribute
        Property Scope As StatisticsScope
        Public Sub New(scope As StatisticsScope)
            Me.Scope = scope
        End Sub
    End Class
    Public Enum StatisticsTimeGrouping
        DayOfWeek
        HourOfDay
    End Enum

    Public Class SimpleStat
        Public Name As String
        Public TimeStamp As DateTime
        Public Value As Double
    End Class

    ''' <summary>
    ''' Creates a temporary file of random bytes and deletes it on dispose.
    ''' </summary>
    Class TestFile
        Implements IDisposable

        Sub New(size As Integer)
            ' A VB array bound is the upper index, so a size of 100 writes 101 bytes.
            Dim bytes = New Byte(size) {}
            Dim r = New Random
            r.NextBytes(bytes)
            Path = System.IO.Path.GetTempFileName()
            IO.File.WriteAllBytes(Path, bytes)
        End Sub
        Property Path As String

#Region "IDisposable Support"
        Private disposedValue As Boolean
        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If

                'Try multiple times
                Dim success As Boolean = False
                ' Tries up to 1000 deletions, sleeping one second after each failure, so a locked
                ' file can hold Dispose for many minutes; a file already gone counts as success.
                Dim count As Integer = 1000
                While Not success AndAlso count > 0
                    Try
                        count -= 1
                        If System.IO.File.Exists(Me.Path) Then
                            IO.File.Delete(Me.Path)
                            success = True
                        Else
                            success = True
                        End If
                    Catch ex As Exception
                        System.Threading.Thread.Sleep(1000)
                    End Try
                End While

            End If
            ' Set even when every attempt failed, so a later Dispose does not retry.
            Me.disposedValue = True
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) ein.
            Dispose(True)
        End Sub
#End Region

    End Class
End Module
End Namespace
