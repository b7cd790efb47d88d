' Builds a consumption report for one EBB_ID from a start year onward and shows it in dgReport.
' Rows are grouped by energy type (en_art) and year, and a blank separator row is inserted between
' energy types. The constructor stores the data source, ID and start year. On Load, ReportStruktur
' creates the columns first, because AutoGenerateColumns is off and the query aliases must match
' each column's DataPropertyName. The query result then passes through DataTableLeerzeile, is
' bound, and FormatGrid fills in the derived columns from each row and the row above it.
' CellFormatting formats the numbers for display and turns separator rows into thin red bars.
Imports TORTERIO.XMLStructure
Imports TORTERIO.Tools

Public Class ucVerbrauchsreport

    ''' <summary>
    ''' Data source used for the report query and for the per-row HGT and m2 lookups in FormatGrid.
    ''' </summary>
    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' Concatenated directly into both SQL WHERE clauses as a number.
    ''' </summary>
    Private m_ebbID As Integer
    ''' <summary>
    ''' Kept as text and parsed only in the Load handler.
    ''' </summary>
    Private m_startjahr As String
    Public Sub New(ByVal ds As TORTERIODataSource, ByVal EbbID As Integer, ByVal Startjahr As String)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        m_ds = ds
        m_ebbID = EbbID
        m_startjahr = Startjahr
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        dgReport.AutoGenerateColumns = False

        DataGridViewServiceProvider.Register(dgReport)

    End Sub

    ''' <summary>
    ''' Order matters: columns must exist before binding, and FormatGrid needs the bound rows.
    ''' </summary>
    Private Sub ucVerbrauchsreport_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        'verbrauchstabelle anhand energieträger
        ReportStruktur(False)
        Dim query As String
        Dim dt As DataTable
        Dim startjahr As Integer
        ' If the text is not a valid integer, startjahr stays 0, so the filter becomes jahr >= 0
        ' and every year is returned.
        Integer.TryParse(m_startjahr, startjahr)
        ' The empty-string aliases colAgmeh, colAgmeh2, colAgmeh3, colM2 and colHGT create
        ' placeholder columns in the DataTable, so the computed grid columns bound to those names
        ' have a field to write into.
        query = "SELECT Q_SU_VB.EBB_ID, Sum(Q_SU_VB.GMKO) AS SGMKO, Sum(Q_SU_VB.GMKONETTO) AS SGMKONETTO, Sum(Q_SU_VB.GMEH) AS SGMEH, Q_SU_VB.JAHR, Sum(Q_SU_VB.Tage) AS STage, T_EM_TARIF.ME_VERGLEICH, Sum(([GMEH]/[FO_VERGLEICH])) AS sgmeh2, T_EM_ENERGIE.EN_ART,  Sum(Q_SU_VB.T) AS ANZAHL_Z ,'' as colAgmeh,'' as colAgmeh2,'' as colAgmeh3,'' as colM2,'' as colHGT"
        query &= " FROM T_EM_ZAEHLER INNER JOIN T_EM_ENERGIE ON T_EM_ZAEHLER.ENERGIETRAEGER = T_EM_ENERGIE.ENT_ID INNER JOIN Q_SU_VB ON T_EM_ZAEHLER.ZAEHLER_ID = Q_SU_VB.ZAEHLER_ID INNER JOIN T_EM_TARIF ON T_EM_ZAEHLER.TARIF_ID = T_EM_TARIF.TARIF_ID "
        ' The ORDER BY on EN_ART, then JAHR is what FormatGrid and DataTableLeerzeile rely on:
        ' rows of one energy type are adjacent and in year order, so the row above is the previous
        ' year of the same type.
        query &= " WHERE Q_SU_VB.EBB_ID = " & m_ebbID & " and jahr >=" & startjahr & " GROUP BY Q_SU_VB.EBB_ID, Q_SU_VB.JAHR, T_EM_TARIF.ME_VERGLEICH, T_EM_ENERGIE.EN_ART ORDER BY T_EM_ENERGIE.EN_ART, Q_SU_VB.JAHR"
        dt = m_ds.RunQuery(query)
        ' Binds the copy that contains the separator rows, not the raw query result.
        dgReport.DataSource = DataTableLeerzeile(dt)
        FormatGrid()

    End Sub

    ''' <summary>
    ''' Walks every cell of every row. When a cell's column matches one of the handled names, it
    ''' computes that column's value from the current row and, for the ABW % columns, from the row
    ''' directly above. Any exception stops the walk at that point.
    ''' </summary>
    Private Sub FormatGrid()
        Try
            ' Not used below; all reads and writes go through dgReport.Rows.
            Dim dt As DataTable = dgReport.DataSource
            Dim row As DataGridViewRow
            Dim cell As DataGridViewCell
            Dim iCol As Integer
            Dim iRow As Integer
            Dim agmeh, sgmeh_letzer_wert, sgmeh As Double
            Dim gmko_Aktuell, gmko_letzter As Double
            Dim preiseh, Agmeh2 As Double
            Dim sgmko, sgmko_letzter As Double
            Dim Agmeh3 As Double
            Dim StrSql As String
            Dim dt_hgt As DataTable
            Dim row_hgt As DataRow
            Dim kosten_m2, kosten_m2_oder_m3 As Double
            For Each row In dgReport.Rows
                For Each cell In row.Cells
                    iRow = row.Index
                    iCol = cell.ColumnIndex
                    ' Guards against the negative row and column indexes that a DataGridView can
                    ' report.
                    If iRow >= 0 AndAlso iCol >= 0 Then

                        ' Separator rows have a DBNull en_art and are skipped entirely.
                        If Not IsDBNull(dgReport.Rows(iRow).Cells("colEnArt").Value) Then
                            ' ABW % of consumption: the current row's Sgmeh relative to the Sgmeh
                            ' of the row above.
                            If dgReport.Columns(iCol).Name = "colAgmeh" AndAlso _
                            Not IsDBNull(dgReport.Rows(iRow).Cells("colSgmeh").Value) Then
                                'berechnung über Gesamtverbrauch (Ist mit Vergleich)
                                If iRow = 0 Then
                                    ' The first row has no predecessor, so the value is 0 and no
                                    ' percentage is written.
                                    sgmeh_letzer_wert = 0
                                ElseIf IsDBNull(dgReport.Rows(iRow - 1).Cells("colEnArt").Value) Then
                                    ' The first row of a new energy type follows a separator row,
                                    ' so it gets no comparison.
                                    sgmeh_letzer_wert = 0
                                Else
                                    ' Reads the current row's Sgmeh; the row above is read into
                                    ' sgmeh below.
                                    sgmeh_letzer_wert = dgReport.Rows(iRow).Cells("colSgmeh").Value
                                End If
                                If iRow = 0 OrElse IsDBNull(dgReport.Rows(iRow - 1).Cells("colSgmeh").Value) Then
                                    sgmeh = 0
                                Else
                                    sgmeh = dgReport.Rows(iRow - 1).Cells("colSgmeh").Value
                                End If
                                ' Example: current 110, previous 100 gives 110 / 100 * 100 - 100 =
                                ' 10.00. A previous value of 0 skips the division.
                                If Not IsDBNull(sgmeh) AndAlso sgmeh > 0 Then
                                    agmeh = sgmeh_letzer_wert / sgmeh * 100 - 100
                                    ' A result of exactly -100 means the current value is 0, and
                                    ' the cell is left blank instead of showing -100.
                                    If agmeh = -100 Then
                                        dgReport.Rows(iRow).Cells("colAgmeh").Value = ""
                                    Else
                                        dgReport.Rows(iRow).Cells("colAgmeh").Value = agmeh.ToString("N2")
                                    End If
                                End If
                            End If

                            ' ABW % of total cost, computed the same way from sgmko, e.g. 1200
                            ' against 1000 gives 20.00.
                            If dgReport.Columns(iCol).Name = "colAgmeh2" AndAlso iRow > 0 Then
                                'berechnung über Gesamtkosten
                                If IsDBNull(dgReport.Rows(iRow - 1).Cells("colEnArt").Value) Then
                                    ' After a separator row, the current cost is treated as 0; the
                                    ' separator's DBNull sgmko then skips the calculation anyway.
                                    gmko_Aktuell = 0
                                Else
                                    gmko_Aktuell = dgReport.Rows(iRow).Cells("colsgmko").Value
                                End If
                                If Not IsDBNull(dgReport.Rows(iRow - 1).Cells("colsgmko").Value) Then
                                    gmko_letzter = dgReport.Rows(iRow - 1).Cells("colsgmko").Value
                                    If Not IsDBNull(gmko_letzter) AndAlso gmko_letzter > 0 Then
                                        Agmeh2 = gmko_Aktuell / gmko_letzter * 100 - 100
                                        If Agmeh2 = -100 Then
                                            dgReport.Rows(iRow).Cells("colAgmeh2").Value = ""
                                        Else
                                            dgReport.Rows(iRow).Cells("colAgmeh2").Value = Agmeh2.ToString("N2")
                                        End If
                                    End If
                                End If
                            End If

                            ' Kosten/EH is an unbound column (empty DataPropertyName), filled here
                            ' as cost per unit, e.g. 250 / 1000 = 0.250000 (N6).
                            If dgReport.Columns(iCol).Name = "colKosten" Then
                                'berechnung
                                If Not IsDBNull(dgReport.Rows(iRow).Cells("colSgmeh").Value) AndAlso dgReport.Rows(iRow).Cells("colSgmeh").Value > 0 Then

                                    preiseh = dgReport.Rows(iRow).Cells("colSgmko").Value / dgReport.Rows(iRow).Cells("colSgmeh").Value
                                    dgReport.Rows(iRow).Cells("colKosten").Value = preiseh.ToString("N6")


                                End If
                            End If

                            ' Writes the cell's own value back after passing it through a Double.
                            If dgReport.Columns(iCol).Name = "colsgmko" Then
                                'berechnung
                                sgmko = dgReport.Rows(iRow).Cells("colsgmko").Value
                                dgReport.Rows(iRow).Cells("colsgmko").Value = sgmko

                            End If

                            ' ABW % of cost per unit: compares this row's sgmko/Sgmeh with the
                            ' same ratio of the row above.
                            If dgReport.Columns(iCol).Name = "colAgmeh3" AndAlso iRow > 0 Then
                                'berechnung über preis/eh
                                If Not IsDBNull(dgReport.Rows(iRow).Cells("colSgmeh").Value) AndAlso dgReport.Rows(iRow).Cells("colSgmeh").Value > 0 AndAlso Not IsDBNull(dgReport.Rows(iRow - 1).Cells("colSgmko").Value) Then
                                    ' Example: this year 260/1000 = 0.26, last year 250/1000 =
                                    ' 0.25, giving 0.26 / 0.25 * 100 - 100 = 4.00.
                                    kosten_m2_oder_m3 = dgReport.Rows(iRow).Cells("colSgmko").Value / dgReport.Rows(iRow).Cells("colSgmeh").Value
                                    Dim kosten_m2_oder_m3_letze_jahr As Double = dgReport.Rows(iRow - 1).Cells("colSgmko").Value / dgReport.Rows(iRow - 1).Cells("colSgmeh").Value
                                    ' If the row above belongs to another energy type, the current
                                    ' ratio is set to 0. The result is then -100, which is shown
                                    ' as blank.
                                    If dgReport.Rows(iRow).Cells("colEnArt").Value <> dgReport.Rows(iRow - 1).Cells("colEnArt").Value Then
                                        kosten_m2 = 0
                                    Else
                                        kosten_m2 = kosten_m2_oder_m3

                                    End If
                                    sgmko_letzter = kosten_m2_oder_m3_letze_jahr
                                    If Not IsDBNull(sgmko_letzter) Then
                                        Agmeh3 = kosten_m2 / sgmko_letzter * 100 - 100
                                        If Agmeh3 = -100 Then
                                            dgReport.Rows(iRow).Cells("colAgmeh3").Value = ""
                                        Else
                                            dgReport.Rows(iRow).Cells("colAgmeh3").Value = Agmeh3.ToString("N2")
                                        End If
                                    End If

                                End If


                            End If

                            ' Runs one query per report row to fetch the HGT value and m2 areas
                            ' for this EBB and this row's year.
                            If dgReport.Columns(iCol).Name = "colHGT" Then
                                'berechnung
                                StrSql = "SELECT T_EM_EBB.EBB_ID, T_EM_BEZGR.BEZGR, T_EM_BEZGR.BEZGRNAME, T_EM_ZUW_BEZGR_EBB.menge, T_EM_ZUW_BEZGR_EBB.datumvon, T_EM_HGT.ADRHG, T_EM_HGT.ORT, T_EM_HGT.HGT, T_EM_HGT.HTZ, T_EM_HGT.JAHR "
                                StrSql &= " FROM (T_EM_BEZGR INNER JOIN (T_EM_EBB INNER JOIN T_EM_ZUW_BEZGR_EBB ON T_EM_EBB.EBB_ID = T_EM_ZUW_BEZGR_EBB.ebb_id) ON T_EM_BEZGR.BEZGR_ID = T_EM_ZUW_BEZGR_EBB.bezgr_id) INNER JOIN T_EM_HGT ON T_EM_EBB.ADRHG = T_EM_HGT.ADRHG "
                                StrSql &= " WHERE (((T_EM_EBB.EBB_ID)=" & m_ebbID & " ) AND ((T_EM_BEZGR.BEZGR)='m2') AND ((T_EM_HGT.JAHR)=" & _
                                          dgReport.Rows(iRow).Cells("colJahr").Value & ")) ORDER BY T_EM_HGT.JAHR, T_EM_ZUW_BEZGR_EBB.datumvon "

                                ' The WHERE restricts T_EM_HGT.JAHR to this row's year, so every
                                ' returned row carries that year's HGT.
                                dt_hgt = m_ds.RunQuery(strSql)
                                If dt_hgt.Rows.Count > 0 Then
                                    Dim kosten_m2_sgmeh, kosten_m2_sgmeh_hgt As Double
                                    row_hgt = dt_hgt.Rows(0)

                                    ' HGT is taken from the first returned row.
                                    dgReport.Rows(iRow).Cells("colHGT").Value = row_hgt("hgt")
                                    For Each row_m2 As DataRow In dt_hgt.Rows
                                        ' Compares the first four characters of datumvon with the
                                        ' row's year. Because the rows are ordered by datumvon,
                                        ' the last matching row's menge wins, which is the latest
                                        ' area valid by that year.
                                        If row_m2("datumvon").ToString.Substring(0, 4) <= dgReport.Rows(iRow).Cells("colJahr").Value Then
                                            dgReport.Rows(iRow).Cells("colm2").Value = row_m2("menge")
                                        End If
                                    Next

                                    ' Key figures are calculated only for energy types E, W and
                                    ' Gesamt, with an area above 0 and a positive HGT.
                                    If (dgReport.Rows(iRow).Cells("colEnArt").Value = "E" Or dgReport.Rows(iRow).Cells("colEnArt").Value = "W" Or dgReport.Rows(iRow).Cells("colEnArt").Value = "Gesamt") AndAlso dgReport.Rows(iRow).Cells("colm2").Value > 0 AndAlso Not IsDBNull(row_hgt("hgt")) AndAlso row_hgt("hgt") > 0 Then
                                        If (dgReport.Rows(iRow).Cells("colAnzahlZ").Value > 0) Then
                                            ' KZ(K) = Sgmeh / m2 / HGT * 1000. Example: 50000 /
                                            ' 1000 / 2500 * 1000 = 20.00; KZ = 50000 / 1000 =
                                            ' 50.00.
                                            kosten_m2_sgmeh_hgt = dgReport.Rows(iRow).Cells("colSgmeh").Value / dgReport.Rows(iRow). _
                                            Cells("colm2").Value / row_hgt("hgt") * 1000
                                            kosten_m2_sgmeh = dgReport.Rows(iRow).Cells("colSgmeh").Value / dgReport.Rows(iRow).Cells("colm2").Value
                                        Else
                                            ' With no meters counted, the HGT comes from the grid
                                            ' cell set just above, which holds the same query
                                            ' value.
                                            kosten_m2_sgmeh_hgt = dgReport.Rows(iRow).Cells("colSgmeh").Value / dgReport.Rows(iRow). _
                                            Cells("colm2").Value / dgReport.Rows(iRow).Cells("colhgt").Value * 1000
                                            kosten_m2_sgmeh = dgReport.Rows(iRow).Cells("colSgmeh").Value / dgReport.Rows(iRow).Cells("colm2").Value
                                        End If

                                    End If
                                    ' Both key figures are written even when the condition above
                                    ' was false, using whatever values the two variables hold at
                                    ' that point.
                                    dgReport.Rows(iRow).Cells("colKZK").Value = kosten_m2_sgmeh_hgt.ToString("N2")
                                    dgReport.Rows(iRow).Cells("colKZ").Value = kosten_m2_sgmeh.ToString("N2")

                                Else
                                    ' No HGT/m2 data for this year clears KZ(K); KZ is left
                                    ' unchanged.
                                    dgReport.Rows(iRow).Cells("colKZK").Value = ""
                                End If



                            End If

                            ' Turns the summed day count into days per meter when meters were
                            ' counted, e.g. 730 days for 2 meters gives 365.
                            If Me.dgReport.Columns(iCol).Name = "colSTage" Then
                                Dim value_stage As Double

                                If dgReport.Rows(iRow).Cells("colAnzahlZ").Value > 0 Then
                                    value_stage = dgReport.Rows(iRow).Cells("colStage").Value / dgReport.Rows(iRow).Cells("colAnzahlZ").Value
                                Else
                                    value_stage = dgReport.Rows(iRow).Cells("colStage").Value
                                End If
                                dgReport.Rows(iRow).Cells("colSTage").Value = value_stage
                            End If

                        End If
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Copies the query result into a clone of its schema and inserts an empty row wherever en_art
    ''' changes from the previous row. Example: E, E, W becomes E, E, blank, W. No row is added
    ''' before the first row or after the last one. An empty input gives an empty clone.
    ''' </summary>
    Private Function DataTableLeerzeile(ByVal dt As DataTable) As DataTable
        Dim dtStrukt As DataTable
        Try
            dtStrukt = dt.Clone 'Struktur enthält den neuen Inhalt
            Dim dr, dr_leer As DataRow
            ' Holds the previous row's en_art; it starts empty, so the first row never triggers a
            ' separator.
            Dim suche_kraut As String = ""
            For Each dr In dt.Rows
                If suche_kraut.ToString <> String.Empty Then
                    If dr("en_art") <> suche_kraut Then
                        dr_leer = dtStrukt.NewRow()
                        dtStrukt.Rows.Add(dr_leer)
                    End If
                End If
                dtStrukt.ImportRow(dr)
                suche_kraut = dr("en_art")

            Next
            Return dtStrukt
        Catch ex As Exception
            ' If copying fails, the unmodified table is returned, without separator rows.
            Return dt
        End Try


    End Function

    ''' <summary>
    ''' Adds all report columns in display order. mode False adds KZ(K) and KZ as read-only and
    ''' hidden; True adds them visible and editable.
    ''' </summary>
    Private Sub ReportStruktur(ByVal mode As Boolean)
        Try
            'Datagrid designen
            dgReport.AutoGenerateColumns = False

            ' The DataPropertyName values must match the column aliases of the Load query, because
            ' columns are not generated automatically.
            AddTextboxColumnToDG(dgReport, "colEnArt", "Art", "en_art", 10, 40, , , , , )
            dgReport.Columns("colEnArt").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCellsExceptHeader

            AddTextboxColumnToDG(dgReport, "colJahr", "Jahr", "jahr", 10, 40)
            dgReport.Columns("colJahr").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCellsExceptHeader

            AddTextboxColumnToDG(dgReport, "colSTage", "S Tage", "stage", 10, 40)
            dgReport.Columns("colSTage").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCellsExceptHeader
            dgReport.Columns("colSTage").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            AddTextboxColumnToDG(dgReport, "colSgmeh", "Verbrauch (Vergleich)", "Sgmeh", 10, 80, DataGridViewAutoSizeColumnsMode.Fill)
            dgReport.Columns("colSgmeh").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            AddTextboxColumnToDG(dgReport, "colMeVergleich", "EH", "me_vergleich", 10, 40)

            AddTextboxColumnToDG(dgReport, "colAgmeh", "ABW %", "colAgmeh", 10, 40)
            dgReport.Columns("colAgmeh").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            AddTextboxColumnToDG(dgReport, "colsgmko", "Gesamtkosten", "sgmko", 10, 80, DataGridViewAutoSizeColumnsMode.Fill)
            dgReport.Columns("colsgmko").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            AddTextboxColumnToDG(dgReport, "colAgmeh2", "ABW %", "colAgmeh2", 10, 40)
            dgReport.Columns("colAgmeh2").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            ' Empty DataPropertyName makes this column unbound, so only FormatGrid fills it.
            AddTextboxColumnToDG(dgReport, "colKosten", "Kosten/EH ", "", 10, 80, DataGridViewAutoSizeColumnsMode.Fill)
            dgReport.Columns("colKosten").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            AddTextboxColumnToDG(dgReport, "colAgmeh3", "ABW %", "colAgmeh3", 10, 40)
            dgReport.Columns("colAgmeh3").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight


            AddTextboxColumnToDG(dgReport, "colM2", "m2", "colM2", 10, 40)
            dgReport.Columns("colM2").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            AddTextboxColumnToDG(dgReport, "colHGT", "HGT", "colHGT", 10, 40)
            dgReport.Columns("colHGT").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If mode = False Then
                ' Hidden but still present, so FormatGrid can write into colKZK and colKZ in
                ' either mode.
                AddTextboxColumnToDG(dgReport, "colKZK", "KZ(K)", "", 10, 50, , True, False)
                AddTextboxColumnToDG(dgReport, "colKZ", "KZ", "", 10, 50, , True, False)
            Else
                AddTextboxColumnToDG(dgReport, "colKZK", "KZ(K)", "", 10, 50)
                AddTextboxColumnToDG(dgReport, "colKZ", "KZ", "", 10, 50)
            End If
            dgReport.Columns("colKZK").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dgReport.Columns("colKZ").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            ' Hidden, read-only meter count that the days and HGT calculations in FormatGrid
            ' divide by or test against.
            AddTextboxColumnToDG(dgReport, "colAnzahlZ", "AnzahlZ", "anzahl_z", 10, 10, , True, False)


            'tag property einstellen 
            dgReport.Columns("colEnArt").Tag = 6
            dgReport.Columns("colJahr").Tag = 6
            dgReport.Columns("colSTage").Tag = 6
            dgReport.Columns("colSgmeh").Tag = 12
            dgReport.Columns("colMeVergleich").Tag = 6
            dgReport.Columns("colAgmeh").Tag = 6
            dgReport.Columns("colsgmko").Tag = 10
            dgReport.Columns("colAgmeh2").Tag = 6
            dgReport.Columns("colKosten").Tag = 10
            dgReport.Columns("colAgmeh3").Tag = 6
            dgReport.Columns("colM2").Tag = 6
            dgReport.Columns("colHGT").Tag = 6
            dgReport.Columns("colKZK").Tag = 6
            dgReport.Columns("colKZ").Tag = 6

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Display-only formatting: the underlying values stay numeric, and only the shown text
    ''' changes.
    ''' </summary>
    Private Sub dgReport_CellFormatting(ByVal sender As Object, _
ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) _
Handles dgReport.CellFormatting
        'Formatierung der Zellen:Kann nicht beim Einlesen erfolgen, da ansonsten die anschliessende Buchung einen Fehler ergibt!


        Try
            ' Formats the numeric columns: costs and consumption get two decimals (N2), and days
            ' get none (N0).
            If Not IsDBNull(e.Value) Then

                If dgReport.Columns(e.ColumnIndex).Name = "colsgmko" Then
                    Dim val_sgmko As Double = e.Value
                    e.Value = val_sgmko.ToString("N2")
                End If

                If dgReport.Columns(e.ColumnIndex).Name = "colSgmeh" Then
                    Dim val_gmeh As Double = e.Value
                    e.Value = val_gmeh.ToString("N2")
                End If

                If dgReport.Columns(e.ColumnIndex).Name = "colSTage" Then
                    Dim val_sangmek As Double = e.Value
                    e.Value = val_sangmek.ToString("N0")
                End If
            Else
                ' A DBNull cell in a row whose en_art is DBNull or empty marks a separator row,
                ' which is shrunk to 5 pixels and coloured red.
                If IsDBNull(dgReport.Rows(e.RowIndex).Cells("colEnArt").Value) OrElse dgReport.Rows(e.RowIndex).Cells("colEnArt").Value = "" Then
                    dgReport.Rows(e.RowIndex).Height = 5
                    dgReport.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.Red
                End If

            End If


        Catch ex As Exception
            ' The message is shown for every cell that fails to format, so one bad value can
            ' produce repeated dialogs.
            MsgBox("Fehler beim formatieren der Tabelle" & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub


    Private Sub dgReport_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgReport.Resize
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shared helper that creates a text-box column and appends it, so column order on screen
    ''' follows the call order.
    ''' </summary>
    Public Shared Sub AddTextboxColumnToDG(ByVal dg As DataGridView, ByVal Spaltenname As String, ByVal Headertext As String, ByVal Datenfeldname As String, ByVal maxlenght As Integer, ByVal Spaltenbreite As Integer, Optional ByVal auffuellen As DataGridViewAutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, Optional ByVal onlyread As Boolean = False, Optional ByVal Visible As Boolean = True, Optional ByVal FormatStyle As String = "", Optional ByVal Ausrichtung As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft)
        Dim col As New DataGridViewTextBoxColumn()
        col.MaxInputLength = maxlenght
        col.Width = Spaltenbreite
        col.Name = Spaltenname
        col.HeaderText = Headertext
        col.DataPropertyName = Datenfeldname
        ' Converts a columns-level auto-size mode to the per-column enum by numeric value; None
        ' and Fill have the same numbers in both enums.
        col.AutoSizeMode = CType(auffuellen, DataGridViewAutoSizeColumnMode)
        col.ReadOnly = onlyread
        col.Visible = Visible
        ' An empty FormatStyle leaves the default cell format unchanged.
        If FormatStyle <> String.Empty Then
            col.DefaultCellStyle.Format = FormatStyle
        End If
        col.DefaultCellStyle.Alignment = Ausrichtung
        dg.Columns.Add(col)
    End Sub


End Class
