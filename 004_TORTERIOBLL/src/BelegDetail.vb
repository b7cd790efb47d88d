' Prepares report data for room lists just before a report is rendered.
' BelegDetail.UpdateReportDataSet receives the report event and classifies the report by its name
' through the ReportNames helpers. Depending on the name, it either rewrites the event's DataTable
' into a sorted or grouped room list or, for an Excel universe report with a MietenListe sheet,
' writes a rent-list workbook. Abteilung and Direktion hold totals per department and per
' direction, and they travel in dictionaries through the FMBelegungLayer sorting and grouping
' calls. The shared m_dssql data source is set at the start of each report update and used by the
' Excel path.
Imports System.Data
Imports System.IO
Imports TORTERIO.BLL.DRARALIO.UpdateReportDataSetEventArgs
Imports TORTERIO.XMLStructure

''' <summary>
''' Holds counters, areas and names for one department, so that the sorting and grouping layer can
''' total rooms, floor areas and distribution counts per department.
''' </summary>
Public Class Abteilung
    Public AP As New Dictionary(Of String, String)
    Public DSH As New Dictionary(Of String, String)
    Public MitCnt As Int32 = 0
    Public DSHMitCnt As Int32 = 0

    Public FL_Ist As Double = 0.0
    Public FL_Soll As Double = 0.0


    Public FreieAP As Int32 = 0
    Public Kopf As Int32 = 0

    Public Id As Int32

    Public Verteilt As Int32 = 0

    Public VerteiltVZ As Int32 = 0
    Public VerteiltTZ40 As Int32 = 0
    Public VerteiltTZ20 As Int32 = 0
    Public VerteiltTZ20oDS As Int32 = 0
    Public VerteiltTZ20oDSEinzel As Int32 = 0
    Public VerteiltTZ20oDSDoppel As Int32 = 0
    Public VerteiltTZ20oDSDreifach As Int32 = 0
    Public Hotage As Double = 0.0

    Public Arbeitstage As Double = 0.0

    Public NameKurz As String
    Public NameLang As String
    Public Direktion As String


    Public GemRaeume As New List(Of Double)()
    Public BeschRaeume As New List(Of Double)()
    Public Kuechen As New List(Of Double)()

    ''' <summary>
    ''' Keeps lists of areas under a string key, so that the same key can hold several areas that
    ''' GetFlache sums and GetFlaechenCount counts.
    ''' </summary>
    Private m_Flaechen As New Dictionary(Of String, List(Of Double))
    Public Property Flaechen As Dictionary(Of String, List(Of Double))
        Get
            Return m_Flaechen
        End Get
        Set(value As Dictionary(Of String, List(Of Double)))
            m_Flaechen = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a key to a set of strings, and the set keeps each string only once per key.
    ''' </summary>
    Private m_FlaechenKey As New Dictionary(Of String, HashSet(Of String))
    Public Property FlaechenKey As Dictionary(Of String, HashSet(Of String))
        Get
            Return m_FlaechenKey
        End Get
        Set(value As Dictionary(Of String, HashSet(Of String)))
            m_FlaechenKey = value
        End Set
    End Property


    ''' <summary>
    ''' Adds up every area stored under the key and returns 0 when the key is absent. For example, a
    ''' key holding 12.5 and 7.5 returns 20.
    ''' </summary>
    Public Function GetFlache(ByVal flnutz As String) As Double
        Dim ret As Double = 0
        If Flaechen.ContainsKey(flnutz) Then
            For Each f As Double In Flaechen(flnutz)
                ret += f
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns how many areas are listed under the key, as a Double, and returns 0 for an unknown
    ''' key rather than throwing.
    ''' </summary>
    Public Function GetFlaechenCount(ByVal flnutz As String) As Double
        Dim ret As Double = 0
        If Flaechen.ContainsKey(flnutz) Then
            ret = Flaechen(flnutz).Count
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Divides BEXAUSM by Verteilt and rounds the result to two decimals. For example, 10 over 4
    ''' gives 2.5.
    ''' </summary>
    Public ReadOnly Property BexausmMittel As Double
        Get
            Dim ret As Double = 0
            Try
                ' Verteilt is widened to Double, so a zero divisor raises no exception: 0 over 0
                ' yields NaN.
                ret = BEXAUSM / Verteilt
            Catch ex As Exception

            Finally

                ' Runs in Finally so that a NaN result, as from 0 over 0, is reported as 0 instead
                ' of NaN.
                If [Double].IsNaN(ret) Then
                    ret = 0
                End If
            End Try
            Return Math.Round(ret, 2)
        End Get
    End Property

    ''' <summary>
    ''' Sums the kitchen and common-room areas and divides the sum by the number of AP entries,
    ''' rounded to three decimals. For example, (12.5 + 20) / 4 gives 8.125.
    ''' </summary>
    Public ReadOnly Property CalcStFaktor As Double
        Get
            Dim Kuechenflaeche As Double = Me.CalcKuecheFlaeche
            Dim gemRaumFlaeche As Double = Me.CalcGemRaumFlaeche

            Dim ret As Double = 0.0

            ret = (Kuechenflaeche + gemRaumFlaeche) / Me.AP.Count

            Return Math.Round(ret, 3)
        End Get
    End Property

    ''' <summary>
    ''' Divides the total of BeschRaeume by the number of AP entries, rounded to three decimals. For
    ''' example, 100 over 3 gives 33.333.
    ''' </summary>
    Public ReadOnly Property CalcBfFaktor As Double
        Get
            Dim ret As Double = 0.0
            Dim BeschRaeumeFlaeche As Double = Me.CalcBeschRaumFlaeche

            ret = BeschRaeumeFlaeche / Me.AP.Count


            Return Math.Round(ret, 3)
        End Get
    End Property

    Public BEXAUSM As Double = 0.0

    ''' <summary>
    ''' Plain sum of GemRaeume, which gives 0 for an empty list. CalcStFaktor reads it.
    ''' </summary>
    Public ReadOnly Property CalcGemRaumFlaeche As Double
        Get
            Dim ret As Double = 0.0
            For Each d As Double In Me.GemRaeume
                ret += d
            Next
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Plain sum of Kuechen, which gives 0 for an empty list. CalcStFaktor adds it to the
    ''' common-room area.
    ''' </summary>
    Public ReadOnly Property CalcKuecheFlaeche As Double
        Get
            Dim ret As Double = 0.0
            For Each d As Double In Me.Kuechen
                ret += d
            Next
            Return ret
        End Get
    End Property


    ''' <summary>
    ''' Plain sum of BeschRaeume, which gives 0 for an empty list. CalcBfFaktor is built on it.
    ''' </summary>
    Public ReadOnly Property CalcBeschRaumFlaeche As Double
        Get
            Dim ret As Double = 0.0
            For Each d As Double In Me.BeschRaeume
                ret += d
            Next
            Return ret
        End Get
    End Property


    Public Flaeche As New List(Of Double)()

    ''' <summary>
    ''' Sums every entry in Flaeche, which is kept separately from the keyed Flaechen dictionary.
    ''' </summary>
    Public ReadOnly Property CalcFlaeche As Double
        Get
            Dim ret As Double = 0.0
            For Each d As Double In Me.Flaeche
                ret += d
            Next
            Return ret
        End Get
    End Property


    Public LigID As String
    Public ObjId As String

    Public LigBez As String
    Public ObjBez As String

    Public Sub New(ByVal NameK As String, ByVal NameL As String, ByVal NameDir As String)
        NameKurz = NameK
        NameLang = NameL
        Direktion = NameDir
    End Sub

    Public Rooms As New Hashtable()

End Class

''' <summary>
''' Holds the same kind of counters and totals as Abteilung, but for a whole direction, and is
''' identified only by its name.
''' </summary>
Public Class Direktion
    Public APCnt As Int32 = 0
    Public MitCnt As Int32 = 0
    Public DSHMitCnt As Int32 = 0
    Public DSHApCnt As Int32 = 0

    Public FL_Ist As Double = 0.0
    Public FL_Soll As Double = 0.0
    Public FreieAP As Int32 = 0
    Public Kopf As Int32 = 0
    Public Hotage As Double = 0.0
    Public Arbeitstage As Double = 0.0

    Public NameDir As String

    Public Sub New(ByVal Direktion As String)
        NameDir = Direktion
    End Sub
    Public Rooms As New Hashtable()

End Class

Public Class BelegDetail
    Public Const SQL_DS_Name As String = "DRARALIO_SQLServer"

    Public Shared m_dssql As XMLStructure.TORTERIODataSource


    ''' <summary>
    ''' Returns the next free person number: one more than the highest PNR among persons with
    ''' PERSTYPE above 10, or 9000001 when no such person exists. It returns -1 on any error.
    ''' </summary>
    Public Shared Function GetNext90PNR(ByVal ds As TORTERIODataSource) As Int32
        Try
            ' Records the connection state first, so that the method only closes a connection that
            ' it found closed and leaves a caller's open connection open.
            Dim ConnectionWasClosed As ConnectionState = ds.Connection.State
            If ConnectionWasClosed <> ConnectionState.Open Then
                ds.OpenConnection()
            End If

            Dim com As IDbCommand = ds.Connection.CreateCommand
            ' Sorting descending lets ExecuteScalar, which reads the first column of the first
            ' row, pick up the highest PNR without an aggregate.
            com.CommandText = "SELECT PNR FROM T_FMS_PERSON WHERE PERSTYPE > 10 ORDER BY PNR DESC"

            ' Appending an empty string turns a missing result into String.Empty, which selects
            ' the default branch below.
            Dim pnr As String = com.ExecuteScalar & ""
            If pnr <> String.Empty Then
                ' Val reads the leading number, so "9000005" becomes 9000006. The String result is
                ' converted to Int32 on return.
                pnr = Val(pnr) + 1
            Else
                pnr = "9000001"
            End If

            com.Dispose()


            If ConnectionWasClosed = ConnectionState.Closed Then
                ds.CloseConnection()
            End If

            Return pnr
        Catch ex As Exception
            ' On failure the connection is closed whatever state it had before, and the caller
            ' receives -1 instead of an exception.
            If ds IsNot Nothing Then
                ds.CloseConnection()
            End If

            Return -1
        End Try

    End Function

    Public Shared Function CreateFreeAP(ByVal ds As TORTERIODataSource, ByVal VersID As Int32, ByVal AbtID As Int32, ByVal PNR As String, ByVal DVERNR As String, ByVal RKVId As String) As Boolean

    End Function

    Public Function CreateFreeAP(ByVal ds As TORTERIODataSource, ByVal VersID As Int32, ByVal AbtID As Int32, ByVal PNR As String, ByVal DVERNR As String, ByVal RaumNr As Int32, ByVal Desk As Int32, ByVal RKVId As String) As Boolean
        Try
            ' Uses the same open-if-needed and close-only-if-it-was-closed pattern as
            ' GetNext90PNR, and reports failure as False.
            Dim ConnectionWasClosed As ConnectionState = ds.Connection.State
            If ConnectionWasClosed <> ConnectionState.Open Then
                ds.OpenConnection()
            End If

            Dim com As IDbCommand = ds.Connection.CreateCommand
            Dim PersNr As Int32 = GetNext90PNR(ds)

            com.ExecuteNonQuery()
            com.Dispose()


            If ConnectionWasClosed = ConnectionState.Closed Then
                ds.CloseConnection()
            End If

            Return True
        Catch ex As Exception
            If ds IsNot Nothing Then
                ds.CloseConnection()
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks rows whose PKRK belongs to the listed groups as free workplaces, and rewrites the
    ''' employee text so that the former PKRK and name stay visible.
    ''' </summary>
    Public Shared Sub MakeLehrlFree(ByVal dt As DataTable)
        Dim pkrk As String = ""
        For Each r As DataRow In dt.Rows

            pkrk = r("PKRK").ToString.Trim

            ' The empty check matters, because String.Contains returns True for an empty string
            ' and every row without a PKRK would otherwise be freed.
            If pkrk <> String.Empty Then
                Dim dkeys As String = "FerialAng;FerialArb;Lehrl.Ang.;Lehrl.Arb.;PflPrakt;VerwPrkt"

                ' This is a case-insensitive substring test against the joined list, not an exact
                ' match per entry. For example, PKRK "lehrl.ang." matches, and so does any
                ' fragment such as "Ang".
                If dkeys.ToLower().Contains(pkrk.Trim().ToLower()) = True Then
                    r("apfrei") = True
                    r("mitarbeiter") = "*** FREIER ARBEITSPLATZ (vormals PKRK: " & r("PKRK").ToString.Trim & " " & r("mitarbeiter") & ") ***"
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Event handler that prepares report data. Both the room-list branch and the Excel branch are
    ''' tested, so a report name that fits both runs both.
    ''' </summary>
    Public Shared Sub UpdateReportDataSet(ByVal sender As Object, e As DRARALIO.UpdateReportDataSetEventArgs)
        m_dssql = XMLProject.ActiveProject.GetDataSource(SQL_DS_Name)

        Try

            ' Drops the folder and extension, so the ReportNames substring tests run against the
            ' bare report name.
            Dim reportName As String = Path.GetFileNameWithoutExtension(e.ReportName)

            If BelegDetail.ReportNames.IsRaumlistGrpOrSort(reportName) Then
                UpdateReportDataSetRaumlisten(reportName, e)
            End If

            If e.ReportType = ReportTypes.UniverseExcel Then
                'get worksheetnames
                Dim sheetName As String = "MietenListe"
                Dim isMietenliste As Boolean = False
                Dim worksheets As List(Of String) = Report.Excel.GetWorksheetNames(e.ReportPath)

                ' The null-conditional makes a Nothing list compare as Nothing, which If treats as
                ' False, so the sheet search is skipped.
                If worksheets?.Count > 0 Then


                    For Each ws As String In worksheets
                        ' Compares sheet names case-insensitively, so "mietenliste" also selects
                        ' the rent-list path.
                        If ws.ToLower = sheetName.ToLower Then
                            isMietenliste = True
                            Exit For
                        End If
                    Next

                End If

                If isMietenliste Then
                    Using ds As DataSet = FMBelegungLayer.GetMietenlisteUniverse(m_dssql)
                        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                            Dim cfg As Report.ExcelReportConfig = New Report.ExcelReportConfig(e.ReportName, e.ReportPath)
                            ' Turns headers off, so the workbook keeps its own header row and only
                            ' the data is written.
                            cfg.WriteHeaders = False
                            Report.Excel.WriteExcel(m_dssql, ds, cfg, True)

                            If File.Exists(cfg.OutPutPath) Then
                                If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Bericht...") = MsgBoxResult.Yes Then
                                    Process.Start(cfg.OutPutPath)
                                End If
                            End If

                        End If
                    End Using
                End If

            End If

        Catch ex As Exception
            ' Any error is shown to the user in a message box and not rethrown, so the report
            ' proceeds with whatever data the event already holds.
            MsgBox("Fehler beim ausarbeiten der Berichtsinformationen!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    Private Sub oldreportlogic()
    End Sub

    ''' <summary>
    ''' Builds the sorted room list and, for grouped reports, the grouped list, then stores the
    ''' result in e.UpdatedData.
    ''' </summary>
    Private Shared Sub UpdateReportDataSetRaumlisten(ByVal reportName As String, e As DRARALIO.UpdateReportDataSetEventArgs)
        Dim Abts As New Dictionary(Of String, Abteilung)()
        Dim Dirs As New Dictionary(Of String, Direktion)()

        ' Must come first: "Raumliste Gruppiert nach Objekttyp" also contains "Raumliste
        ' Gruppiert", so without this early exit the general grouping would also run.
        If ReportNames.IsRaumlisteGruppiertNachObjekttyp(reportName) Then
            UpdateReportDataSetRaumlisteNachObjekttyp(reportName, e)
            Exit Sub
        End If

        ' Runs before sorting, so that freed trainee and intern rows are already relabelled when
        ' the list is built.
        If ReportNames.IsRaumlisteOhneLehrl(reportName) Then
            MakeLehrlFree(e.Data)
        End If

        ' Uses the full e.ReportName and an exact case-insensitive comparison, unlike the
        ' substring tests on reportName.
        If ReportNames.IsDirektionsReport(e.ReportName) Then
            For Each r As DataRow In e.Data.Rows
                ' Copies the direction into both department columns, so any later grouping by
                ' department groups by direction instead.
                r("AbteilungLang") = r("Direktion")
                r("AbteilungKurz") = r("Direktion")
            Next

        End If

        ' Receives the two empty dictionaries, which are then passed on unchanged into
        ' GetRaumlisteGruppiert.
        Dim uds As DataTable = FMBelegungLayer.GetRaumlisteSortiert(e.Data, Abts, Dirs)

        If ReportNames.IsRaumlisteGruppiert(reportName) Then
            Dim dirRep As Boolean = ReportNames.IsRaumlisteDirektion(reportName)
            uds = FMBelegungLayer.GetRaumlisteGruppiert(uds, Abts, e.ReportName, dirRep)
        End If

        ' Commits the pending row changes, so the table handed to the report shows every row as
        ' unchanged.
        uds.AcceptChanges()
        e.UpdatedData = uds
    End Sub

    ''' <summary>
    ''' Builds one combined table: for each object type, grouped rows per LIEGID and then a summary
    ''' block tagged "Alle" covering all of that type's LIEGIDs.
    ''' </summary>
    Private Shared Sub UpdateReportDataSetRaumlisteNachObjekttyp(ByVal reportName As String, e As DRARALIO.UpdateReportDataSetEventArgs)
        Dim Abtsdict As New Dictionary(Of String, Abteilung)()
        Dim Dirs As New Dictionary(Of String, Direktion)()
        Dim grid As DataTable = Nothing

        Dim html As Boolean = ReportNames.IsRaumlisteDirektion(reportName)

        ' Groups the rows by object type and collects the distinct LIEGID values of each group as
        ' strings.
        Dim groupedObjectTypes = From row As DataRow In e.Data.Rows
                                 Group By objekttyp = row("Objekttyp").ToString() Into Group
                                 Select objekttyp, liegids = (From row2 In Group Select liegid = row2("liegid").ToString() Distinct)

        Dim dv As DataTable = Nothing

        For Each g In groupedObjectTypes
            ' Doubles single quotes so that a value such as O'Neil stays a valid RowFilter string
            ' literal.
            dv = New DataView(e.Data, "Objekttyp='" & g.objekttyp.Replace("'", "''") & "'", "", DataViewRowState.CurrentRows).ToTable

            'grouped by liegid
            Dim gdv As DataTable
            For Each liegid As String In g.liegids
                gdv = New DataView(dv, "LIEGID='" & liegid.Replace("'", "''") & "' ", "", DataViewRowState.CurrentRows).ToTable
                ' The dictionaries are reused, so clearing them keeps totals from one LIEGID
                ' subset out of the next.
                Abtsdict.Clear()
                Dirs.Clear()

                Dim uds As DataTable = FMBelegungLayer.GetRaumlisteSortiert(gdv, Abtsdict, Dirs)
                uds = FMBelegungLayer.GetRaumlisteGruppiert(uds, Abtsdict, e.ReportName, html)
                ' The schema comes from the first grouped result, with three tag columns added,
                ' and the later results are imported into that schema.
                If grid Is Nothing Then
                    grid = uds.Clone
                    grid.Columns.Add("Objekttyp", GetType(String))
                    grid.Columns.Add("Wirtschaftskoerper", GetType(String))
                    grid.Columns.Add("LiegId", GetType(String))
                End If
                For Each r In uds.Rows
                    grid.ImportRow(r)
                    ' ImportRow appends at the end, so the last row is the one just copied and
                    ' receives the tags.
                    grid.Rows(grid.Rows.Count - 1).Item("Objekttyp") = g.objekttyp
                    ' gdv is filtered on a LIEGID taken from these same rows, so it has at least
                    ' one row to read the tags from.
                    grid.Rows(grid.Rows.Count - 1).Item("Wirtschaftskoerper") = gdv.Rows(0).Item("Wirtschaftskoerper")
                    grid.Rows(grid.Rows.Count - 1).Item("LiegId") = gdv.Rows(0).Item("LIEGID")
                Next
            Next


            'grouped by liegid = alle

            Abtsdict.Clear()
            Dirs.Clear()

            ' Reruns sorting and grouping over the whole object-type view, so this block totals
            ' across all LIEGIDs of the type.
            Dim uds2 As DataTable = FMBelegungLayer.GetRaumlisteSortiert(dv, Abtsdict, Dirs)
            uds2 = FMBelegungLayer.GetRaumlisteGruppiert(uds2, Abtsdict, e.ReportName, html)
            For Each r In uds2.Rows
                grid.ImportRow(r)
                grid.Rows(grid.Rows.Count - 1).Item("Objekttyp") = g.objekttyp
                grid.Rows(grid.Rows.Count - 1).Item("Wirtschaftskoerper") = "Alle"
                grid.Rows(grid.Rows.Count - 1).Item("LiegId") = "Alle"
            Next
        Next

        grid.AcceptChanges()
        e.UpdatedData = grid
    End Sub

    ''' <summary>
    ''' Collects the known report names and the name tests that choose the processing path.
    ''' </summary>
    Public Structure ReportNames

        Public Const Raumliste_Sortiert = "Raumliste Sortiert"
        Public Const Raumliste_Sortiert_Direktion = "Raumliste Sortiert (Direktion)"
        Public Const Raumliste_Gruppiert = "Raumliste Gruppiert"
        Public Const Raumliste_Gruppiert_Abteilung_Direktion = "Raumliste Gruppiert (Abteilung und Direktion)"
        Public Const Raumliste_Gruppiert_Direktion = "Raumliste Gruppiert (Direktion)"
        Public Const Raumliste_Gruppiert_EXCEL = "Raumliste Gruppiert EXCEL"
        Public Const Raumliste_Sortiert_ohneLehrl = "Raumliste Sortiert (ohne Lehrl)"
        Public Const Raumliste_Sortiert_Direktion_ohneLehrl = "Raumliste Sortiert (Direktion)(ohne Lehrl)"
        Public Const Raumliste_Gruppiert_ohneLehrl = "Raumliste Gruppiert (ohne Lehrl)"
        Public Const Raumliste_Gruppiert_Direktion_ohneLehrl = "Raumliste Gruppiert (Direktion)(ohne Lehrl)"
        Public Const Raumliste_Gruppiert_Objekttyp = "Raumliste Gruppiert nach Objekttyp"
        Public Const Raumliste_Sortiert_SVD = "Raumliste Sortiert_SVD"
        Public Const Raumliste_Gruppiert_Abteilung_Direktion_HO = "Raumliste Gruppiert (Abteilung und Direktion)_HO"
        Public Const Raumliste_Gruppiert_Direktion_HO = "Raumliste Gruppiert (Direktion)_HO"
        Public Const Raumliste_Gruppiert_Direktion_ohneLehrl_HO = "Raumliste Gruppiert (Direktion)(ohne Lehrl)_HO"
        Public Const Raumliste_Gruppiert_ohneLerhl_HO = "Raumliste Gruppiert (ohne Lehrl)_HO"

        ''' <summary>
        ''' These fragments are matched as substrings, so one name can carry several markers. For
        ''' example, "Raumliste Sortiert (Direktion)(ohne Lehrl)" is sorted, direction and without
        ''' trainees.
        ''' </summary>
        Public Const Raumliste_Sortiert_KZ_Lehrl = "(ohne Lehrl)"
        Public Const Raumliste_Sortiert_KZ_Direktion = "(Direktion)"
        Public Const Raumliste_Sortiert_KZ_AbtDirektion = "(Abteilung und Direktion)"
        Private i As Integer

        Public Shared Function IsRaumlistGrpOrSort(ByVal reportName As String) As Boolean
            Return IsRaumlisteSortiert(reportName) OrElse IsRaumlisteGruppiert(reportName)
        End Function
        Public Shared Function IsRaumlisteSortiert(ByVal reportName As String) As Boolean
            ' Case-insensitive substring test, so suffixes such as "_SVD" or "(Direktion)" still
            ' match.
            Return reportName.ToLower.Contains(Raumliste_Sortiert.ToLower())
        End Function

        Public Shared Function IsRaumlisteGruppiert(ByVal reportName As String) As Boolean
            Return reportName.ToLower.Contains(Raumliste_Gruppiert.ToLower())
        End Function

        Public Shared Function IsRaumlisteOhneLehrl(ByVal reportName As String) As Boolean
            Return reportName.ToLower.Contains(Raumliste_Sortiert_KZ_Lehrl.ToLower())
        End Function

        Public Shared Function IsRaumlisteDirektion(ByVal reportName As String) As Boolean
            ' The "(Abteilung und Direktion)" fragment needs its own test, because it does not
            ' contain "(Direktion)" with the bracket directly before it.
            Return (reportName.ToLower.Contains(Raumliste_Sortiert_KZ_Direktion.ToLower()) OrElse reportName.ToLower().Contains(Raumliste_Sortiert_KZ_AbtDirektion.ToLower())) OrElse reportName.ToLower().Contains(Raumliste_Gruppiert_EXCEL.ToLower())
        End Function
        Public Shared Function IsRaumlisteGruppiertNachObjekttyp(ByVal reportName As String) As Boolean
            Return reportName.ToLower().Contains(Raumliste_Gruppiert_Objekttyp.ToLower())
        End Function

        ''' <summary>
        ''' Builds a new array on each access and lists the names that IsDirektionsReport accepts
        ''' exactly.
        ''' </summary>
        Public Shared ReadOnly Property DirektionReports As String()
            Get
                Return New String() {Raumliste_Sortiert_Direktion, Raumliste_Gruppiert_Direktion, Raumliste_Gruppiert_EXCEL, Raumliste_Sortiert_Direktion_ohneLehrl, Raumliste_Gruppiert_Direktion_ohneLehrl, Raumliste_Gruppiert_Abteilung_Direktion_HO, Raumliste_Gruppiert_Direktion_HO, Raumliste_Gruppiert_Direktion_ohneLehrl_HO, Raumliste_Gruppiert_ohneLerhl_HO}
            End Get
        End Property

        ''' <summary>
        ''' Loops over the list with an exact, case-insensitive equality test and returns False when
        ''' nothing matches.
        ''' </summary>
        Public Shared Function IsDirektionsReport(ByVal name As String)

            For Each s In DirektionReports
                If s.ToLower = name.ToLower Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Structure
End Class
