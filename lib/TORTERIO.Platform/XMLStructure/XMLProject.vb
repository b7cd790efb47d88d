Imports System.Configuration

Namespace TORTERIO.XMLStructure

    ''' <summary>
    ''' Das geöffnete Projekt mit seinen Datenquellen. Die Datenquellen sind die Einträge unter connectionStrings
    ''' in der Konfiguration des Programms (name, providerName = Invariant Name des ADO.NET-Providers, connectionString);
    ''' die Standard-Datenquelle nennt appSettings "DefaultDataSource", sonst ist es der erste Eintrag.
    ''' </summary>
    Public Class XMLProject

        Private Shared m_ActiveProject As XMLProject
        Private ReadOnly m_DataSources As New Dictionary(Of String, TORTERIODataSource)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Das aktive Projekt; ohne gesetztes Projekt wird es aus den Einstellungen angelegt (Nothing ohne Datenquellen).</summary>
        Public Shared Property ActiveProject As XMLProject
            Get
                If m_ActiveProject Is Nothing Then
                    Dim prj As New XMLProject
                    prj.AddDataSourcesFromSettings()
                    If prj.m_DataSources.Count > 0 Then m_ActiveProject = prj
                End If
                Return m_ActiveProject
            End Get
            Set(value As XMLProject)
                m_ActiveProject = value
            End Set
        End Property

        Public Property DefaultDataSource As TORTERIODataSource

        Public ReadOnly Property DataSources As IEnumerable(Of TORTERIODataSource)
            Get
                Return m_DataSources.Values
            End Get
        End Property

        ''' <summary>Die Datenquelle dieses Namens oder Nothing.</summary>
        Public Function GetDataSource(name As String) As TORTERIODataSource
            Dim ds As TORTERIODataSource = Nothing
            If name IsNot Nothing Then m_DataSources.TryGetValue(name, ds)
            Return ds
        End Function

        ''' <summary>Legt eine Datenquelle an; SQL Server Compact bekommt TORTERIOSqlCEServerDS, jeder andere Provider TORTERIOSqlServerDS.</summary>
        Public Function AddDataSource(name As String, providerName As String, connectionString As String) As TORTERIODataSource
            Dim ds As TORTERIODataSource
            If providerName.IndexOf("SqlServerCe", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ds = New TORTERIOSqlCEServerDS(name, providerName, connectionString)
            Else
                ds = New TORTERIOSqlServerDS(name, providerName, connectionString)
            End If
            m_DataSources(name) = ds
            If DefaultDataSource Is Nothing Then DefaultDataSource = ds
            Return ds
        End Function

        ''' <summary>Übernimmt die connectionStrings der Programmkonfiguration (nicht die der machine.config).</summary>
        Public Sub AddDataSourcesFromSettings()
            Dim machine As New Dictionary(Of String, String)
            For Each cs As ConnectionStringSettings In ConfigurationManager.OpenMachineConfiguration().ConnectionStrings.ConnectionStrings
                machine(cs.Name) = cs.ConnectionString
            Next
            For Each cs As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If String.IsNullOrEmpty(cs.ProviderName) Then Continue For
                If machine.ContainsKey(cs.Name) AndAlso machine(cs.Name) = cs.ConnectionString Then Continue For
                AddDataSource(cs.Name, cs.ProviderName, cs.ConnectionString)
            Next
            Dim defaultName As String = ConfigurationManager.AppSettings("DefaultDataSource")
            If Not String.IsNullOrEmpty(defaultName) AndAlso m_DataSources.ContainsKey(defaultName) Then DefaultDataSource = m_DataSources(defaultName)
        End Sub

    End Class

End Namespace
