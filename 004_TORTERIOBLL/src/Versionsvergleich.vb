' A form for picking two versions of one version list and showing the "versionsvergleich" report
' for them. The constructor stores its arguments, fills both combo boxes from the same query and
' preselects the target version. The button opens an FReports window with both selected IDs as SQL
' parameters and subscribes to its data set event. When the report asks for the
' "fm_beleg_belegversion_changesmodified" data set, the form builds that table itself, keeping
' only persons whose TUERSNR differs between the source and target version families.
#Region " Imports "

Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.XMLStructure

#End Region

#Region " Versionsvergleich "

Public Class Versionsvergleich

    Private m_ds As TORTERIODataSource
    Private m_tRepForm As FReports
    ''' <summary>
    ''' Comma-separated version IDs, of which only the first is used, to preselect the target
    ''' version.
    ''' </summary>
    Private m_DetailVersionID As String
    Private m_rkvid As String
    Private m_CurrentUser As String
    Private m_BerichtName As String
    ''' <summary>
    ''' Used together with m_rkvid to choose which versions the combos list.
    ''' </summary>
    Private m_VersionBerID As Integer

    Public Sub New(DataSource As TORTERIODataSource, rkvid As String, DetailVersionID As String, CurrentUser As String, BerichtName As String, VersionBerID As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = DataSource

        m_DetailVersionID = DetailVersionID
        m_rkvid = rkvid
        m_CurrentUser = CurrentUser
        m_VersionBerID = VersionBerID
        m_BerichtName = BerichtName

        ' Runs after the fields are set because the query reads m_VersionBerID and m_rkvid, and
        ' before the preselection below, which needs a bound data source.
        LoadCombos()

        ' Gives Nothing when DetailVersionID is Nothing, and drops empty parts, so ",12,15" yields
        ' {"12","15"} and version 12 is selected.
        Dim versarr() As String = DetailVersionID?.ToString.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If versarr IsNot Nothing AndAlso versarr.Length > 0 Then
            cmbZielversion.SelectedValue = versarr(0)
        End If

    End Sub

    Private Sub LoadCombos()
        Dim dt As DataTable = FMVersionLayer.GetVersionsByBerIdAndRKVId(m_ds, m_VersionBerID, m_rkvid, False)
        cmbAusgangsversion.DisplayMember = "name"
        cmbAusgangsversion.ValueMember = "ID"
        cmbAusgangsversion.DataSource = dt

        cmbZielversion.DisplayMember = "name"
        cmbZielversion.ValueMember = "ID"
        ' The copy gives the target combo its own table, so the two combos do not share a currency
        ' manager and can hold different selections.
        cmbZielversion.DataSource = dt.Copy
    End Sub

    Private Sub cmdShowReport_Click(sender As Object, e As EventArgs) Handles cmdShowReport.Click
        Dim floorids As String
        Dim floorids_arr As String()

        floorids = ObjectKeyProvider.GetFloorIds_FromROOMs_SQLIn
        ' The floor IDs arrive as one comma-joined string and are split for the FReports
        ' constructor, while the RKV IDs are passed as a single string.
        floorids_arr = floorids.Split(","c)
        Dim rkvids As String
        rkvids = ObjectKeyProvider.GetRKVIds_FromCurrentSel_SQLIn("NETTOFLAECHE")

        Dim ReportsPath As String = PlugInLib.PlugInManager.ReportsPath
        m_tRepForm = New FReports(ReportsPath, m_BerichtName, floorids_arr, m_ds.Connection, rkvids, m_CurrentUser,
                                  ReportWindowStyle.Buttons, EnumReportAusgabe.Normal)
        ' Attached before RunReport so that the report's data set request reaches
        ' UpdateReportDataSet.
        AddHandler m_tRepForm.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet

        Dim ausgang As Object = cmbAusgangsversion.SelectedValue
        Dim ziel As Object = cmbZielversion.SelectedValue
        m_tRepForm.SQLParameters.Add("@ausgangsversion", CStr(ausgang))
        m_tRepForm.SQLParameters.Add("@zielversion", CStr(ziel))
        m_tRepForm.SelectedReport = "versionsvergleich"
        m_tRepForm.StartPosition = FormStartPosition.CenterScreen
        m_tRepForm.Show()
        m_tRepForm.RunReport()
    End Sub

    Private Sub UpdateReportDataSet(sender As Object, e As UpdateReportDataSetEventArgs)

        ' Neue Tabelle definieren
        If e.ReportName.ToString.ToLower = "versionsvergleich" And e.DataSetName.ToString.ToLower = "fm_beleg_belegversion_changesmodified" Then

            Dim dt As New DataTable
            dt.Columns.Add("PNR")
            dt.Columns.Add("Ident")
            dt.Columns.Add("TSNR")
            dt.Columns.Add("TSNR_Old")
            dt.Columns.Add("LiegName")
            dt.Columns.Add("Desk")
            Dim ausgang As Object = cmbAusgangsversion.SelectedValue
            Dim ziel As Object = cmbZielversion.SelectedValue
            ' Rows come from every version sharing the source version's REF_ID, with non-empty
            ' IPA_PNR and TUERSNR and APFREI = 0, and only for IPA_PNR values that meet the same
            ' conditions in the target version's REF_ID family.
            Dim sSql As String = "select IPA_PNR PNR, ident as ident, raum.TUERSNR as TSNR, vers.RKV_ID, lieg.Wirtschaftskoerper LiegName, ABT_ID, belegpers.Desk
			from T_FM_VERSION vers
			left join T_FM_BELEGPERS belegpers on vers.ID = belegpers.VERSION_ID
			left join T_FM_BELEGPERS_RAUM persraum on belegpers.RAUMNR = persraum.RAUMNR and vers.ID = persraum.VERSION_ID
			left join QRR_RAUM raum on persraum.RKV_ID = raum.RKV_ID
			left join T_LIEGENSCHAFT lieg on left(raum.RKV_ID,6) = lieg.LIEGID
			where vers.id in (select id from T_FM_VERSION where REF_ID=(select REF_ID from T_FM_VERSION where id= " & ausgang & ")) and IPA_PNR is not null and IPA_PNR <> ''  
			and TUERSNR is not null and TUERSNR <> '' and APFREI = 0 and IPA_PNR in 
			(select IPA_PNR
			from T_FM_VERSION vers
			left join T_FM_BELEGPERS belegpers on vers.ID = belegpers.VERSION_ID
			left join T_FM_BELEGPERS_RAUM persraum on belegpers.RAUMNR = persraum.RAUMNR and vers.ID = persraum.VERSION_ID
			left join QRR_RAUM raum on persraum.RKV_ID = raum.RKV_ID
			where vers.ID in (select id from T_FM_VERSION where REF_ID=(select REF_ID from T_FM_VERSION where id=" & ziel & ")) and IPA_PNR is not null and IPA_PNR <> '' 
			and TUERSNR is not null and TUERSNR <> '' and APFREI = 0)
			order by raum.RKV_ID"

            Dim dtauspers As DataTable = m_ds.RunQuery(sSql)

            ' One query per source row looks up that person's TUERSNR in the target family.
            For Each rw As DataRow In dtauspers.Rows
                Dim akpnr As Object = rw("pnr")
                Dim akrkvid As Object = rw("RKV_ID")
                Dim akabtid As Object = rw("ABT_ID")

                ' abfragen, ob in der Zielversion ein anderes Tunr hat
                sSql = "select raum.TUERSNR
								from T_FM_VERSION vers
								left join T_FM_BELEGPERS belegpers on vers.ID = belegpers.VERSION_ID
								left join T_FM_BELEGPERS_RAUM persraum on belegpers.RAUMNR = persraum.RAUMNR and vers.ID = persraum.VERSION_ID
								left join QRR_RAUM raum on persraum.RKV_ID = raum.RKV_ID
								where vers.ID in (select id from T_FM_VERSION where REF_ID=(select REF_ID from T_FM_VERSION where id=" & ziel & ")) and IPA_PNR = '" & akpnr.ToString.Replace("'", "''") & "' 
								and TUERSNR is not null and TUERSNR <> '' and APFREI = 0 and vers.RKV_ID = '" & akrkvid.ToString.Replace("'", "''") & "' and ABT_ID = '" & akabtid.ToString.Replace("'", "''") & "'
								order by raum.RKV_ID"

                Dim dtziel As DataTable = m_ds.RunQuery(sSql)
                ' Only the first matching row counts, and a person with no match in the target
                ' family is left out of the result.
                If dtziel IsNot Nothing AndAlso dtziel.Rows.Count > 0 Then
                    Dim drziel As DataRow = dtziel.Rows(0)
                    ' For example, source TSNR "A1" and target "B2" give a row with TSNR "B2" and
                    ' TSNR_Old "A1"; equal values add nothing.
                    If rw("TSNR").ToString <> drziel("TUERSNR").ToString Then
                        ' Diese PNR ist anders: hinzufügen
                        Dim drnew As DataRow = dt.NewRow
                        drnew("PNR") = rw("PNR").ToString
                        drnew("Ident") = rw("ident").ToString
                        drnew("TSNR") = drziel("TUERSNR")
                        drnew("TSNR_Old") = rw("TSNR").ToString
                        drnew("LiegName") = rw("LiegName").ToString
                        drnew("Desk") = rw("Desk").ToString
                        dt.Rows.Add(drnew)
                    End If
                End If

            Next

            e.UpdatedData = dt
            ' Marks the built rows as unchanged before the report receives them.
            e.UpdatedData.AcceptChanges()

        End If
    End Sub

End Class

#End Region
