Imports TORTERIO.XMLStructure

''' <summary>
''' Additional data for the defect forms of the documentation app (FMBauDoku.GetJsonMangelAdditionalInfo):
''' lookup values with their configs, defect kinds and symbols, states, companies, projects and
''' the values offered in the report filters.
''' </summary>
<WebDataType>
Public Class JsonMangelAdditionalInfo
    Public Property Art As New Dictionary(Of Guid, String)
    Public Property LookupConfigs As New Dictionary(Of Guid, Dictionary(Of String, String))
    Public Property Massnahme As New Dictionary(Of Guid, String)
    Public Property Dringlichkeit As New Dictionary(Of Guid, String)
    Public Property Gewerk As New Dictionary(Of Guid, String)
    Public Property Gefaehrdung As New Dictionary(Of Guid, String)
    Public Property MangelZusatz As New Dictionary(Of Guid, String)
    ''' <summary>Symbol per defect kind (ID as text).</summary>
    Public Property Symbols As New Dictionary(Of String, String)
    ''' <summary>AI prompts for the defect description: prompt ID and display name.</summary>
    Public Property Prompts As New Dictionary(Of String, String)
    ''' <summary>Defect states (FMBauDoku.MangelStatus) and their texts.</summary>
    Public Property Status As New Dictionary(Of Integer, String)
    ''' <summary>States of the order area (ATV_Status): StatusNum and text.</summary>
    Public Property ATVStatus As New Dictionary(Of Integer, String)
    ''' <summary>Companies: ID and name.</summary>
    Public Property Firmen As New Dictionary(Of Integer, String)
    ''' <summary>Trade of each company, for filtering the companies by trade.</summary>
    Public Property FirmenGewerke As New Dictionary(Of Integer, String)
    ''' <summary>Projects of the user (T_BAUP_PROJEKTDATEN): project number and display name.</summary>
    Public Property Projects As New Dictionary(Of String, String)
    ''' <summary>Rows of T_FM_BAUDOKU_QUICKACTIONS.</summary>
    Public Property QuickActions As New List(Of Dictionary(Of String, Object))
    ''' <summary>Users who created or changed defects of the project: user ID and name.</summary>
    Public Property ReportUsers As New Dictionary(Of Integer, String)
    Public Property ReportMangelTexte As New List(Of String)
    Public Property ReportFirmaTexte As New List(Of String)
    ''' <summary>The ten most used defect texts, for completion.</summary>
    Public Property TopMangelTexte As New List(Of String)
    Public Property Customer As String = ""
    Public Property StandardFirma As String = ""
    Public Property DefaultAnlagenArt As String = ""

    Public Sub FillStatus()
        Status.Clear()
        For Each st As FMBauDoku.MangelStatus In [Enum].GetValues(GetType(FMBauDoku.MangelStatus))
            If st <> FMBauDoku.MangelStatus.Alle Then Status.Add(st, GetEnumDescription(st))
        Next
    End Sub

    ''' <summary>
    ''' Active companies; for a project with companies assigned in T_BAUP_FIRMENZUW only those.
    ''' </summary>
    Public Sub LoadFirmen(ds As TORTERIODataSource, projectId As Integer)
        Dim zugewiesen As New HashSet(Of Integer)
        If projectId > 0 Then
            Dim dtZuw = ds.RunQuery("SELECT FirmenID FROM T_BAUP_FIRMENZUW WHERE ProjektID=@pid AND FirmenID IS NOT NULL", ds.GetNewParameter("@pid", projectId))
            If dtZuw IsNot Nothing Then
                For Each row As DataRow In dtZuw.Rows
                    zugewiesen.Add(CInt(row("FirmenID")))
                Next
            End If
        End If
        Dim dt = FMFirmen.GetAlleFirmen(ds, True, False)
        If dt Is Nothing Then Return
        For Each row As DataRow In dt.Rows
            Dim id = CInt(row("Autoid"))
            If (zugewiesen.Count = 0 OrElse zugewiesen.Contains(id)) AndAlso Not Firmen.ContainsKey(id) Then Firmen.Add(id, row("Firmenname").ToString)
        Next
    End Sub

    Public Sub LoadFirmenGewerkeFilter(ds As TORTERIODataSource)
        Dim dt = ds.RunQuery("SELECT AutoId, Gewerk FROM T_FIRMENVERWALTUNG WHERE ISNULL(geloescht,0)=0 AND RTRIM(ISNULL(Gewerk,''))<>''")
        If dt Is Nothing Then Return
        For Each row As DataRow In dt.Rows
            FirmenGewerke(CInt(row("AutoId"))) = row("Gewerk").ToString
        Next
    End Sub

    Public Sub LoadProjects(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase)
        Dim dt = FMBauDoku.GetProjektsForUser(ds, security.CurrentUser.PNR)
        If dt Is Nothing Then Return
        For Each row As DataRow In dt.Rows
            Dim nr = row("Projektnr").ToString
            If nr <> String.Empty AndAlso Not Projects.ContainsKey(nr) Then Projects.Add(nr, row("ProjektDisplay").ToString)
        Next
    End Sub

    Public Sub LoadQuickActions(ds As TORTERIODataSource)
        Dim dt = FMBauDoku.GetQuickActions(ds)
        If dt Is Nothing Then Return
        For Each row As DataRow In dt.Rows
            QuickActions.Add(dt.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) If(IsDBNull(row(c)), Nothing, row(c))))
        Next
    End Sub

    Public Sub LoadReportUsers(ds As TORTERIODataSource, projectId As Integer)
        Dim dt = ds.RunQuery("SELECT CRUID AS UID FROM T_FM_BAUDOKU_MANGEL WHERE (ProjektID=@pid OR @pid<=0) AND CRUID IS NOT NULL" & vbCrLf &
                             "UNION SELECT CHUID FROM T_FM_BAUDOKU_MANGEL WHERE (ProjektID=@pid OR @pid<=0) AND CHUID IS NOT NULL",
                             ds.GetNewParameter("@pid", projectId))
        If dt Is Nothing Then Return
        For Each row As DataRow In dt.Rows
            Dim id = CInt(row("UID"))
            If Not ReportUsers.ContainsKey(id) Then ReportUsers.Add(id, FMPerson.GetUserPersonNameFromID(ds, id))
        Next
    End Sub

    Public Sub LoadReportMangelTexte(ds As TORTERIODataSource, projectId As Integer)
        ReportMangelTexte = DistinctTexte(ds, "MANGEL_TEXT", projectId)
    End Sub

    Public Sub LoadReportFirmaTexte(ds As TORTERIODataSource, projectId As Integer)
        ReportFirmaTexte = DistinctTexte(ds, "FIRMA_TEXT", projectId)
    End Sub

    Public Sub LoadTopMangelTexte(ds As TORTERIODataSource)
        Dim dt = FMBauDoku.GetTopMangelTexte(ds)
        If dt Is Nothing Then Return
        TopMangelTexte = dt.Rows.Cast(Of DataRow).Select(Function(r) r("MANGEL_TEXT").ToString).ToList
    End Sub

    Public Sub LoadATVStatus(ds As TORTERIODataSource, bereich As Integer)
        Dim dt = FMAuftragsverwaltung.GetStatus(ds, bereich, False)
        If dt Is Nothing Then Return
        For Each row As DataRow In dt.Rows
            If Not IsDBNull(row("StatusNum")) Then ATVStatus(CInt(row("StatusNum"))) = row("StatusText").ToString
        Next
    End Sub

    ''' <summary>
    ''' The distinct non-empty texts of a defect column in the project (all projects for projectId &lt;= 0).
    ''' </summary>
    Private Shared Function DistinctTexte(ds As TORTERIODataSource, column As String, projectId As Integer) As List(Of String)
        Dim dt = ds.RunQuery("SELECT DISTINCT CONVERT(NVARCHAR(4000), " & column & ") AS TXT FROM T_FM_BAUDOKU_MANGEL" & vbCrLf &
                             "WHERE ISNULL(CONVERT(NVARCHAR(4000), " & column & "), '')<>'' AND (ProjektID=@pid OR @pid<=0) AND ISNULL(Status,0)<>30 ORDER BY TXT",
                             ds.GetNewParameter("@pid", projectId))
        If dt Is Nothing Then Return New List(Of String)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r("TXT").ToString).ToList
    End Function
End Class
