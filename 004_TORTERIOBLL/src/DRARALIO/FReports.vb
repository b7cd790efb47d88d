' Wraps a single ucReports control in a form and forwards almost every property and method to it.
' The constructor builds that control from the report path, type, object ids, connection, selected
' elements and user name, then makes it fill the form. Three of the control's events are re-raised
' as the form's own events. Changing the selection or the object list marks the report as not
' updated, which refreshes the control's caption through the Updated setter. Every member
' dereferences m_RepControl, so the constructor must have run before any of them is used.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data.Common
Imports Microsoft.Reporting.WinForms
Imports BRABELIX.DB
Imports TORTERIO.BLL.Reporting.ucReports
Imports System.ComponentModel
Imports DocServerLib
Imports TORTERIO.MasterdataLib
Imports LLMConnector
Imports TORTERIO.BLL.Reporting

Namespace DRARALIO
Partial Public Class FReports

    ''' <summary>
    ''' Created once in the constructor and never replaced; every delegating member below reads or
    ''' writes through it.
    ''' </summary>
    Private m_RepControl As ucReports

    Public Event ArrangeReportWindows(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Event MinimizeReportWindows(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Event RestoreReportWindows(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Event ReportNameChangedEvent(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Event UpdateReportDataSetEvent As UpdateReportDataSetHandler
    Public Event ProcessSubReport(ByVal sender As System.Object, ByVal e As SubreportProcessingEventArgs)

    ''' <summary>
    ''' Shared by all instances, so a value set on one form is returned by the getter of every other
    ''' form, while only the setting form's control receives the copy.
    ''' </summary>
    Public Shared m_ZusatzinfoForEmail As String = ""

    ' Damit der Client später z.B. den Filtercode in Dialogen steuern kann.
    Public Enum FilterScope
        ''' <summary>
        ''' Filter converts between this enum and ucReports.FilterScope by underlying value, so the
        ''' members must keep the same order as the control's enum.
        ''' </summary>
        Selektion
        Liegenschaft
        Objekt
        Geschoss
        DWGName
        User
    End Enum

    Public Property ZusatzinfoForEmail As String
        Get
            Return m_ZusatzinfoForEmail
        End Get
        Set(ByVal value As String)
            ' The shared field and the current control are both written so that the getter and the
            ' control stay in step.
            m_ZusatzinfoForEmail = value
            m_RepControl.ZusatzinfoForEmail = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only and taken from the control, so the identity comes from whatever ucReports assigns
    ''' when it is created.
    ''' </summary>
    ReadOnly Property ID As Guid
        Get
            Return m_RepControl.ID
        End Get
    End Property

    ReadOnly Property ReportControl As ucReports
        Get
            Return m_RepControl
        End Get
    End Property

    Property SelectedObjects As String
        Get
            Return m_RepControl.SelectedObjects
        End Get
        Set(ByVal value As String)
            m_RepControl.SelectedObjects = value
            ' A new selection invalidates the shown report; going through the Updated property
            ' instead of the control also refreshes the caption.
            Me.Updated = False
        End Set
    End Property
    Property ObjectList As String()
        Get
            Return m_RepControl.ObjectList
        End Get
        Set(ByVal value As String())
            m_RepControl.ObjectList = value
            Me.Updated = False
        End Set
    End Property

    Property Updated As Boolean
        Get
            Return m_RepControl.Updated
        End Get
        Set(ByVal value As Boolean)
            m_RepControl.Updated = value
            ' The caption is refreshed on every assignment, even when the value is unchanged.
            m_RepControl.UpdateCaption()
        End Set
    End Property

    Property OGroup As String
        Get
            Return m_RepControl.OGroup
        End Get
        Set(ByVal value As String)
            m_RepControl.OGroup = value
        End Set
    End Property

    Public Property SQLParameters As Specialized.NameValueCollection
        Get
            Return m_RepControl.SQLParameters
        End Get
        Set(ByVal value As Specialized.NameValueCollection)
            m_RepControl.SQLParameters = value
        End Set
    End Property

    Property Filter As FilterScope
        Get
            ' The cast maps by number, for example value 2 in the control becomes Objekt here.
            Return CType(m_RepControl.Filter, FilterScope)
        End Get
        Set(ByVal value As FilterScope)
            m_RepControl.Filter = CType(value, ucReports.FilterScope)
        End Set
    End Property

    Property SelectedReport As String
        Get
            Return m_RepControl.SelectedReport
        End Get
        Set(ByVal value As String)
            m_RepControl.SelectedReport = value
        End Set
    End Property

    Property SelectReportEnabled As Boolean
        Get
            Return m_RepControl.SelectReportEnabled
        End Get
        Set(ByVal value As Boolean)
            m_RepControl.SelectReportEnabled = value
        End Set
    End Property

    Property ReportParameters As List(Of ReportParameter)
        Get
            Return m_RepControl.ReportParameters
        End Get
        Set(ByVal value As List(Of ReportParameter))
            m_RepControl.ReportParameters = value
        End Set
    End Property

    Property CmdShowReportEnabled As Boolean
        Get
            Return m_RepControl.CmdShowReportEnabled
        End Get
        Set(ByVal value As Boolean)
            m_RepControl.CmdShowReportEnabled = value
        End Set
    End Property

    Property SelLiegEnabled As Boolean
        Get
            Return m_RepControl.SelLiegEnabled
        End Get
        Set(ByVal value As Boolean)
            m_RepControl.SelLiegEnabled = value
        End Set
    End Property

    Property SelObjEnabled As Boolean
        Get
            Return m_RepControl.SelObjEnabled
        End Get
        Set(ByVal value As Boolean)
            m_RepControl.SelObjEnabled = value
        End Set
    End Property

    Property SelGesEnabled As Boolean
        Get
            Return m_RepControl.SelGesEnabled
        End Get
        Set(ByVal value As Boolean)
            m_RepControl.SelGesEnabled = value
        End Set
    End Property

    Property SelElemEnabled As Boolean
        Get
            Return m_RepControl.SelElemEnabled
        End Get
        Set(ByVal value As Boolean)
            m_RepControl.SelElemEnabled = value
        End Set
    End Property

    Property ComboObjEnabled As Boolean
        Get
            Return m_RepControl.ComboObjEnabled
        End Get
        Set(ByVal value As Boolean)
            m_RepControl.ComboObjEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the show button and the selection toggles to one value; ComboObjEnabled and the report
    ''' choice are left as they are, and SetEnabledReportsAuswahl handles the report choice.
    ''' </summary>
    Sub SetEnabledStatusAll(ByVal Enabled As Boolean)
        CmdShowReportEnabled = Enabled
        SelLiegEnabled = Enabled
        SelObjEnabled = Enabled
        SelGesEnabled = Enabled
        SelElemEnabled = Enabled
        SelObjEnabled = Enabled
    End Sub

    Sub SetEnabledReportsAuswahl(ByVal Enabled As Boolean)
        m_RepControl.SetEnabledReportsAuswahl(Enabled)
    End Sub

    Private Sub OnInternalReportNameChangedEvent(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseEvent ReportNameChangedEvent(sender, e)
    End Sub

    ''' <summary>
    ''' Adapts the control's event arguments to the form-level type that subscribers of
    ''' UpdateReportDataSetEvent expect.
    ''' </summary>
    Private Sub OnUpdateReportDataSetEvent(ByVal sender As System.Object, ByVal e As TORTERIO.BLL.Reporting.UpdateReportDataSetEventArgs)

        ' Klassenevent in ..Exxx umsetzen
        Dim newE As New UpdateReportDataSetEventArgs(e.Ds, e.Data, e.DataSetName, e.ReportName, e.ReportExtension, e.ReportPath)
        ' RaiseEvent runs all subscribers synchronously before returning, so by the next line any
        ' replacement data they set is already in newE.
        RaiseEvent UpdateReportDataSetEvent(sender, newE)
        ' Copying the result back is what lets the control use the subscribers' data; without it
        ' their changes would stay in newE and be lost.
        e.UpdatedData = newE.UpdatedData
    End Sub

    Private Sub OnProcessSubReport(sender As Object, e As SubreportProcessingEventArgs)
        ' The same argument object is passed on, so subscribers can change it directly for the
        ' control.
        RaiseEvent ProcessSubReport(sender, e)
    End Sub

#Region "New"
    Public Sub New(ByVal ReportPath As String _
                   , ByVal ReportType As String _
                   , ByVal ObjectIds As String() _
                   , ByVal Conn As DbConnection _
                   , ByVal SelectedElements As String _
                   , ByVal Username As String _
                   , Optional ByVal ReportWindowStyle As ReportWindowStyle = ReportWindowStyle.Buttons _
                   , Optional ByVal ReportAusgabe As EnumReportAusgabe = EnumReportAusgabe.Normal)
        InitializeComponent()
        ' Both enum arguments are cast by underlying value into the Reporting namespace types that
        ' ucReports takes.
        m_RepControl = New ucReports(ReportPath, ReportType, ObjectIds, Conn, SelectedElements, Username, CType(ReportWindowStyle, Global.TORTERIO.BLL.Reporting.ReportWindowStyle), CType(ReportAusgabe, Global.TORTERIO.BLL.Reporting.EnumReportAusgabe))
        ' Removes the controls that InitializeComponent added, so the report control is the only
        ' child and fills the client area.
        Me.Controls.Clear()
        Me.Controls.Add(m_RepControl)
        m_RepControl.Dock = DockStyle.Fill

        ' Ein Ereignis muss durchgereicht werden
        AddHandler m_RepControl.ReportNameChangedEvent, AddressOf Me.OnInternalReportNameChangedEvent
        ' The handlers are attached only after the control has been constructed, so events raised
        ' inside the ucReports constructor are not forwarded.
        AddHandler m_RepControl.UpdateReportDataSetEvent, AddressOf Me.OnUpdateReportDataSetEvent
        AddHandler m_RepControl.ProcessSubReport, AddressOf Me.OnProcessSubReport

    End Sub
#End Region

    Sub SetReportFileTable(ByVal Table As ReportFileTable)
        ' When no control exists the table is silently ignored instead of throwing.
        If Not m_RepControl Is Nothing Then m_RepControl.SetReportFileTable(Table)
    End Sub

    Public Sub RunReport()
        ' Runs the report with the current selection, parameters and filter held by the control,
        ' because all of them were written straight into it.
        m_RepControl.RunReport()
    End Sub
End Class
End Namespace
