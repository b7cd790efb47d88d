' Lets a user pick a report file, a filter scope and an object for the IDs of a plan, then
' produces the report. The constructor stores IDs, connection and paths and calls InitValues,
' which fills the object and report lists. Selecting a report runs SelectedReportChanged, which
' sets the scope, the allowed scopes and the source table. Showing calls GetFilterSQL, which turns
' the scope and ID prefixes into a filter query, and ShowReport, which splices it with
' m_SQLParameters into dataset queries by text replacement. RDLC files fill a rebuilt
' ReportViewer, rdlx files run as compiled code, and Word or Excel templates go to event handlers.
Imports System.ComponentModel
Imports System.IO
Imports System.Data.Common
Imports TORTERIO.XMLStructure.XMLStructure
Imports TORTERIO.XMLStructure
Imports System.ComponentModel.Design
Imports TORTERIO.FM.BLL
Imports TORTERIO.PlugInLib
Imports TORTERIO.PlugInLib.PlugInManager
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.BLL.Report
Imports TORTERIO.DynamicCompileAndRun
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WinForms
Imports TORTERIO.SecurityService

Namespace Reporting
Public Class ucReports

    ''' <summary>
    ''' Scope that GetFilterSQL turns into a filter query and UpdateCaption into a caption. Through
    ''' the Filter setter, User disables the scope controls, and the radio button handlers never
    ''' leave User once it is set. DWGName and User leave m_FilterSQL as an earlier call built it.
    ''' </summary>
    Public Enum FilterScope
        Selektion
        Liegenschaft
        Objekt
        Geschoss
        DWGName
        User
    End Enum


#Region "Interface"

    ''' <summary>
    ''' Raised by the arrange buttons and menu items so the host can lay out its report windows; the
    ''' control itself does no layout. ArrangeReportWindows passes Me as sender, while the minimize
    ''' and restore handlers pass the clicked control.
    ''' </summary>
    Public Event ArrangeReportWindows(ByVal sender As Object, ByVal e As EventArgs)
    Public Event MinimizeReportWindows(ByVal sender As Object, ByVal e As EventArgs)
    Public Event RestoreReportWindows(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised from SelectedReportChanged with Me as sender and from the menu list with the menu
    ''' control as sender. Both pass Nothing as argument, so handlers read SelectedReport instead.
    ''' </summary>
    Public Event ReportNameChangedEvent(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "Membervariablen"

    ''' <summary>
    ''' Connection for the name lookup, the rebuild check, the report queries and the rdlx data
    ''' source. InitValues opens and closes it, and ShowReport closes it in its Finally block, so it
    ''' is not held open between calls.
    ''' </summary>
    Private m_Conn As DbConnection
    ''' <summary>
    ''' Folder with the .rdlc and .rdlx files and the Word, Excel and Logos subfolders. m_ReportType
    ''' is the prefix that an underscore joins to the report name to form every template, help page
    ''' and subreport file name.
    ''' </summary>
    Private m_ReportPath As String
    Private m_ReportType As String
    Private m_ReportWndSyle As ReportWindowStyle
    Private m_FilterSQL As String
    ''' <summary>
    ''' Comma-separated ID list put verbatim into the IN clause for the Selektion scope, so it must
    ''' already be in SQL list form, quotes included.
    ''' </summary>
    Private m_SelectedElements As String
    ''' <summary>
    ''' Object IDs of the plan, sorted and stripped of single quotes by InitValues. The code reads
    ''' fixed prefixes: 6 characters for the Liegenschaft ID, 10 for the object and 14 for the floor
    ''' key, plus the last 3 as floor code for GesID2Lesbar. Non-empty entries therefore need at
    ''' least 14 characters for the Geschoss scope.
    ''' </summary>
    Private m_ObjectIds As String()
    Private m_Username As String
    Private m_Liegname As String
    ''' <summary>
    ''' Readable scope text set by GetFilterSQL and sent to RDLC reports as the Auswahl parameter.
    ''' </summary>
    Private m_Auswahl As String
    Private m_OGroup As String = "LAND"
    ''' <summary>
    ''' Read from the same property as m_EnumEmail, but its default is Outlook rather than None.
    ''' Only the value PM changes behaviour: cmdEmail_Click then sends through PMClient instead of a
    ''' mail client.
    ''' </summary>
    Private m_ReportEmailSenden As String = PropertyService.Get(Of String)("RKVView.Report.EmailSenden", "Outlook")
    Private m_ID As Guid
    ''' <summary>
    ''' Set to False when SelectedObjects or ObjectList is set and to True after a report list is
    ''' loaded. UpdateCaption uses it to choose the normal or the invalidated caption.
    ''' </summary>
    Private m_Updated As Boolean = False
    Private m_ShownData As String
    ''' <summary>
    ''' Master switch that CmdShowReportEnabled ANDs into every request, so while it is False the
    ''' show button and menu item stay disabled.
    ''' </summary>
    Private m_ShowReportEnabledState As Boolean
    ''' <summary>
    ''' An underscore joins it to the report name to form the LocalReport display name after
    ''' showing, and that display name becomes the PDF file name in cmdEmail_Click.
    ''' </summary>
    Private m_ZusatzinfoForEmail As String = ""
    ''' <summary>
    ''' When True, ShowReport makes tbDebug visible; tbDebug receives the last filter query on every
    ''' show.
    ''' </summary>
    Private m_debug As Boolean = False
    Private m_CurrentFilterScope As FilterScope
    Private m_CurrentReportName As String
    Private m_CurrentObjectScope As String
    Private m_SourceFilterField As String = "RKV_ID"

    Private m_SourceFilterTable As String = "T_ITEMS_AREA"

    Private m_SQLParameters As NameValueCollection = New NameValueCollection()
    ''' <summary>
    ''' Extra RDLC parameters appended after the three fixed ones; their values are copied into new
    ''' parameter objects. For one customer setting, the first value of an emailan entry also
    ''' becomes an email recipient.
    ''' </summary>
    Private m_ReportParameters As List(Of ReportParameter) = New List(Of ReportParameter)
    ''' <summary>
    ''' Extra named objects handed to the compiled rdlx script beside DS, ISHDS and ExportExcel.
    ''' </summary>
    Private m_UserObjects As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

#End Region

#Region "Public Interface"

    ''' <summary>
    ''' UpdateReportDataSetEvent lets the host replace or produce data. For RDLC it is raised per
    ''' dataset with the filled table; for Word and Excel templates it gets no table and the
    ''' template path. ProcessSubReport runs after a subreport has received its matching master data
    ''' sources, and SetCustomPrintSettings gets the new viewer as sender just before RefreshReport.
    ''' </summary>
    Public Event UpdateReportDataSetEvent As UpdateReportDataSetHandler
    Public Event ProcessSubReport As EventHandler(Of SubreportProcessingEventArgs)
    Public Event SetCustomPrintSettings As EventHandler
    Public debug As Boolean = False

#End Region

    ''' <summary>
    ''' Project data source resolved in the constructor from My.Settings.DataSource. It goes into
    ''' UpdateReportDataSetEventArgs, to the rdlx engine as ISHDS, to the recipient lookup and to
    ''' PMClient.
    ''' </summary>
    Private m_ds As TORTERIODataSource

    Private m_EnumEmail As EnumEmailSenden
    ''' <summary>
    ''' PDF enables the folder export and the per-ID loop in cmdShow_Click; Normal only shows the
    ''' report and enables email.
    ''' </summary>
    Private m_EnumeRepordAusgabe As EnumReportAusgabe = EnumReportAusgabe.Normal
    Private m_DataSources As Dictionary(Of String, DataTable)

    ''' <summary>
    ''' Tables keyed by RDLC dataset name; a dataset whose name is a key uses the given table and
    ''' skips its query. The constructor replaces this with an empty dictionary after InitValues, so
    ''' callers fill it after construction.
    ''' </summary>
    Public Property DataSources As Dictionary(Of String, DataTable)
        Get
            Return m_DataSources
        End Get
        Set(value As Dictionary(Of String, DataTable))
            m_DataSources = value
        End Set
    End Property
#Region "Properties"

    Public ReadOnly Property ReportViewer As ReportViewer
        Get
            Return repView
        End Get
    End Property

    Public Property ZusatzinfoForEmail() As String
        Get
            Return m_ZusatzinfoForEmail
        End Get
        Set(ByVal value As String)
            m_ZusatzinfoForEmail = value
        End Set
    End Property

    Public ReadOnly Property ID() As Guid
        Get
            Return m_ID
        End Get
    End Property

    Public Property SelectedObjects() As String
        Get
            Return m_SelectedElements
        End Get
        Set(ByVal value As String)
            m_SelectedElements = value
            Updated = False
        End Set
    End Property

    Public Property ObjectList() As String()
        Get
            Return m_ObjectIds
        End Get
        Set(ByVal value As String())
            m_ObjectIds = value
            Updated = False
        End Set
    End Property

    Public Property Updated() As Boolean
        Get
            Return m_Updated
        End Get
        Set(ByVal value As Boolean)
            m_Updated = value
            UpdateCaption()
        End Set
    End Property

    Public Property OGroup() As String
        Get
            Return m_OGroup
        End Get
        Set(ByVal value As String)
            m_OGroup = value
        End Set
    End Property

    Public Property SQLParameters() As NameValueCollection
        Get
            Return m_SQLParameters
        End Get
        Set(ByVal value As NameValueCollection)
            m_SQLParameters = value
        End Set
    End Property

    ''' <summary>
    ''' Only User changes controls. In menu style it disables the filter and object menus and checks
    ''' the selection item; otherwise it disables the object combo and the scope radio buttons.
    ''' Other scopes only set the field and re-enable nothing; SelectedReportChanged handles
    ''' enabling.
    ''' </summary>
    Public Property Filter() As FilterScope
        Get
            Return m_CurrentFilterScope
        End Get
        Set(ByVal value As FilterScope)
            m_CurrentFilterScope = value
            If value = FilterScope.User Then
                If m_ReportWndSyle = ReportWindowStyle.Menu Then
                    mnuChooseObject.Enabled = False
                    mnuFilterGes.Enabled = False
                    mnuFilterLieg.Enabled = False
                    mnuFilterObj.Enabled = False
                    mnuFilterSel.Enabled = False
                    mnuFilterSel.Checked = True

                Else
                    cmbObjekt.Enabled = False
                    rbLieg.Enabled = False
                    rbObj.Enabled = False
                    rbGeschoss.Enabled = False
                    rbSelektObj.Enabled = False
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the name and selects the matching entry in both the report combo and the menu list,
    ''' comparing without case. When several entries match the last one wins, and when none matches
    ''' the selection is left as it was.
    ''' </summary>
    Public Property SelectedReport() As String
        Get
            Return m_CurrentReportName
        End Get
        Set(ByVal value As String)
            m_CurrentReportName = value
            For i = 0 To cmbReports.Items.Count - 1
                If cmbReports.Items(i)("FileNameWEX").ToString.ToLower = value.ToLower Then
                    cmbReports.SelectedItem = cmbReports.Items(i)
                End If
            Next
            For i As Integer = 0 To mnuReports.Items.Count - 1
                If mnuReports.Items(i).ToString.ToLower = value.ToLower Then
                    mnuReports.SelectedIndex = i
                End If
            Next
        End Set
    End Property

    Public Property SelectReportEnabled() As Boolean
        Get
            Return cmbReports.Enabled
        End Get
        Set(ByVal value As Boolean)
            cmbReports.Enabled = value
        End Set
    End Property

    Public Property ReportParameters() As List(Of ReportParameter)
        Get
            Return m_ReportParameters
        End Get
        Set(ByVal value As List(Of ReportParameter))
            m_ReportParameters = value
        End Set
    End Property

    Public ReadOnly Property UserObjects() As Dictionary(Of String, Object)
        Get
            Return m_UserObjects
        End Get

    End Property

    Public Property ShowReportsEnabledState() As Boolean
        Get
            Return m_ShowReportEnabledState
        End Get
        Set(ByVal value As Boolean)
            m_ShowReportEnabledState = value
        End Set
    End Property

    ''' <summary>
    ''' Example: with ShowReportsEnabledState False, setting True still leaves both cmdShow and
    ''' mnuShow disabled. The getter reads only cmdShow.
    ''' </summary>
    Public Property CmdShowReportEnabled() As Boolean
        Get
            Return cmdShow.Enabled
        End Get
        Set(ByVal value As Boolean)
            cmdShow.Enabled = value And m_ShowReportEnabledState
            mnuShow.Enabled = value And m_ShowReportEnabledState
        End Set
    End Property

    Public Property SelLiegEnabled() As Boolean
        Get
            Return rbLieg.Enabled
        End Get
        Set(ByVal value As Boolean)
            rbLieg.Enabled = value
            mnuFilterLieg.Enabled = value
        End Set
    End Property

    Public Property SelObjEnabled() As Boolean
        Get
            Return rbObj.Enabled
        End Get
        Set(ByVal value As Boolean)
            rbObj.Enabled = value
            mnuFilterObj.Enabled = value
        End Set
    End Property

    Public Property SelGesEnabled() As Boolean
        Get
            Return rbGeschoss.Enabled
        End Get
        Set(ByVal value As Boolean)
            rbGeschoss.Enabled = value
            mnuFilterGes.Enabled = value
        End Set
    End Property

    Public Property SelElemEnabled() As Boolean
        Get
            Return rbSelektObj.Enabled
        End Get
        Set(ByVal value As Boolean)
            rbSelektObj.Enabled = value
            mnuFilterSel.Enabled = value
        End Set
    End Property

    Public Property ComboObjEnabled() As Boolean
        Get
            Return cmbObjekt.Enabled
        End Get
        Set(ByVal value As Boolean)
            cmbObjekt.Enabled = value
            mnuObject.Enabled = value
        End Set
    End Property


    ''' <summary>
    ''' Sets the show command and the four scope options together. The object combo is not part of
    ''' this, and CmdShowReportEnabled still honours ShowReportsEnabledState.
    ''' </summary>
    Public Sub SetEnabledStatusAll(ByVal Enabled As Boolean)
        CmdShowReportEnabled = Enabled
        SelLiegEnabled = Enabled
        SelObjEnabled = Enabled
        SelGesEnabled = Enabled
        SelElemEnabled = Enabled
        SelObjEnabled = Enabled

    End Sub

    Public Sub SetEnabledReportsAuswahl(ByVal Enabled As Boolean)
        cmbReports.Enabled = Enabled
    End Sub

    ''' <summary>
    ''' After the window buttons are hidden, panReport moves up to where they were and grows by the
    ''' same amount, so its bottom edge stays put. Example: a panel top of 40 and a button top of 8
    ''' add 32 to the height and set the top to 8. The height must change first because it reads the
    ''' old top.
    ''' </summary>
    Public Sub HideArrangeButtons()
        cmdArrangeWindows.Visible = False
        cmdMinimizeWindows.Visible = False
        cmdRestoreWindows.Visible = False
        cmdRefreshData.Visible = False
        chkAlwaysOnTop.Visible = False
        panReport.Height += panReport.Top - cmdArrangeWindows.Top
        panReport.Top = cmdArrangeWindows.Top
    End Sub

#End Region

    Public Sub HideDateControls()
        lblDate.Visible = False
        dtpDateFrom.Visible = False
        dtpDateTo.Visible = False
        lblDate2.Visible = False
    End Sub

    Public Sub ShowDateControls()
        lblDate.Visible = True
        dtpDateFrom.Visible = True
        dtpDateTo.Visible = True
        lblDate2.Visible = True
    End Sub

    Public Sub ShowDateControls(ByVal dateFrom As Date, ByVal dateTo As Date)
        ShowDateControls()
        dtpDateFrom.Value = dateFrom
        dtpDateTo.Value = dateTo
    End Sub

    Private Sub ShowJahresauswahl(ByVal EinAus As Boolean)
        cmbJahr.Visible = EinAus
        Label4.Visible = EinAus
    End Sub

    Public Sub HideBezugsdatum()
        lblBezugsdatum.Visible = False
        cmdBezugsdatum.Visible = False
        cmdBezugsdatum.DataSource = Nothing

    End Sub

    Public Sub ShowBezugsdatum(ByVal Bezugsdaten As DataTable, ByVal displayname As String, ByVal Valuename As String)
        lblBezugsdatum.Visible = True
        cmdBezugsdatum.Visible = True
        cmdBezugsdatum.DataSource = Bezugsdaten
        cmdBezugsdatum.DisplayMember = displayname
        cmdBezugsdatum.ValueMember = Valuename

    End Sub


    ''' <summary>
    ''' Menu style fills the control with the viewer and shows the menu. Buttons style shows the
    ''' combos, radio buttons and window buttons and sizes the viewer to the panel. Fields are
    ''' stored before InitValues, which needs the IDs, connection and paths. Enum.Parse throws when
    ''' the property holds a value that is not an EnumEmailSenden name.
    ''' </summary>
    Public Sub New(ByVal ReportPath As String, ByVal ReportType As String, ByVal ObjectIds As String(), ByVal Conn As DbConnection, ByVal SelectedElements As String, ByVal Username As String, Optional ByVal ReportWindowStyle As ReportWindowStyle = ReportWindowStyle.Buttons, Optional ByVal Ausgabeformat As EnumReportAusgabe = EnumReportAusgabe.PDF)
        InitializeComponent()
        m_ShowReportEnabledState = True
        m_ReportWndSyle = ReportWindowStyle

        Select Case m_ReportWndSyle
            Case ReportWindowStyle.Menu
                repView.Dock = DockStyle.Fill
                mnuMain.Visible = True
            Case ReportWindowStyle.Buttons
                Label1.Visible = True
                Label2.Visible = True
                cmdArrangeWindows.Visible = True
                cmdMinimizeWindows.Visible = True
                cmdRestoreWindows.Visible = True
                cmdShow.Visible = True
                cmbObjekt.Visible = True
                cmbReports.Visible = True
                rbGeschoss.Visible = True
                rbLieg.Visible = True
                rbObj.Visible = True
                rbSelektObj.Visible = True
                chkAlwaysOnTop.Visible = True
                mnuMain.Visible = False
                Panel1.Visible = False
                repView.Dock = DockStyle.None
                repView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                repView.Height = panReport.Height - repView.Top
        End Select

        m_ID = Guid.NewGuid
        m_Conn = Conn
        m_ReportPath = ReportPath
        m_ReportType = ReportType
        m_SelectedElements = SelectedElements
        m_ObjectIds = ObjectIds
        m_Username = Username
        m_ds = TORTERIO.XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)
        m_EnumeRepordAusgabe = Ausgabeformat

        repView.Clear()

        ' The report panel starts collapsed and the description panel open; the rebuild notice
        ' stays hidden unless InitValues finds matching rows.
        splReport.Panel1Collapsed = True
        splReport.Panel2Collapsed = False
        splUmbauNotify.Panel1Collapsed = True
        InitValues()

        ' This runs after InitValues, so any tables added to DataSources before this point are
        ' dropped.
        DataSources = New Dictionary(Of String, DataTable)

        cmdEmail.Enabled = False
        Dim strEMailSenden As String = PropertyService.Get(Of String)("RKVView.Report.EmailSenden", "None")
        m_EnumEmail = [Enum].Parse(m_EnumEmail.GetType(), strEMailSenden)
        If m_EnumEmail = EnumEmailSenden.None Then
            cmdEmail.Visible = False
        End If

        debug = True

    End Sub


    ''' <summary>
    ''' Loads the object list, the report list and the Liegenschaft name. Any failure shows a
    ''' message box and disables all selection and show controls instead of throwing: no IDs, only
    ''' empty IDs, or a non-empty ID shorter than 10 characters. The name lookup and rebuild check
    ''' have their own Try, so database errors there leave m_Liegname unchanged and loading
    ''' continues.
    ''' </summary>
    Public Sub InitValues()
        Try
            mnuReport.Enabled = True
            ' Everything starts disabled; choosing a report then enables the allowed parts through
            ' SelectedReportChanged.
            SetEnabledStatusAll(False)
            If m_ObjectIds Is Nothing OrElse m_ObjectIds.Length = 0 Then
                Throw New Exception("Keine Objekte in dem Plan vorhanden!")
            Else
                ' Sorting happens before quotes are removed, and empty strings sort first. Entry 0
                ' serves GetFilterSQL and ShowReport as the Liegenschaft representative.
                Array.Sort(m_ObjectIds)
                For c = 0 To m_ObjectIds.Length - 1
                    m_ObjectIds(c) = m_ObjectIds(c).Replace("'", "")
                Next
                cmbObjekt.Items.Clear()
                mnuObject.Items.Clear()
                cmbObjekt.Items.Add("Alle")
                mnuObject.Items.Add("Alle")
                For i As Integer = 0 To m_ObjectIds.Length - 1
                    If m_ObjectIds(i) <> String.Empty Then
                        ' Each entry shows the 10-character object prefix, so several floors of
                        ' one object give repeated entries; Alle stays first.
                        cmbObjekt.Items.Add(m_ObjectIds(i).Substring(0, 10))
                        mnuObject.Items.Add(m_ObjectIds(i).Substring(0, 10))
                    End If
                Next

                ' Only Alle was added, which means every ID was empty.
                If cmbObjekt.Items.Count = 1 Then
                    Throw New Exception("Keine Objekte in dem Plan vorhanden!!")
                End If
                cmbObjekt.SelectedItem = "Alle"
                mnuObject.SelectedItem = "Alle"

                Try
                    ' Opened only when needed and closed at the end of the block, so ShowReport
                    ' later finds the connection closed.
                    If Not m_Conn.State = ConnectionState.Open Then m_Conn.Open()

                    Dim cmd As DbCommand = m_Conn.CreateCommand()
                    Dim pLiegId As DbParameter = cmd.CreateParameter()
                    pLiegId.ParameterName = "@liegid"
                    ' The Liegenschaft ID is the first six characters of the first sorted ID, for
                    ' example 123456 from 1234567890ABCD.
                    pLiegId.Value = m_ObjectIds(0).Substring(0, 6)
                    cmd.Parameters.Add(pLiegId)
                    cmd.CommandText = "Select Wirtschaftskoerper +  ' ' + strasse + ' ' + PLZ + ' ' + Ort as LiegName from t_liegenschaft where liegid=@liegid"
                    m_Liegname = cmd.ExecuteScalar
                    ' ExecuteScalar returns Nothing when no row matches, and VB treats Nothing as
                    ' equal to String.Empty here, so the fmsproject query runs next; the fixed
                    ' text is the last fallback.
                    If m_Liegname = String.Empty Then
                        cmd.CommandText = "SELECT Name from fmsproject where rkv_key=@liegid"
                        m_Liegname = cmd.ExecuteScalar
                    End If
                    If m_Liegname = String.Empty Then m_Liegname = "keine Liegenschaftsinformationen gefunden!"

                    '' Abfrage ob Liegenschaft umgebaut wird
                    cmd.CommandText = "SELECT Count(*) FROM T_ITEMS_AREA WHERE END_DATE IS NULL AND GEWERK_ID=182 AND RKV_ID Like @liegid + '%'"

                    ' Bemerkung zum notify Label: in DB im 100er Geschoss der Ebene 182 hinzufügen (das Polygon, welches den Bereich definiert)
                    ' 1xxx000 oder 32er sind Gebäudeabbrüche bzw. Evakuierungen. In allen weiteren Fällen ist die 182er nur für "kleine" Umbauten da.

                    '' Ergebnis von Bestimmung ob Liegeschaft umgebaut wird
                    Dim iUmbau As Integer = cmd.ExecuteScalar

                    '' Wenn ja, paneel für Notize sichtbar machen
                    If iUmbau > 0 Then
                        splUmbauNotify.Panel1Collapsed = False
                    End If

                    cmd.Dispose()
                    m_Conn.Close()
                Catch ex As Exception
                    If Not m_Conn Is Nothing Then m_Conn.Close()
                End Try

                ' ReportFileTable builds the list from m_ReportPath and m_ReportType. The view
                ' sorts by the Sort column, and the combo shows FileNameWEX, which SelectedReport
                ' and FilterReports match against.
                Dim dt As DataTable = New ReportFileTable(m_ReportPath, m_ReportType)
                cmbReports.DisplayMember = "FileNameWEX"
                cmbReports.DataSource = New DataView(dt, "", "Sort", DataViewRowState.CurrentRows)
                ' Placeholder until GetFilterSQL runs; the DWGName and User scopes keep whatever
                ' is stored here.
                m_FilterSQL = "Select"
                Updated = True
                ' The year picker allows up to three years ahead and starts at the current year.
                cmbJahr.Maximum = Now.Year + 3
                cmbJahr.Value = Now.Year
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Fehler beim Laden...")
            cmdShow.Enabled = False
            rbSelektObj.Enabled = False
            rbObj.Enabled = False
            rbLieg.Enabled = False
            rbGeschoss.Enabled = False
            cmbObjekt.Enabled = False
            cmbReports.Enabled = False
            mnuReport.Enabled = False
        End Try
    End Sub


    ''' <summary>
    ''' Replaces the report list with a table built by the caller, using the same sorted view and
    ''' display column as InitValues, and marks the control as current.
    ''' </summary>
    Friend Sub SetReportFileTable(ByVal Table As ReportFileTable)
        Dim dt As DataTable = Table
        cmbReports.DisplayMember = "FileNameWEX"
        cmbReports.DataSource = New DataView(dt, "", "Sort", DataViewRowState.CurrentRows)
        Updated = True
    End Sub

    Public Property SelectionLigObjSelVisible() As Boolean

        Get
            ' True while any of the four radio buttons is visible. The setter also covers the
            ' matching menu items.
            Return rbLieg.Visible Or rbObj.Visible Or rbGeschoss.Visible Or rbSelektObj.Visible
        End Get
        Set(ByVal value As Boolean)
            rbLieg.Visible = value
            mnuFilterLieg.Visible = value
            rbObj.Visible = value
            mnuFilterObj.Visible = value
            rbGeschoss.Visible = value
            mnuFilterGes.Visible = value
            rbSelektObj.Visible = value
            mnuFilterSel.Visible = value
        End Set
    End Property

    Public Property SelectionObjectComboVisible() As Boolean
        Get
            Return cmbObjekt.Visible
        End Get
        Set(ByVal value As Boolean)
            cmbObjekt.Visible = value
            Label2.Visible = value
        End Set
    End Property


    ''' <summary>
    ''' Updates the help page and the layout for the chosen report. If the help folder is missing,
    ''' only a notice is shown and the scope controls keep their state. In PDF mode a
    ''' Liegenschaftsdatenblatt_ report swaps the scope controls for the folder chooser and leaves
    ''' the help page unchanged. Other reports restore the scope controls and load
    ''' &lt;type&gt;_&lt;report&gt;.html, for example RKV_Flaechen.html, or keinReportVorhanden.html
    ''' when that page is absent.
    ''' </summary>
    Private Sub cmbReports_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbReports.SelectedIndexChanged

        Try
            Dim helpPath As String = ""
            Dim url As String = ""
            Dim report As String = cmbReports.Text

            ShowJahresauswahl(False)

            '' -- Pfad im UserAppData siehe: PlugInManager.HelpPath
            helpPath = Path.Combine(TORTERIO.PlugInLib.PlugInManager.HelpPath, "Help_Report")

            If Directory.Exists(helpPath) Then
                FlowLayoutPanel1.FlowDirection = FlowDirection.LeftToRight
                If report <> "Bitte wählen..." Then
                    If report.ToString().Contains("Benchmark") OrElse report.ToString().Contains("Managementbericht") Then
                        ShowJahresauswahl(True)
                    End If

                    If report.ToString.Contains("Liegenschaftsdatenblatt_") AndAlso m_EnumeRepordAusgabe = EnumReportAusgabe.PDF Then
                        rbGeschoss.Visible = False
                        rbObj.Visible = False
                        rbLieg.Visible = False
                        rbSelektObj.Visible = False
                        cmbObjekt.Visible = False
                        Label2.Visible = False
                        cmdFolderAuswahl.Visible = True
                        lbPfadauswahl.Visible = True
                    Else

                        cmdFolderAuswahl.Visible = False
                        lbPfadauswahl.Visible = False

                        cmbObjekt.Visible = True
                        rbSelektObj.Visible = True
                        rbLieg.Visible = True
                        rbObj.Visible = True
                        rbGeschoss.Visible = True
                        Label2.Visible = True
                        splReport.Panel1Collapsed = True
                        splReport.Panel2Collapsed = False
                        url = Path.Combine(helpPath, m_ReportType & "_" & report & ".html")
                        If File.Exists(url) Then
                            WebBrowser1.Url = New Uri(url)
                        Else
                            helpPath = Path.Combine(helpPath, "keinReportVorhanden.html")
                            WebBrowser1.Url = New Uri(helpPath)
                        End If
                    End If
                Else
                    helpPath = Path.Combine(helpPath, "ReportAuswaehlen.html")
                    WebBrowser1.Url = New Uri(helpPath)
                End If
            Else
                WebBrowser1.DocumentText = "<br><br><br><strong>Derzeit sind noch keine Reportbeschreibungen installiert.</strong>"
            End If
            ' Email stays off until the report is shown again, because the viewer still holds the
            ' previous report.
            cmdEmail.Enabled = False
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucReports), "Fehler beim laden des Berichts." & vbNewLine & ex.Message, ex)

        End Try

    End Sub

    Private Sub cmbReports_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbReports.SelectedValueChanged

        ' A selected DataRowView is wrapped in ReportFileTableRow for typed access. No selection
        ' passes Nothing, which disables the controls.
        If cmbReports.SelectedItem Is Nothing Then
            SelectedReportChanged(Nothing)
        Else
            Dim drv As DataRowView = cmbReports.SelectedItem
            Dim dr As New ReportFileTableRow(drv.Row)
            SelectedReportChanged(dr)
        End If

    End Sub

    ''' <summary>
    ''' Restricts the bound view to rows whose FileNameWEX equals the name, then selects that entry.
    ''' The filter stays until the DataSource is replaced, for example by SetReportFileTable or
    ''' InitValues.
    ''' </summary>
    Public Sub FilterReports(ByVal Reportname As String)

        Dim drv As DataView = cmbReports.DataSource
        drv.RowFilter = "FileNameWEX='" & Reportname & "'"
        SelectedReport = Reportname

    End Sub

    ''' <summary>
    ''' Applies a report row's settings: default scope, allowed scopes, and source table and field.
    ''' A row whose Sort is ____A is treated like no selection and disables the controls.
    ''' DefaultRange and AllwedRanges go through CType from string to ReportFilterRangesEnum, which
    ''' accepts numeric text, so they hold enum numbers. The name update and event happen in every
    ''' case.
    ''' </summary>
    Private Sub SelectedReportChanged(ByVal dr As ReportFileTableRow)
        If Not dr Is Nothing AndAlso dr.Sort <> "____A" Then

            If dr.DefaultRange <> String.Empty Then
                Select Case CType(dr.DefaultRange, ReportFilterRangesEnum)
                    Case ReportFilterRangesEnum.Liegenschaft
                        ' Checking the radio fires its handler, which leaves a User scope
                        ' unchanged. The Filter assignment after it sets the scope in every case,
                        ' including when leaving User.
                        rbLieg.Checked = True
                        mnuFilterLieg.Checked = True
                        Filter = FilterScope.Liegenschaft
                    Case ReportFilterRangesEnum.Objekt
                        rbObj.Checked = True
                        mnuFilterObj.Checked = True
                        Filter = FilterScope.Objekt
                    Case ReportFilterRangesEnum.Geschos
                        rbGeschoss.Checked = True
                        mnuFilterGes.Checked = True
                        Filter = FilterScope.Geschoss
                    Case ReportFilterRangesEnum.SelektierteObjekte
                        rbSelektObj.Checked = True
                        mnuFilterSel.Checked = True
                        Filter = FilterScope.Selektion
                    Case ReportFilterRangesEnum.DWGName
                        Filter = FilterScope.DWGName
                    Case ReportFilterRangesEnum.UserDefined
                        Filter = FilterScope.User
                End Select
            Else
                rbLieg.Checked = True
                mnuFilterLieg.Checked = True
                Filter = FilterScope.Liegenschaft
            End If

            ' With an allowed list, only the listed scopes are enabled. For example, a list naming
            ' Objekt and Geschos enables those two and leaves Liegenschaft and selection off.
            ' DWGName and UserDefined entries enable nothing. An empty list enables all four.
            If dr.AllwedRanges <> String.Empty Then

                SetEnabledStatusAll(False)
                CmdShowReportEnabled = True

                SelLiegEnabled = False
                SelObjEnabled = False
                SelGesEnabled = False
                SelElemEnabled = False

                Dim sEmglichScope As String() = dr.AllwedRanges.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

                For Each Range In sEmglichScope
                    Select Case CType(Range, ReportFilterRangesEnum)
                        Case ReportFilterRangesEnum.Liegenschaft
                            SelLiegEnabled = True
                        Case ReportFilterRangesEnum.Objekt
                            SelObjEnabled = True
                        Case ReportFilterRangesEnum.Geschos
                            SelGesEnabled = True
                        Case ReportFilterRangesEnum.SelektierteObjekte
                            SelElemEnabled = True
                    End Select
                Next
            Else
                SetEnabledStatusAll(True)
            End If
            If dr.SourceFilterField <> String.Empty Then
                m_SourceFilterField = dr.SourceFilterField
            Else
                m_SourceFilterField = "RKV_ID"
            End If

            If dr.SourceFilterTable <> String.Empty Then
                m_SourceFilterTable = dr.SourceFilterTable
            Else
                m_SourceFilterTable = "T_ITEMS_AREA"
            End If
        Else
            SetEnabledStatusAll(False)
        End If
        ' The name comes from the combo text, not from the row, so the placeholder entry also
        ' becomes the current name.
        m_CurrentReportName = cmbReports.Text
        RaiseEvent ReportNameChangedEvent(Me, Nothing)
    End Sub

    Private Sub cmbObjekt_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbObjekt.SelectedIndexChanged
        m_CurrentObjectScope = cmbObjekt.Text
    End Sub

    Private Function GetFilterSQL() As Object
        Dim i As Integer
        If Not m_ObjectIds Is Nothing Then
            For c = 0 To m_ObjectIds.Length - 1
                m_ObjectIds(c) = m_ObjectIds(c).Replace("'", "")
            Next
        End If

        Select Case m_CurrentFilterScope
            Case FilterScope.Selektion
                m_FilterSQL = "Select @srctable.@srcfield as idx FROM @srctable Where @srctable.@srcfield in (" & m_SelectedElements & ")"
                m_Auswahl = "Aktuelle Auswahl"
            Case FilterScope.Liegenschaft
                m_Auswahl = "Liegenschaft (" & m_ObjectIds(0).Substring(0, 6) & ")"
                ' Compares the first six characters of the source field with the prefix of entry
                ' 0, for example = '123456'.
                m_FilterSQL = "Select @srctable.@srcfield as idx FROM @srctable Where Left(@srctable.@srcfield,6) = '" & m_ObjectIds(0).Substring(0, 6) & "'"
            Case FilterScope.Objekt
                m_FilterSQL = "Select @srctable.@srcfield from @srctable Where Left(@srctable.@srcfield,10) "
                m_Auswahl = "Objekt"
                If m_CurrentObjectScope <> "Alle" Then
                    m_FilterSQL &= " ='" & m_CurrentObjectScope.Substring(0, 10) & "'"
                    m_Auswahl &= " (" & m_CurrentObjectScope.Substring(0, 10) & ")"
                Else
                    m_FilterSQL &= " IN ("
                    For i = 0 To m_ObjectIds.Length - 1
                        m_FilterSQL &= "'" & m_ObjectIds(i).Substring(0, 10) & "',"
                    Next
                    m_FilterSQL = m_FilterSQL.TrimEnd(",") & ")"
                    m_Auswahl &= " (Alle)"
                End If
            ' With one object chosen, the first ID whose 10-character prefix equals it supplies
            ' the 14-character floor key, and its last three characters supply the readable floor.
            ' With Alle, each ID adds an OR condition on its 14-character prefix, and the label
            ' names only entry 0.
            Case FilterScope.Geschoss
                m_FilterSQL = "Select @srctable.@srcfield from @srctable Where Left(@srctable.@srcfield,14)='"
                m_Auswahl = "Geschoss "
                If m_CurrentObjectScope <> "Alle" Then
                    For i = 0 To m_ObjectIds.Length - 1
                        If m_ObjectIds(i).Substring(0, 10) = m_CurrentObjectScope Then
                            m_FilterSQL &= m_ObjectIds(i).Substring(0, 14) & "'"
                            m_Auswahl &= m_ObjectIds(i).Substring(0, 10) & " " & GesID2Lesbar(Strings.Right(m_ObjectIds(i), 3))
                            Exit For
                        End If
                    Next
                Else
                    For i = 0 To m_ObjectIds.Length - 1
                        If i > 0 Then
                            m_FilterSQL &= "or Left(@srctable.@srcfield,14)='" & m_ObjectIds(i).Substring(0, 14) & "'"
                        Else
                            m_FilterSQL &= m_ObjectIds(i).Substring(0, 14) & "'"
                        End If
                    Next
                    m_Auswahl &= m_ObjectIds(0).Substring(0, 6) & " " & GesID2Lesbar(Strings.Right(m_ObjectIds(0), 3))
                End If
            Case FilterScope.DWGName
                m_Auswahl = "Zeichnung "
            Case FilterScope.User
                m_Auswahl = "Benutzerdefiniert"
        End Select

        Return m_FilterSQL
    End Function

    Private Sub cmdShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShow.Click

        splReport.Panel1Collapsed = False
        splReport.Panel2Collapsed = True

        If m_EnumeRepordAusgabe = EnumReportAusgabe.Normal Then
            ShowReport(cmbReports.Text)
            cmdEmail.Enabled = True
        ElseIf m_EnumeRepordAusgabe = EnumReportAusgabe.PDF Then

            If cmbReports.Text.ToString.Contains("Liegenschaftsdatenblatt_") Then
                If lbPfadauswahl.Text.ToString <> "Pfadauswahl" Then

                    Dim sStringWorkingObj As String = ""
                    Dim sStringReadyObj As String = ""
                    ' If @ids is absent, the working string stays empty and the split gives one
                    ' empty entry, so a single run happens with an empty @ids.
                    For Each key As String In m_SQLParameters.Keys
                        If key = "@ids" Then
                            sStringWorkingObj = m_SQLParameters(key)
                            sStringReadyObj = m_SQLParameters(key)
                        End If
                    Next
                    Dim arrLiegObj As String() = sStringWorkingObj.ToString().Split(",")


                    ' Example: @ids holding 'A','B' gives two runs, with 'A' and then 'B', and
                    ' ShowReport writes A_<report>.pdf and B_<report>.pdf. Remove before Add keeps
                    ' one value, since Add alone would append with a comma. The original list is
                    ' restored afterwards.
                    For Each Liegobj As String In arrLiegObj


                        m_SQLParameters.Remove("@ids")
                        m_SQLParameters.Add("@ids", Liegobj)

                        ShowReport(cmbReports.Text)

                    Next

                    m_SQLParameters.Remove("@ids")
                    m_SQLParameters.Add("@ids", sStringReadyObj)

                    MsgBox("Ausgabe der Reports erfolgreich", MsgBoxStyle.Information)
                Else


                    MsgBox("Bitte wählen Sie einen Pfad aus.", MsgBoxStyle.Information)

                End If
            Else
                ShowReport(cmbReports.Text)
                cmdEmail.Enabled = True
            End If
        End If

        ' Applied after ShowReport has set the display name from the parent caption, so the extra
        ' information wins.
        If m_ZusatzinfoForEmail <> "" Then
            Dim reportName As String = cmbReports.Text & "_" & m_ZusatzinfoForEmail
            Me.repView.LocalReport.DisplayName = reportName
        End If

    End Sub

    ''' <summary>
    ''' Looks for a template in a fixed order and uses only the first one found: .rdlc, then .rdlx
    ''' in the report folder, .dotx in Word, then .xltx and .xlsx in Excel, all named
    ''' &lt;type&gt;_&lt;name&gt;. Example: type RKV and name Flaechen try RKV_Flaechen.rdlc first.
    ''' The filter query is rebuilt on each call from the current scope.
    ''' </summary>
    Private Sub ShowReport(ByVal ReportName As String)
        Trace.WriteLog(m_Conn, CInt(SessionService.Get("UID", 0)), "RKV-View", String.Empty, "Report Show", m_ReportType & "_" & ReportName, String.Empty, True)

        m_FilterSQL = GetFilterSQL()
        tbDebug.Text = m_FilterSQL

        Dim rvSize As Size = repView.Size
        Dim rvLoc As Point = repView.Location
        Dim rvAnchor As Integer = repView.Anchor
        Dim rvDock As Integer = repView.Dock

        Dim splSize As Size = splReport.Size
        Dim splLoc As Point = splReport.Location
        Dim splAnchor As Integer = splReport.Anchor
        Dim splDock As Integer = splReport.Dock

        Me.UseWaitCursor = True

        Dim rdlcReportPath = System.IO.Path.Combine(m_ReportPath, m_ReportType & "_" & ReportName & ".rdlc")
        Dim rdlxReportPath = System.IO.Path.Combine(m_ReportPath, m_ReportType & "_" & ReportName & ".rdlx")

        Dim dotxFilePath = System.IO.Path.Combine(System.IO.Path.Combine(m_ReportPath, "Word"), m_ReportType & "_" & ReportName & ".dotx")
        Dim xltxFilePath = System.IO.Path.Combine(System.IO.Path.Combine(m_ReportPath, "Excel"), m_ReportType & "_" & ReportName & ".xltx")
        Dim xlsxFilePath = System.IO.Path.Combine(System.IO.Path.Combine(m_ReportPath, "Excel"), m_ReportType & "_" & ReportName & ".xlsx")

        Dim templatefileExtension As String = String.Empty

        If IO.File.Exists(rdlcReportPath) Then

            templatefileExtension = ".rdlc"
            Dim rdi As New ReportDataInformation(rdlcReportPath)
            If Not rdi Is Nothing Then

                Try
                    '' Zusammenbauen des Reports
                    Me.SuspendLayout()

                    '' neuen report-view erstellen, ansonsten gibt es probleme mit nachträglich eingebetteten subreports
                    splReport.Panel1.Controls.Remove(repView)
                    ' repView is a WithEvents field, as its Handles clauses require, so assigning
                    ' the new viewer moves the rendering handlers to it. The old instance is
                    ' removed from the panel before it is disposed.
                    repView.Dispose()
                    repView = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    repView = New ReportViewer()
                    '' repView aufbauen
                    splReport.Panel1.Controls.Add(repView)
                    repView.Dock = DockStyle.Fill
                    repView.BorderStyle = BorderStyle.None
                    repView.LocalReport.DataSources.Clear()

                    ' Lade den Master-Report...

                    repView.LocalReport.ReportPath = rdlcReportPath
                    repView.LocalReport.EnableExternalImages = True

                    Dim reportParameterInfoCollection As ReportParameterInfoCollection = repView.LocalReport.GetParameters()
                    Dim parameters = New List(Of ReportParameter)()
                    Dim intPramterCount As Integer = 0
                    ' Every parameter with a prompt is asked for. TORTERIOBooleanAuswahl with
                    ' valid values gets a two-button dialog built from its first two valid values;
                    ' all others get an input box whose text is used as entered. Closing the
                    ' dialog without pressing a button keeps False.
                    For Each paraminfo As ReportParameterInfo In reportParameterInfoCollection
                        If paraminfo.Prompt <> String.Empty Then
                            If paraminfo.ValidValues.Count > 0 AndAlso paraminfo.Name = "TORTERIOBooleanAuswahl" Then
                                Dim frm As New Form
                                frm.StartPosition = FormStartPosition.CenterScreen
                                frm.Text = "Auswahl...."
                                frm.Size = New Size(280, 160)
                                frm.BackColor = Color.White

                                Dim flowLayoutPanel As New FlowLayoutPanel()
                                flowLayoutPanel.Dock = DockStyle.Fill
                                flowLayoutPanel.Padding = New Padding(20, 20, 20, 20)
                                Dim btn1 As New Button
                                Dim btn2 As New Button
                                Dim lbl As New Label
                                Dim value As Boolean = False

                                lbl.Width = 240
                                lbl.Margin = New Padding(0, 0, 0, 20)
                                lbl.AutoSize = True
                                btn1.Width = 100
                                btn2.Width = 100

                                If ReportName = "Quartalsübersicht_Hoch_Mängel_Details" Then
                                    lbl.Text = "Sollen alle offene/geschlossene Mängel angezeigt werden?"
                                End If

                                btn1.Text = paraminfo.ValidValues(0).Label
                                btn2.Text = paraminfo.ValidValues(1).Label

                                AddHandler btn1.Click, Sub(sender, e)
                                                           value = paraminfo.ValidValues(0).Value
                                                           frm.Close()
                                                       End Sub
                                AddHandler btn2.Click, Sub(sender, e)
                                                           value = paraminfo.ValidValues(1).Value
                                                           frm.Close()
                                                       End Sub

                                flowLayoutPanel.Controls.Add(lbl)
                                flowLayoutPanel.Controls.Add(btn1)
                                flowLayoutPanel.Controls.Add(btn2)
                                frm.Controls.Add(flowLayoutPanel)

                                frm.ShowDialog()

                                Dim Pram As New ReportParameter(paraminfo.Name, value)
                                parameters.Add(Pram)
                            Else
                                Dim WertDesUsers As String = InputBox(paraminfo.Prompt, "Berichtparameter")
                                Dim uParam As New ReportParameter(paraminfo.Name, WertDesUsers)
                                parameters.Add(uParam)
                            End If
                        End If
                        ' Counts the logo parameters; a count of two means both LogoLeft and
                        ' LogoRight are declared, and only then are logo files supplied.
                        If paraminfo.Name.ToLower = "logoleft" OrElse paraminfo.Name.ToLower = "logoright" Then
                            intPramterCount += 1
                        End If
                    Next

                    If intPramterCount = 2 Then
                        AddLogoParams(parameters)
                    End If

                    Dim rpLiegenschaftsname As New ReportParameter("Liegenschaftsname", m_Liegname)
                    Dim rpAuswahl As New ReportParameter("Auswahl", m_Auswahl)
                    Dim rpUsername As New ReportParameter("Username", m_Username)

                    ' SetParameters runs only when the report declares at least three parameters.
                    ' In that case Liegenschaftsname, Auswahl and Username are sent along with the
                    ' prompted, logo and caller parameters.
                    If reportParameterInfoCollection.Count >= 3 Then

                        parameters.Add(rpLiegenschaftsname)
                        parameters.Add(rpAuswahl)
                        parameters.Add(rpUsername)
                        For Each param As ReportParameter In m_ReportParameters
                            ' The values are copied into a new string array, giving a fresh
                            ' parameter object with the same name and values.
                            Dim values(param.Values.Count - 1) As String
                            param.Values.CopyTo(values, 0)
                            parameters.Add(New Microsoft.Reporting.WinForms.ReportParameter(param.Name, values))
                        Next

                        repView.LocalReport.SetParameters(parameters)
                    End If

                    ' ...und dessen Subreports im Subdirectory "Subreports" suchen...
                    Dim reportName_ As String = Path.GetFileNameWithoutExtension(repView.LocalReport.ReportPath)
                    ' Subreport files are named SUB_<master file name without extension>_*, for
                    ' example SUB_RKV_Flaechen_Detail. Each is registered under its own file name
                    ' without extension.
                    Dim subreportFiles As String() = Directory.GetFiles(m_ReportPath, "SUB_" & reportName_ & "_*")

                    ' ...und deren Definitionen in den Master-Report laden
                    For Each subreportFilePath As String In subreportFiles
                        Using input = New FileStream(subreportFilePath, FileMode.Open, FileAccess.Read)
                            repView.LocalReport.LoadSubreportDefinition(Path.GetFileNameWithoutExtension(subreportFilePath), input)
                        End Using
                    Next

                    ' Einbetten der Subreports
                    ' vgl.: http://blogs.msdn.com/b/ssrs/archive/2011/06/02/embedding-the-report-viewer-control-with-sub-reporting-scenarios.aspx
                    AddHandler repView.LocalReport.SubreportProcessing, AddressOf OnProcessSubReport

                    ' Zusatzdatenquellen hinzufügen
                    ' Bereitstellung der benötigten SQL-Views durch installer, siehe FMObjektInfo.sql
                    Dim daReport As SqlDataAdapter = New SqlDataAdapter()
                    ' The SqlDataAdapter takes this command as its SelectCommand, so m_Conn must
                    ' be a SqlConnection. The timeout of 390 seconds applies to every dataset
                    ' query.
                    Dim cmd As IDbCommand = m_Conn.CreateCommand
                    cmd.CommandTimeout = 390
                    Dim adReport As DbDataAdapter = daReport
                    daReport.SelectCommand = cmd
                    ' Each dataset in the RDLC gets one table: a preset one from DataSources,
                    ' otherwise the result of its substituted query, otherwise an empty table when
                    ' the query is empty.
                    For Each dspnname As ReportDataSet In rdi.DataSources

                        Dim ds As New DataTable

                        If DataSources.Keys.Contains(dspnname.DataSetName) Then
                            ds = DataSources(dspnname.DataSetName)
                        Else

                            If dspnname.Query <> String.Empty Then
                                cmd.CommandText = dspnname.Query

                                ' Order matters: @rkvids inserts m_FilterSQL with its
                                ' placeholders, and the @srctable and @srcfield replacements
                                ' further down resolve them.
                                cmd.CommandText = cmd.CommandText.Replace("@rkvids", m_FilterSQL)

                                cmd.CommandText = cmd.CommandText.Replace("@ogroup", m_OGroup)


                                '84861:Topix Report - Optimierung Verteilerliste SQL / #74406
                                If Not m_ObjectIds Is Nothing AndAlso m_ObjectIds.Length > 0 Then
                                    ' objlist starts once with <liegid>-000 and then adds every
                                    ' 10-character prefix. Trimming the trailing quote and comma
                                    ' and adding a leading quote gives a fully quoted list, for
                                    ' example '123456-000','1234567890','1234560002'.
                                    Dim objlist As String = ""
                                    For Each o As String In m_ObjectIds
                                        If objlist = String.Empty Then
                                            objlist += o.Substring(0, 6) & "-000','"
                                        End If
                                        objlist += o.Substring(0, 10) & "','"
                                    Next
                                    objlist = "'" & objlist.TrimEnd("'").TrimEnd(",")

                                    ' Replacement works on plain substrings, so longer names go
                                    ' first: @objids_filter before @objids, and @objids before
                                    ' @objid. Otherwise @objid would consume the start of the
                                    ' longer tokens.
                                    cmd.CommandText = cmd.CommandText.Replace("@objids_filter", IIf(m_CurrentObjectScope = "Alle", objlist, "'" + m_CurrentObjectScope + "'"))
                                    cmd.CommandText = cmd.CommandText.Replace("@objids", objlist)

                                    cmd.CommandText = cmd.CommandText.Replace("@objid", "'" & m_ObjectIds(0).Substring(0, 10) & "'")
                                    cmd.CommandText = cmd.CommandText.Replace("@liegid", "'" & m_ObjectIds(0).Substring(0, 6) & "'")
                                    If ReportName = "Benchmark" OrElse ReportName.ToString().Contains("Managementbericht") Then
                                        cmd.CommandText = cmd.CommandText.Replace("@year", "'" & cmbJahr.Value & "'")
                                    End If
                                End If
                                ' Caller placeholders are replaced after the built-in ones. When
                                ' IDs exist, @liegid is already gone before a caller key @lieg
                                ' applies, and a caller value may still contain @srctable or
                                ' @srcfield for the next step.
                                For Each key As String In m_SQLParameters.Keys
                                    cmd.CommandText = cmd.CommandText.Replace(key, m_SQLParameters(key))
                                Next
                                cmd.CommandText = cmd.CommandText.Replace("@srctable", m_SourceFilterTable)
                                cmd.CommandText = cmd.CommandText.Replace("@srcfield", m_SourceFilterField)

                                cmd.CommandText = cmd.CommandText.Replace("@startyear", 1980)
                                cmd.CommandText = cmd.CommandText.Replace("@endyear", 2025)

                                cmd.CommandText = cmd.CommandText.Replace("@datefrom", "'" & FMCommon.ToX14Date(dtpDateFrom.Value) & "'")

                                cmd.CommandText = cmd.CommandText.Replace("@dateto", "'" & FMCommon.ToX14Date(dtpDateTo.Value) & "'")


                                ' Each dataset's finished SQL overwrites ReportSQL_Debug.sql in
                                ' the app data folder, so after a run the file holds the last
                                ' dataset's query. The same text is also logged through
                                ' Trace.WriteLog.
                                Dim strFilename As String = Path.Combine(PlugInManager.AppDataPath, "ReportSQL_Debug.sql")
                                If (File.Exists(strFilename)) Then
                                    File.Delete(strFilename)
                                End If
                                File.WriteAllText(strFilename, cmd.CommandText)

                                Trace.WriteLog(m_Conn, CInt(SessionService.Get("UID", 0)), "RKV-View", String.Empty, "Report Show Ex", m_ReportType & "_" & ReportName, cmd.CommandText, True)

                                ' A DbDataAdapter opens and closes a closed connection itself. An
                                ' exception here aborts the whole report through the outer Catch.
                                adReport.Fill(ds)
                            End If
                        End If


                        If Not ds Is Nothing Then
                            ' Handlers may swap in another table through UpdatedData.
                            ' AcceptChanges then clears row states before the table is bound under
                            ' the dataset name.
                            If Not UpdateReportDataSetEventEvent Is Nothing Then

                                Dim e As New UpdateReportDataSetEventArgs(m_ds, ds, dspnname.DataSetName, ReportName, templatefileExtension, rdlcReportPath)
                                RaiseEvent UpdateReportDataSetEvent(Me, e)

                                If Not e.UpdatedData Is Nothing Then
                                    ds = e.UpdatedData
                                End If
                            End If
                            ds.AcceptChanges()

                            repView.LocalReport.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource(dspnname.DataSetName, ds))
                        End If
                    Next
                    RaiseEvent SetCustomPrintSettings(repView, EventArgs.Empty)

                    repView.RefreshReport()


                    ' Speichern des Berichts als PDF, wenn gewünscht vom Anwender

                    If Me.m_EnumeRepordAusgabe = EnumReportAusgabe.PDF Then

                        ' The label text doubles as the chosen folder; its initial text
                        ' Pfadauswahl means no folder has been picked.
                        If lbPfadauswahl.Text <> "Pfadauswahl" Then
                            Try
                                LogHandler.LogDebug(GetType(ucReports), "Info Vor dem Erstellen des Reportfiles")

                                Dim bytes As Byte() = Nothing
                                Dim mimeType As String = Nothing
                                Dim encoding As String = Nothing
                                Dim fileNameExtension As String = Nothing
                                Dim streams As String() = Nothing
                                Dim warnings As Warning() = Nothing
                                LogHandler.LogDebug(GetType(ucReports), "vorm Rendern")
                                bytes = repView.LocalReport.Render("pdf", Nothing, mimeType, encoding, fileNameExtension, streams, warnings)

                                LogHandler.LogDebug(GetType(ucReports), "nach dem Rendern")

                                ' The file name uses @ids without quotes, so in the per-ID loop
                                ' each file gets its own ID, for example
                                ' <folder>\123456_<report>.pdf. Without @ids the value is Nothing,
                                ' and the outer Catch reports the error.
                                Dim strObjid As String = m_SQLParameters("@ids")

                                Dim FileToSave As String = lbPfadauswahl.Text & "\" & strObjid.ToString.Replace("'", "") & "_" & cmbReports.Text & ".pdf"
                                Try
                                    LogHandler.LogDebug(GetType(ucReports), "vorm Filestream")

                                    Dim fs As New FileStream(FileToSave, FileMode.Create)

                                    LogHandler.LogDebug(GetType(ucReports), "vorm Filestream1")
                                    fs.Write(bytes, 0, bytes.Length)

                                    LogHandler.LogDebug(GetType(ucReports), "vorm Filestream2")
                                    fs.Close()
                                    LogHandler.LogDebug(GetType(ucReports), "Filestream close")


                                    LogHandler.LogDebug(GetType(ucReports), "Bericht speichern: File erstellt(" & FileToSave & ")")
                                Catch ex As Exception
                                    LogHandler.LogDebug(GetType(ucReports), "Fehler beim Speichern des Berichts" & vbNewLine & "Pfadname mit File: " & FileToSave & " Fehlermeldung:" & ex.Message)
                                    MsgBox("Fehler beim Erstellen/Speichern des Berichtes" & ex.Message)
                                End Try
                            Catch ex As Exception
                                LogHandler.LogDebug(GetType(ucReports), "Fehler ", ex)

                                MsgBox("Fehler beim Erstellen des PDF " & ex.Message, MsgBoxStyle.Information)
                                If ex.InnerException IsNot Nothing Then MsgBox("Inner" & ex.InnerException.ToString)
                            End Try
                        End If

                    End If


                Catch ex As Exception
                    LogHandler.ShowError(GetType(ucReports), "Beim Erstellen des Berichts ist ein Fehler aufgetreten!" & vbNewLine & ex.Message, ex)
                    MsgBox(ex.ToString)

                Finally
                    ' Closes the connection whether or not the report succeeded; ResumeLayout
                    ' pairs with the SuspendLayout above.
                    m_Conn.Close()

                    'Zusammenbauen des Reports abgeschlossen
                    Me.ResumeLayout()
                End Try
            Else
                MsgBox("Beim Erstellen des Berichts ist ein Fehler aufgetreten!" & vbNewLine & "Berichtsinformationen konnten nicht geladen werden!", MsgBoxStyle.Exclamation, "Bericht...")
            End If
        ElseIf IO.File.Exists(rdlxReportPath) Then
            ' The rdlx file is VB source text, read with the system default encoding.
            ' CompileEngine compiles it and starts RunReport with one NameValueCollection
            ' argument, and the script does its own data access through the DS object.
            Dim rdlxText = IO.File.ReadAllText(rdlxReportPath, System.Text.Encoding.Default)
            templatefileExtension = ".rdlx"

            Dim objids As String = ""
            For Each obj As String In m_ObjectIds
                objids += obj.Substring(0, 10) & "','"
            Next
            objids = "'" & objids.TrimEnd("'").TrimEnd(",")

            ' Unlike the RDLC path, the placeholders are resolved here, so scripts receive a
            ' finished filter query. The two variants lower-case the query and swap one gewerk_id
            ' value for another.
            Dim filtersql As String = m_FilterSQL.Replace("@srctable", m_SourceFilterTable)
            filtersql = filtersql.Replace("@srcfield", m_SourceFilterField)

            Dim sqlparams As New System.Collections.Specialized.NameValueCollection
            sqlparams.Add("@rkvids_fenster", filtersql.ToLower.Replace("gewerk_id=49", "gewerk_id=46"))
            sqlparams.Add("@rkvids_tuer", filtersql.ToLower.Replace("gewerk_id=49", "gewerk_id=47"))
            sqlparams.Add("@rkvids", filtersql)
            sqlparams.Add("@ogroup", m_OGroup)

            sqlparams.Add("@objids", objids)

            sqlparams.Add("@objid", m_ObjectIds(0).Substring(0, 10))
            sqlparams.Add("@liegid", m_ObjectIds(0).Substring(0, 6))

            sqlparams.Add("@userid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

            '' -- ehemalige mürbe Lösung - wird derzeit nur für die aktuellen reports cad_planänderungen und periodenauswertung verwendet
            '' -- die beiden reports verwenden die neuen Datumsauswahl-felder, die restlichen reports laufen noch über den Alten Button für die auswahl
            '' -- des Datumsbereichs
            If ReportName.ToLower = "cad_planänderungen" OrElse ReportName.ToLower Like "kosten_*" OrElse ReportName.ToLower = "periodenauswertung" Then
                ' These named reports get ToX8Date values, while all other reports get ToX14Date
                ' values for the same picker dates.
                sqlparams.Add("@datefrom", FMCommon.ToX8Date(dtpDateFrom.Value))
                sqlparams.Add("@dateto", FMCommon.ToX8Date(dtpDateTo.Value))

                If ReportName.ToLower = "kosten_konto" OrElse ReportName.ToLower = "kosten_kostenstelle" OrElse ReportName.ToLower = "kosten_kostentraeger" Then

                    If cmdBezugsdatum.Items.Count > 0 Then
                        If cmdBezugsdatum.SelectedValue <> "" Then
                            sqlparams.Add("@bezugsdatum", cmdBezugsdatum.SelectedValue)
                        End If
                    End If
                End If
            Else
                sqlparams.Add("@datefrom", FMCommon.ToX14Date(dtpDateFrom.Value))
                sqlparams.Add("@dateto", FMCommon.ToX14Date(dtpDateTo.Value))
            End If

            sqlparams.Add("@template_path", IO.Path.Combine(TORTERIO.PlugInLib.PlugInManager.AppDataTemplatePath, "Templates"))

            ' Caller pairs are added last. A key that is already present, such as @ogroup, gains a
            ' second value, and NameValueCollection returns both joined by a comma.
            For Each key As String In m_SQLParameters.Keys
                sqlparams.Add(key, m_SQLParameters(key))
            Next

            Try
                Dim Engine As CompileEngine = New CompileEngine(rdlxText, LanguageType.VisualBasic, "RunReport", True, True)
                Engine.UserObjects.Add("DS", New DynmicReportDataSource(m_Conn))
                Engine.UserObjects.Add("ISHDS", m_ds)
                Engine.UserObjects.Add("ExportExcel", New ExportExcel)

                ' Caller objects are added after the three built-in names.
                For Each key As String In m_UserObjects.Keys
                    Engine.UserObjects.Add(key, m_UserObjects.Item(key))
                Next
                ' Script exceptions, including compile errors, only show a message box.
                Engine.RunInstance("RunReport", New Object() {sqlparams})
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        ElseIf IO.File.Exists(dotxFilePath) Then
            '' <<<<<<<<<<<< .dotx >>>>>>>>>>>>
            Try
                ' Word and Excel templates are not processed here. The event carries no table and
                ' the template path, and the handler builds the document; without a handler
                ' nothing happens.
                templatefileExtension = ".dotx"
                If Not UpdateReportDataSetEventEvent Is Nothing Then
                    Dim ds As DataTable = Nothing
                    Dim e As New UpdateReportDataSetEventArgs(m_ds, ds, "", ReportName, templatefileExtension, dotxFilePath)
                    RaiseEvent UpdateReportDataSetEvent(Me, e)

                    If Not e.UpdatedData Is Nothing Then
                        ds = e.UpdatedData
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        ElseIf IO.File.Exists(xltxFilePath) Then
            '' <<<<<<<<<<<< .xltx >>>>>>>>>>>>
            Try
                templatefileExtension = ".xltx"
                If Not UpdateReportDataSetEventEvent Is Nothing Then
                    Dim ds As DataTable = Nothing
                    Dim e As New UpdateReportDataSetEventArgs(m_ds, ds, "", ReportName, templatefileExtension, xltxFilePath)
                    RaiseEvent UpdateReportDataSetEvent(Me, e)

                    If Not e.UpdatedData Is Nothing Then
                        ds = e.UpdatedData
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        ElseIf IO.File.Exists(xlsxFilePath) Then
            '' <<<<<<<<<<<< .xlsx >>>>>>>>>>>>
            Try
                templatefileExtension = ".xlsx"
                If Not UpdateReportDataSetEventEvent Is Nothing Then
                    Dim ds As DataTable = Nothing
                    Dim e As New UpdateReportDataSetEventArgs(m_ds, ds, "", ReportName, templatefileExtension, xlsxFilePath)
                    RaiseEvent UpdateReportDataSetEvent(Me, e)

                    If Not e.UpdatedData Is Nothing Then
                        ds = e.UpdatedData
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        Else
            MsgBox("Berichtsdatei wurde nicht gefunden!", MsgBoxStyle.Exclamation, "Berichte...")

        End If
        If m_debug Then
            tbDebug.Visible = True
        End If

        Me.UseWaitCursor = False
        ' The viewer takes the host window caption as its display name, unless the window is
        ' titled Berichte in any case.
        If Not Me.ParentForm Is Nothing AndAlso Me.ParentForm?.Text?.ToLower <> "berichte" Then
            Me.repView.LocalReport.DisplayName = Me.ParentForm.Text
        End If

        Me.UpdateCaption()
    End Sub

    ''' <summary>
    ''' Feeds subreports from the master's data sources. Each name a subreport asks for gets the
    ''' master source with the same name, compared without case, added under the requested name.
    ''' Names with no match are left to ProcessSubReport handlers, which run afterwards.
    ''' </summary>
    Private Sub OnProcessSubReport(sender As Object, e As SubreportProcessingEventArgs)
        For Each dsName As String In e.DataSourceNames


            Dim ds As IEnumerable(Of Microsoft.Reporting.WinForms.ReportDataSource) = From ds_ In repView.LocalReport.DataSources Select ds_ Where ds_.Name.ToLower = dsName.ToLower
            If ds IsNot Nothing AndAlso ds.Count > 0 Then
                e.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource(dsName, ds(0).Value))
            End If

        Next

        RaiseEvent ProcessSubReport(sender, e)
    End Sub

    ''' <summary>
    ''' Builds the caption from the scope and m_Updated. For Objekt or Geschoss with a single
    ''' object, the prefix text is replaced by the combo text cut to 10 characters; with Alle it
    ''' reads Objekt (Alle). In the invalidated caption, every dash of the resource text becomes the
    ''' shown data between dashes. DWGName and User keep the last shown text. An exception disables
    ''' the control with a fixed caption, and a later successful call re-enables it.
    ''' </summary>
    Friend Sub UpdateCaption()
        Try

            If m_CurrentFilterScope = FilterScope.Selektion Then
                m_ShownData = "Selektierte Objekte"
            ElseIf m_CurrentFilterScope = FilterScope.Objekt Then
                m_ShownData = "Objekt ("
                If Me.cmbObjekt.Text = "Alle" Then
                    m_ShownData &= "Alle)"
                Else
                    m_ShownData = cmbObjekt.Text
                    If Len(cmbObjekt.Text) >= 10 Then m_ShownData = cmbObjekt.Text.Substring(0, 10)
                End If
            ElseIf m_CurrentFilterScope = FilterScope.Liegenschaft Then
                m_ShownData = "Liegenschaft (" & m_ObjectIds(0).Substring(0, 6) & ")"
            ElseIf m_CurrentFilterScope = FilterScope.Geschoss Then
                m_ShownData = "Geschoss ("
                If Me.cmbObjekt.Text = "Alle" Then
                    m_ShownData &= "Alle)"
                Else
                    m_ShownData = cmbObjekt.Text
                    If Len(cmbObjekt.Text) >= 10 Then m_ShownData = cmbObjekt.Text.Substring(0, 10)
                End If
            End If
            If m_Updated Then
                If m_ShownData <> String.Empty Then
                    Me.Text = My.Resources.CaptionNormal & " - " & m_ShownData
                Else
                    Me.Text = My.Resources.CaptionNormal
                End If
            Else
                If m_ShownData <> String.Empty Then
                    Me.Text = My.Resources.CaptionInvalidated.Replace("-", " - " & m_ShownData & " - ")
                Else
                    Me.Text = My.Resources.CaptionInvalidated
                End If
            End If
            If Not Me.Enabled Then
                Me.Enabled = True
            End If

        Catch ex As Exception
            Me.Text = "Berichte - Mit diesem Plan ist leider keine Auswertung möglich"
            Me.Enabled = False
        End Try
    End Sub

    Private Sub AddLogoParams(ByRef Params As List(Of Microsoft.Reporting.WinForms.ReportParameter))
        Try
            Dim logosPath = System.IO.Path.Combine(Me.m_ReportPath, "Logos")
            System.Diagnostics.Debug.Print("ReportPath: " & logosPath)
            If System.IO.Directory.Exists(logosPath) Then
                Dim logos = System.IO.Directory.GetFiles(logosPath)

                For Each logoFile In logos
                    Dim logoFileName = System.IO.Path.GetFileName(logoFile)
                    System.Diagnostics.Debug.Print("ReportLogoFileName: " & logoFile)
                    If logoFileName.ToLower Like "logoleft.*" Then
                        Params.Add(New Microsoft.Reporting.WinForms.ReportParameter("LogoLeft", "file:///" & logoFile))
                        System.Diagnostics.Debug.Print("ReportLogoLeft: file:///" & logoFile)
                    ElseIf logoFileName.ToLower Like "logoright.*" Then
                        Params.Add(New Microsoft.Reporting.WinForms.ReportParameter("LogoRight", "file:///" & logoFile))
                        System.Diagnostics.Debug.Print("ReportLogoRight: file:///" & logoFile)
                    End If
                Next
            End If


        Catch ex As Exception

        End Try
    End Sub


    Private Sub chkAlwaysOnTop_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAlwaysOnTop.CheckedChanged
        ' Takes effect only when the control sits inside a form.
        If Not Me.ParentForm Is Nothing Then Me.ParentForm.TopMost = chkAlwaysOnTop.Checked
    End Sub

    Private Sub cmdArrangeWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdArrangeWindows.Click
        RaiseEvent ArrangeReportWindows(Me, New EventArgs)
    End Sub

    Private Sub cmdMinimizeWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMinimizeWindows.Click
        RaiseEvent MinimizeReportWindows(sender, New EventArgs)
    End Sub

    Private Sub cmdRestoreWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRestoreWindows.Click
        RaiseEvent RestoreReportWindows(sender, New EventArgs)
    End Sub

    Private Sub mnuReports_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReports.SelectedIndexChanged
        m_CurrentReportName = mnuReports.SelectedItem
        RaiseEvent ReportNameChangedEvent(sender, Nothing)
    End Sub

    Private Sub mnuChooseSelection_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles mnuChooseSelection.DropDownItemClicked
        ' Checks only the clicked scope item, by comparing names. Unlike the radio handlers, this
        ' sets the scope even when it is User.
        mnuFilterSel.Checked = mnuFilterSel.Name = e.ClickedItem.Name
        mnuFilterLieg.Checked = mnuFilterLieg.Name = e.ClickedItem.Name
        mnuFilterObj.Checked = mnuFilterObj.Name = e.ClickedItem.Name
        mnuFilterGes.Checked = mnuFilterGes.Name = e.ClickedItem.Name
        Select Case e.ClickedItem.Name
            Case mnuFilterSel.Name
                m_CurrentFilterScope = FilterScope.Selektion
            Case mnuFilterLieg.Name
                m_CurrentFilterScope = FilterScope.Liegenschaft
            Case mnuFilterObj.Name
                m_CurrentFilterScope = FilterScope.Objekt
            Case mnuFilterGes.Name
                m_CurrentFilterScope = FilterScope.Geschoss
        End Select
    End Sub

    Private Sub mnuObject_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuObject.SelectedIndexChanged
        m_CurrentObjectScope = mnuObject.SelectedItem
    End Sub

    Private Sub mnuShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShow.Click
        ' Uses the menu list item as the report name, so menu style skips cmdShow_Click with its
        ' PDF loop and display-name suffix.
        ShowReport(mnuReports.SelectedItem)
    End Sub


    Private Sub mnuRefrshReportData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefrshReportData.Click
        InitValues()
    End Sub

    Private Sub mnuArrangeReportWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArrangeReportWindows.Click
        RaiseEvent ArrangeReportWindows(Me, New EventArgs)
    End Sub

    Private Sub mnuMinimizeWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMinimizeWindows.Click
        RaiseEvent MinimizeReportWindows(sender, New EventArgs)
    End Sub

    Private Sub mnuRestoreWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRestoreWindows.Click
        RaiseEvent RestoreReportWindows(sender, New EventArgs)
    End Sub

    ''' <summary>
    ''' Runs on both check and uncheck; a User scope set by the report is never overwritten by the
    ''' radio buttons.
    ''' </summary>
    Private Sub rbSelektObj_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSelektObj.CheckedChanged
        If m_CurrentFilterScope <> FilterScope.User Then m_CurrentFilterScope = FilterScope.Selektion
    End Sub

    Private Sub rbLieg_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbLieg.CheckedChanged
        If m_CurrentFilterScope <> FilterScope.User Then m_CurrentFilterScope = FilterScope.Liegenschaft
    End Sub

    Private Sub rbObj_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbObj.CheckedChanged
        If m_CurrentFilterScope <> FilterScope.User Then m_CurrentFilterScope = FilterScope.Objekt
    End Sub

    Private Sub rbGeschoss_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbGeschoss.CheckedChanged
        If m_CurrentFilterScope <> FilterScope.User Then m_CurrentFilterScope = FilterScope.Geschoss
    End Sub

    Private Sub cmdRefreshData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefreshData.Click
        InitValues()
    End Sub

    ''' <summary>
    ''' Turns a three-character floor code into a label by string comparison. 100 gives EG; greater
    ''' codes give their last two digits as an upper floor, and smaller codes give 100 minus those
    ''' digits as a basement. Example: 102 gives 2. OG and 098 gives 2. UG.
    ''' </summary>
    Private Function GesID2Lesbar(ByVal GesID As String) As String
        If GesID = "100" Then
            Return "EG"
        ElseIf GesID > "100" Then
            Return Val(Strings.Right(GesID, 2)) & ". OG"
        ElseIf GesID < "100" Then
            Return 100 - Val(Strings.Right(GesID, 2)) & ". UG"
        End If
        Return "**ND**"
    End Function

    Private Sub FReports_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' PerformClick does nothing on a disabled button, so the button is enabled for the call and
    ''' its state is restored afterwards. This gives callers the full cmdShow_Click path.
    ''' </summary>
    Public Sub RunReport()
        Dim cmdShowEnabled As Boolean = cmdShow.Enabled
        cmdShow.Enabled = True
        cmdShow.PerformClick()
        cmdShow.Enabled = cmdShowEnabled

    End Sub

    ''' <summary>
    ''' While the viewer renders, waits and pumps messages every 100 ms, then opens the print
    ''' dialog. RenderingBegin sets m_Rendering and an error-free RenderingComplete clears it.
    ''' Exceptions are swallowed.
    ''' </summary>
    Public Sub PrintReport()
        Try
            While m_Rendering
                Application.DoEvents()
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            End While

            Me.repView.PrintDialog()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the rebuild details for the Liegenschaft prefix of entry 0; failures are ignored.
    ''' </summary>
    Private Sub lnkUmbauInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkUmbauInfo.LinkClicked
        Try
            Dim ReportForm As New FReportUmbauDetail(m_Conn, m_ObjectIds(0).Substring(0, 6))
            ReportForm.ShowDialog()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Renders the viewer's current report to PDF and saves it in the temp folder under the display
    ''' name, or under the combo text when that is empty. Invalid file name characters become
    ''' underscores, so A/B becomes A_B.pdf. With the PM route the bytes go to PMClient in Base64;
    ''' otherwise recipients are gathered and a mail client opens with the file attached.
    ''' </summary>
    Private Sub cmdEmail_Click(sender As Object, e As EventArgs) Handles cmdEmail.Click
        Try
            LogHandler.LogInfo(GetType(ucReports), "Begin Speichern Dokumente")
            Dim Report = repView.LocalReport
            Dim bytes As Byte() = Nothing
            Dim mimeType As String = ""
            Dim encoding As String = ""
            Dim fileNameExtension As String = ""
            Dim streams As String() = Nothing
            Dim warnings As Warning() = Nothing
            bytes = Report.Render("pdf", "", mimeType, encoding, fileNameExtension, streams, warnings)

            Dim ReportName As String = cmbReports.Text
            If Me.repView.LocalReport.DisplayName <> String.Empty Then ReportName = Me.repView.LocalReport.DisplayName
            For Each c As Char In System.IO.Path.GetInvalidFileNameChars
                ReportName = ReportName.Replace(c, "_")
            Next


            Dim FileName As String = System.IO.Path.GetTempPath & ReportName & ".pdf"
            Try
                Dim fs As New IO.FileStream(FileName, FileMode.Create)
                fs.Write(bytes, 0, bytes.Length)
                fs.Close()

                LogHandler.LogInfo(GetType(ucReports), "Email senden: File erstellt(" & FileName & ")")
            Catch ex As Exception
                LogHandler.LogInfo(GetType(ucReports), "Fehler beim Speichern des Berichts" & vbNewLine & "Pfadname mit File: " & FileName & " Fehlermeldung:" & ex.Message)
                MsgBox("Fehler beim Erstellen/Speichern des Berichtes" & ex.Message)
            End Try


            If m_ReportEmailSenden = "PM" Then
                ' This branch uses the in-memory bytes, so it runs even when saving the temp file
                ' failed.
                PMClient.CreateEventAbortExsisting(m_ds, "Reports", "SendReportAsEmail", "Reports", New SendReportEmailParams(Convert.ToBase64String(bytes), ReportName & ".pdf", "test@bla.com"), 1)
            Else
                Dim Recipients As New List(Of String)
                Dim Subject As String = "RKV-View Berichtsübermittlung"
                ' Only these two reports look up recipients, using the @lieg value from
                ' m_SQLParameters. Rows with a null or empty email column are skipped.
                If cmbReports.Text = "Brandschutzbuch - Alle Mängel" OrElse cmbReports.Text = "Brandschutzbuch - Offene Mängel" Then
                    '' -----------------------------------------------------------
                    '' Ermitteln der Empfänger der Email
                    '' -----------------------------------------------------------
                    Dim liegid As String = ""
                    For Each key As String In m_SQLParameters.Keys
                        If key = "@lieg" Then
                            liegid = m_SQLParameters(key)
                        End If
                    Next
                    LogHandler.LogInfo(GetType(ucReports), "Email senden: an LiegID=" & liegid)

                    Dim dr As DataTable = FMObjektLayer.GetAlleObjektverantwortlichen(m_ds, liegid)
                    For Each row As DataRow In dr.Rows
                        If Not IsDBNull(row("email")) AndAlso row("email").ToString() <> String.Empty Then
                            Recipients.Add(row("email").ToString())
                            LogHandler.LogInfo(GetType(ucReports), "Email senden: Personen hinzugefügt:" & row("email"))
                        End If
                    Next
                End If

                ' For this customer setting, the first value of every report parameter named
                ' emailan, in any case, is concatenated into one extra recipient.
                If PropertyService.Get(Of String)("RKVView.Costumer", "") = "IMS" Then
                    Dim retourEmail As String = ""
                    For Each rp_param In m_ReportParameters
                        If (rp_param.Name.ToString().ToLower() = "emailan") Then retourEmail += rp_param.Values(0)
                    Next

                    If retourEmail <> String.Empty Then
                        Recipients.Add(retourEmail)
                        LogHandler.LogInfo(GetType(ucReports), "Email senden: Personen hinzugefügt:" & retourEmail)
                    End If

                End If


                ' Mail is prepared only when the temp file exists. EnumEmailSenden.Outlook builds
                ' a message through COM with recipients joined by semicolons, and Mapi adds
                ' recipients and the attachment to the MAPI helper and shows its popup.
                If IO.File.Exists(FileName) Then
                    If m_EnumEmail = EnumEmailSenden.Outlook Then

                        Dim obj = CreateObject("Outlook.Application")
                        Dim m = obj.CreateItem(0)
                        With m
                            Dim Body As String = "    "
                            .Subject = Subject
                            Dim sEmpfaenger As String = ""
                            For Each empfaenger In Recipients
                                sEmpfaenger += empfaenger & ";"
                            Next
                            .To = sEmpfaenger
                            .Body = ""
                            .Attachments.Add(FileName)
                            .Display(False)
                        End With
                    ElseIf m_EnumEmail = EnumEmailSenden.Mapi Then
                        Dim SendMail As New TORTERIO.BLL.SendEmailTo.MAPI
                        If Recipients.Count > 0 Then
                            For Each add As String In Recipients
                                SendMail.AddRecipientTo(add)
                            Next
                        End If
                        LogHandler.LogInfo(GetType(ucReports), "Email senden: vor Add Anhang")
                        SendMail.AddAttachment(FileName)
                        LogHandler.LogInfo(GetType(ucReports), "Email senden: nach Add Anhang/bzw. vor senden")
                        SendMail.SendMailPopup(Subject, "")
                        LogHandler.LogInfo(GetType(ucReports), "Email senden: nach senden")
                    End If

                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucReports), " " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' The chosen folder is kept only as the label text, which ShowReport and cmdShow_Click read as
    ''' the export folder.
    ''' </summary>
    Private Sub cmdFolderAuswahl_Click(sender As Object, e As EventArgs) Handles cmdFolderAuswahl.Click
        Try
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then

                lbPfadauswahl.Text = FolderBrowserDialog1.SelectedPath

            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucReports), "Fehler bei der Folderauswahl " & ex.Message, ex)
        End Try

    End Sub

    Public Sub AddAttachmentToReportEmail(ByVal EmailRowID As Integer, ByVal docName As String, ByVal docPath As String)

    End Sub

    ''' <summary>
    ''' Builds only the designer layout and loads no IDs, connection or report list; calling
    ''' InitValues on such an instance shows the no-objects message.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Passed to rdlx scripts as ExportExcel so they can write a DataSet into an Excel template.
    ''' The shorter overloads default PreserveRowsBelowData and formatDataTableValuesForUniverse to
    ''' True. The full overload copies the arguments into ExcelReportConfig, calls Excel.WriteExcel
    ''' and returns the config's OutPutPath.
    ''' </summary>
    Public Class ExportExcel
        Public Function CreateExcelReport(data As System.Data.DataSet,
                                          reportName As String,
                                          templatePath As String,
                                          writeHeaders As Boolean,
                                          duplicateColumn As Boolean,
                                          datastartcell As String,
                                          datatablecolumncheckstartcell As String) As String
            Return CreateExcelReport(data, reportName, templatePath, writeHeaders, duplicateColumn, datastartcell, datatablecolumncheckstartcell, True)
        End Function

        Public Function CreateExcelReport(data As System.Data.DataSet,
                                          reportName As String,
                                          templatePath As String,
                                          writeHeaders As Boolean,
                                          duplicateColumn As Boolean,
                                          datastartcell As String,
                                          datatablecolumncheckstartcell As String,
                                          PreserveRowsBelowData As Boolean) As String
            Return CreateExcelReport(data, reportName, templatePath, writeHeaders, duplicateColumn, datastartcell, datatablecolumncheckstartcell, PreserveRowsBelowData, True)
        End Function

        Public Function CreateExcelReport(data As System.Data.DataSet,
                                          reportName As String,
                                          templatePath As String,
                                          writeHeaders As Boolean,
                                          duplicateColumn As Boolean,
                                          datastartcell As String,
                                          datatablecolumncheckstartcell As String,
                                          PreserveRowsBelowData As Boolean,
                                          formatDataTableValuesForUniverse As Boolean) As String
            Dim conf As New ExcelReportConfig(reportName)
            conf.TemplatePath = templatePath
            conf.WriteHeaders = writeHeaders
            conf.DataStartCell = datastartcell
            conf.DataTableColumnCheckStartCell = datatablecolumncheckstartcell
            conf.PreserveRowsBelowData = PreserveRowsBelowData
            conf.FormatDataTableValuesForUniverse = formatDataTableValuesForUniverse
            Excel.WriteExcel(Nothing, data, conf, duplicateColumn)
            If datastartcell <> "" Then conf.DataStartCell = datastartcell
            If datatablecolumncheckstartcell <> "" Then conf.DataTableColumnCheckStartCell = datatablecolumncheckstartcell
            Return conf.OutPutPath
        End Function
    End Class

    Private Sub repView_RenderingBegin(sender As Object, e As CancelEventArgs) Handles repView.RenderingBegin
        ' Together with RenderingComplete, this flag lets PrintReport wait until the viewer has
        ' finished rendering.
        m_Rendering = True
    End Sub

    Private m_Rendering As Boolean = False

    Private Sub repView_RenderingComplete(sender As Object, e As RenderingCompleteEventArgs) Handles repView.RenderingComplete
        ' Only a render that completes without an exception clears the flag.
        If e.Exception Is Nothing Then m_Rendering = False
    End Sub
End Class
End Namespace
