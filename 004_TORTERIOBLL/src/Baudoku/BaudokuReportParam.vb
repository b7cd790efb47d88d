' Carries the filter settings for the construction documentation report and turns them into SQL
' parameters. Every constructor chains to the parameterless one, which sets Aktenzeichen and
' Prefix, then adds creator, project and filter values. GenerateSqlParameters should run after all
' filters are set. It joins each list filter into a semicolon-separated string and maps every
' missing or empty filter to DBNull.
Namespace Baudoku
    Public Class BaudokuReportParam
        Inherits TORTERIO.BLL.Report.BaseReportParam


        ''' <summary>
        ''' FMSProjectIDs, Gewerke, Gefaehrdung, Dringlichkeit and MangelUids start as empty lists;
        ''' AuftragStatus, MangelArtUIDs, MangelPosUids and BauprojektIDs start as Nothing.
        ''' GenerateSqlParameters handles both states through ?.Count.
        ''' </summary>
        Public Property FMSProjectIDs As New List(Of Integer)
        Public Property AuftragStatus As List(Of Integer)
        Public Property MangelArtUIDs As List(Of Guid)

        Private m_RkvID As String
        Public Property RkvID() As String
            Get
                Return m_RkvID
            End Get
            Set(ByVal Value As String)
                m_RkvID = Value
            End Set
        End Property

        ''' <summary>
        ''' Assigned only by the constructor that takes a security provider.
        ''' </summary>
        Private m_security As Secure.Interface.SecurityProviderBase

        Public Property Gewerke As New List(Of Guid)
        Public Property Gefaehrdung As New List(Of Guid)
        Public Property Dringlichkeit As New List(Of Guid)

        Public Property MangelUids As New List(Of Guid)
        Public Property MangelPosUids As List(Of Guid)
        Public Property VisibilityLevel As Integer = 100
        Public Property NameFilter As String
        Public Property Settings As New BaudokuReportSettings
        Public Property FirmaTextFilter As String
        ''' <summary>
        ''' Always sent as a Boolean, never as DBNull.
        ''' </summary>
        Public Property ExakterText As Boolean = False
        Public Property Nummer As String
        Public Property NummerIntern As String
        Public Property BauprojektIDs As List(Of Integer)

        Public Sub New()
            Me.Aktenzeichen = "BauDoku-Bericht"
            Me.Prefix = "BAUDOKU"
        End Sub
        ''' <summary>
        ''' Initialisiert den Report Param
        ''' </summary>
        ''' <param name="security">Aktuelle User Instanz</param>
        Public Sub New(security As Secure.Interface.SecurityProviderBase)
            ' Chaining first guarantees Aktenzeichen and Prefix are set before the creator fields
            ' are filled.
            Me.New()
            m_security = security
            ' security and its CurrentUser must not be Nothing, or this line throws
            ' NullReferenceException.
            Me.ErstellerID = security.CurrentUser.ID
            Me.ErstellerName = security.CurrentUser.Name
        End Sub

        Public Sub New(reportName As String, ByVal FMSProjectID As List(Of Integer), ByVal auftragStatus As List(Of Integer), ByVal mangelArtUIDs As List(Of Guid), erstellerID As Integer, ByVal email As String)
            Me.New()
            Me.ReportName = reportName
            ' The caller's list references are stored directly, so later changes to those lists
            ' show up here.
            Me.FMSProjectIDs = FMSProjectID
            Me.AuftragStatus = auftragStatus
            Me.MangelArtUIDs = mangelArtUIDs
            Me.ErstellerID = erstellerID
            Me.Email = email
        End Sub

        Public Sub New(reportName As String, ByVal FMSProjectID As List(Of Integer), ByVal auftragStatus As List(Of Integer), ByVal mangelArtUIDs As List(Of Guid), erstellerID As Integer, email As String, erstellerName As String, customer As String, gesamntLIG As Boolean, rkvID As String)
            Me.New(reportName, FMSProjectID, auftragStatus, mangelArtUIDs, erstellerID, email)
            Me.Customer = customer
            Me.ErstellerName = erstellerName
            Me.RkvID = rkvID
        End Sub
        Public Sub GenerateSqlParameters()
            ' The project filter applies only when no explicit MangelUids are given. FMSProjectIDs
            ' {3, 7} with empty MangelUids gives "3;7", while any MangelUid forces DBNull. A
            ' Nothing list makes the comparison Nothing, which If treats as False.
            Dim fmsprojectidValue As Object = If(Me.FMSProjectIDs?.Count > 0 AndAlso (Me.MangelUids Is Nothing OrElse Me.MangelUids.Count = 0), String.Join(Of Integer)(";", Me.FMSProjectIDs), Convert.DBNull)
            ' Only the date part is kept, so @vdat is midnight at the start of VonDatum.
            Dim vdat = If(VonDatum.HasValue, New DateTime(VonDatum.Value.Year, VonDatum.Value.Month, VonDatum.Value.Day), DirectCast(Convert.DBNull, Object))
            ' Truncated and moved one day on, so BisDatum on day D at 14:30 becomes midnight
            ' starting day D+1, an exclusive bound covering all of day D.
            Dim bdat = If(BisDatum.HasValue, New DateTime(BisDatum.Value.Year, BisDatum.Value.Month, BisDatum.Value.Day).AddDays(1), DirectCast(Convert.DBNull, Object))
            Dim erledigung_bis = If(ErledigungBis.HasValue, New DateTime(ErledigungBis.Value.Year, ErledigungBis.Value.Month, ErledigungBis.Value.Day).AddDays(1), DirectCast(Convert.DBNull, Object))
            Dim erledigung_von = If(ErledigungVon.HasValue, New DateTime(ErledigungVon.Value.Year, ErledigungVon.Value.Month, ErledigungVon.Value.Day).AddDays(1), DirectCast(Convert.DBNull, Object))
            ' Users and Firmen come from the base report parameter class but use the same
            ' join-or-DBNull rule.
            Dim usersValue As Object = If(Me.Users?.Count > 0, String.Join(Of Integer)(";", Me.Users), Convert.DBNull)
            Dim statusfilter As Object = If(Me.AuftragStatus?.Count > 0, String.Join(Of Integer)(";", Me.AuftragStatus), Convert.DBNull)
            Dim artuids As Object = If(Me.MangelArtUIDs?.Count > 0, String.Join(Of Guid)(";", Me.MangelArtUIDs), Convert.DBNull)
            Dim dringlichkeitValue As Object = If(Me.Dringlichkeit?.Count > 0, String.Join(Of Guid)(";", Me.Dringlichkeit), Convert.DBNull)
            Dim gewerk As Object = If(Me.Gewerke?.Count > 0, String.Join(Of Guid)(";", Me.Gewerke), Convert.DBNull)
            Dim gefaehrdungValue As Object = If(Me.Gefaehrdung?.Count > 0, String.Join(Of Guid)(";", Me.Gefaehrdung), Convert.DBNull)
            Dim firma As Object = If(Me.Firmen?.Count > 0, String.Join(Of Integer)(";", Me.Firmen), Convert.DBNull)
            Dim muid As Object = If(Me.MangelUids?.Count > 0, String.Join(Of Guid)(";", Me.MangelUids), Convert.DBNull)
            Dim maPosUid As Object = If(Me.MangelPosUids?.Count > 0, String.Join(Of Guid)(";", Me.MangelPosUids), Convert.DBNull)
            ' Both Nothing and an empty string become DBNull, so a blank text filter is never sent
            ' as "".
            Dim namefilterValue As Object = If(Not String.IsNullOrEmpty(Me.NameFilter), Me.NameFilter, Convert.DBNull)
            Dim firmaTextfilterValue As Object = If(Not String.IsNullOrEmpty(Me.FirmaTextFilter), Me.FirmaTextFilter, Convert.DBNull)
            Dim mangNummer As Object = If(Not String.IsNullOrEmpty(Me.Nummer), Me.Nummer, Convert.DBNull)
            Dim mangNummerIntern As Object = If(Not String.IsNullOrEmpty(Me.NummerIntern), Me.NummerIntern, Convert.DBNull)

            Me.AddSqlParameter("@fmsprojectid", fmsprojectidValue)
            Me.AddSqlParameter("@vdat", vdat)
            Me.AddSqlParameter("@bdat", bdat)
            Me.AddSqlParameter("@EredligungBis", erledigung_bis)
            Me.AddSqlParameter("@EredligungVon", erledigung_von)
            Me.AddSqlParameter("@users", usersValue)
            Me.AddSqlParameter("@statusfilter", statusfilter)
            Me.AddSqlParameter("@artuids", artuids)
            Me.AddSqlParameter("@dringlichkeit", dringlichkeitValue)
            Me.AddSqlParameter("@gewerk", gewerk)
            Me.AddSqlParameter("@gefaehrdung", gefaehrdungValue)
            Me.AddSqlParameter("@firma", firma)
            Me.AddSqlParameter("@muid", muid)
            Me.AddSqlParameter("@maPosUid", maPosUid)
            Me.AddSqlParameter("@visibilityLevel", Me.VisibilityLevel)
            Me.AddSqlParameter("@namefilter", namefilterValue)
            Me.AddSqlParameter("@firmaTextfilter", firmaTextfilterValue)
            Me.AddSqlParameter("@exakterText", ExakterText)
            Me.AddSqlParameter("@mangNummer", mangNummer)
            Me.AddSqlParameter("@mangNummerIntern", mangNummerIntern)
        End Sub
    End Class
End Namespace
