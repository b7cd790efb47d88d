' Hosts a version-administration control in one panel and swaps it with an add/copy/edit control,
' connecting each control to its own presenter and version manager. The constructors store their
' arguments and call InitView, which builds the admin control and its FMVersionPresenter; Load
' then docks that control into panVersionUC. When the admin presenter raises its new, copy or edit
' event, the form hides the admin control and builds a fresh ucNewVersion in mode 0, 1 or 2 in the
' same panel. The OK or cancel event from that control's FMNewVersionPresenter disposes the
' control and shows the admin control again. After OK, the RKV list is also refreshed.
Imports System.Windows.Forms

Public Class FVersionAdmin

#Region "Attribute"
    Dim m_DataSource As TORTERIO.XMLStructure.TORTERIODataSource
    ''' <summary>
    ''' -1 means no area is preselected; FMVersionPresenter.Initialize then leaves BerId and RKVId
    ''' on the view unset.
    ''' </summary>
    Dim m_BereichID As Integer = -1
    Dim m_RKVID As String = Nothing
    Dim m_UID As Integer
    Dim m_VersionAdmin As ucVersionAdmin
    ''' <summary>
    ''' Holds the add/copy/edit control while it is shown; it is set back to Nothing once that
    ''' control is disposed.
    ''' </summary>
    Dim m_NewVersion As ucNewVersion
    ''' <summary>
    ''' Stays Nothing unless the ParamArray constructor is used; FMVersionPresenter.Initialize turns
    ''' Nothing or an empty array into an empty range filter.
    ''' </summary>
    Dim m_BereichIDs As Integer()
#End Region
#Region "Properties"
    Public ReadOnly Property VersionAdmin() As ucVersionAdmin
        Get
            Return m_VersionAdmin
        End Get
    End Property
#End Region
#Region "Ereignisse"
#End Region
#Region "Methoden"
#End Region

#Region "Ereignisse"
    Private Sub FVersionAdmin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The control already exists here because InitView runs inside every constructor, before
        ' Load fires.
        Me.panVersionUC.Controls.Add(Me.m_VersionAdmin)
        Me.m_VersionAdmin.Dock = DockStyle.Fill
    End Sub
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Leaves m_BereichID at -1 and m_RKVID at Nothing, so the admin view opens with no area or RKV
    ''' selected.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal UID As Integer)

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        Me.InitializeComponent()

        ' Initialisierungen nach dem InitializeComponent() Aufruf hinzufügen.
        m_DataSource = ds
        m_UID = UID
        InitView()
    End Sub
    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal BereichID As Integer, ByVal RKVId As String, ByVal UID As Integer)

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        Me.InitializeComponent()

        ' Initialisierungen nach dem InitializeComponent() Aufruf hinzufügen.
        m_DataSource = ds
        m_BereichID = BereichID
        m_RKVID = RKVId
        m_UID = UID
        InitView()
    End Sub
    ''' <summary>
    ''' Called with no trailing arguments, BereichIDs is an empty array, which Initialize treats the
    ''' same as no filter.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal BereichID As Integer, ByVal RKVId As String, ByVal UID As Integer, ByVal ParamArray BereichIDs As Integer())
        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        Me.InitializeComponent()

        ' Initialisierungen nach dem InitializeComponent() Aufruf hinzufügen.
        m_DataSource = ds
        m_BereichID = BereichID
        m_RKVID = RKVId
        m_UID = UID
        m_BereichIDs = BereichIDs

        InitView()
    End Sub
#End Region

#Region "Methoden"
    Private Sub InitView()
        ' The view is given its presenter before Initialize pushes the range list and the
        ' preselection into it.
        m_VersionAdmin = New ucVersionAdmin(m_DataSource, m_BereichID, m_RKVID, m_UID)

        Dim View As IFMVersionView = m_VersionAdmin
        ' Each presenter in this form gets its own FMVersionManager, built from the same data
        ' source and user id.
        Dim Pres As New FMVersionPresenter(m_VersionAdmin, New FMVersionManager(m_DataSource, m_UID))
        View.AttachPresenter(Pres)
        Pres.Initialize(m_BereichID, m_RKVID, m_BereichIDs)

        AddHandler Pres.NewVersionEvent, AddressOf Me.NewVersion
        AddHandler Pres.CopyVersionEvent, AddressOf Me.CopyVersion
        AddHandler Pres.EditVersionEvent, AddressOf Me.EditVersion

        AddHandler Pres.CloseEvent, AddressOf Me.CloseForm
    End Sub
    Private Sub EditVersion(ByVal sender As Object, ByVal e As EventArgs)
        ' Mode 2 prefills the current selection; the carried VersionID is the row that
        ' UpdateVersion changes.
        Dim NewVersionView As IFMNewVersionView = InitNewVersionView(2)
        NewVersionView.VersionName = m_VersionAdmin.VersionName
        NewVersionView.Desc = m_VersionAdmin.VersionDesc
        NewVersionView.VersionID = m_VersionAdmin.VersionID
        NewVersionView.Caption = "Version bearbeiten"
    End Sub
    Private Sub CopyVersion(ByVal sender As Object, ByVal e As EventArgs)
        Dim NewVersionView As IFMNewVersionView = InitNewVersionView(1)
        ' For example, "Plan A" becomes "Kopie von Plan A"; VersionID names the source version
        ' that CopyVersion copies.
        NewVersionView.VersionName = "Kopie von " + m_VersionAdmin.VersionName
        NewVersionView.Desc = m_VersionAdmin.VersionDesc
        NewVersionView.VersionID = m_VersionAdmin.VersionID
        NewVersionView.Caption = "Version kopieren"
    End Sub
    Private Sub NewVersion(ByVal sender As Object, ByVal e As EventArgs)
        ' Mode 0 needs no prefill, because the presenter's Initialize has already put the current
        ' RkvId into the view.
        InitNewVersionView(0)
    End Sub
    ''' <summary>
    ''' Presenter.Initialize runs before Mode and ObjectSplit are assigned, so the view's mode is
    ''' still unset while its lists are filled.
    ''' </summary>
    Private Function InitNewVersionView(ByVal Mode As Integer) As IFMNewVersionView
        m_VersionAdmin.Visible = False
        m_NewVersion = New ucNewVersion
        Dim Presenter As FMNewVersionPresenter = New FMNewVersionPresenter(m_NewVersion, New FMVersionManager(m_DataSource, m_UID))
        Dim NewVersionView As IFMNewVersionView = m_NewVersion
        NewVersionView.AttachPresenter(Presenter)
        Presenter.Initialize(m_VersionAdmin.BerId, m_VersionAdmin.RKVId, m_UID, m_VersionAdmin.RKVIdSelectable)
        NewVersionView.Mode = Mode

        ' This overrides the ObjectSplit value that Presenter.Initialize computed from existing
        ' versions: area 2 always starts split and every other area starts unsplit.
        If m_VersionAdmin.BerId = 2 Then
            NewVersionView.ObjectSplit = True
        Else
            NewVersionView.ObjectSplit = False
        End If

        ' Each new presenter gets fresh handlers; the form disposes the control again on OK or
        ' cancel.
        AddHandler Presenter.OKEvent, AddressOf Me.NewVersionAdded
        AddHandler Presenter.CancelEvent, AddressOf Me.NewVersionCancel

        m_NewVersion.Dock = DockStyle.Fill
        panVersionUC.Controls.Add(m_NewVersion)
        Return NewVersionView
    End Function
    Private Sub NewVersionAdded(ByVal sender As Object, ByVal e As EventArgs)
        m_NewVersion.Dispose()
        m_NewVersion = Nothing
        ' The list is rebuilt for the area because the change may have added an RKV entry. Writing
        ' RKVId back to itself re-runs the view's setter against the new list.
        m_VersionAdmin.Presenter.UpdateRKVIdList(m_VersionAdmin.BerId)
        m_VersionAdmin.RKVId = m_VersionAdmin.RKVId
        m_VersionAdmin.Visible = True
    End Sub
    Private Sub NewVersionCancel(ByVal sender As Object, ByVal e As EventArgs)
        m_NewVersion.Dispose()
        m_NewVersion = Nothing
        ' Forces a collection and waits for finalizers so the disposed control is reclaimed before
        ' the admin control reappears; no list refresh is needed because nothing changed.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        m_VersionAdmin.Visible = True
    End Sub
    Private Sub CloseForm(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub
#End Region
End Class

''' <summary>
''' Drives the add/copy/edit control: Initialize fills the property list and the split state,
''' NewVersion dispatches on the view's mode, and OKEvent is raised only after the manager call
''' succeeds.
''' </summary>
Public Class FMNewVersionPresenter
#Region "Attribute"
    Private m_View As IFMNewVersionView
    Private m_Manager As IFMVersionManager
    Private m_BerId As Integer
    Private m_RkvId As String
    Private m_UID As Integer
    ''' <summary>
    ''' Stays True until Initialize overwrites it with the admin view's setting.
    ''' </summary>
    Private m_RKVIdSelectable As Boolean = True
#End Region
#Region "Properties"
#End Region
#Region "Ereignisse"
    Public Event CancelEvent As EventHandler
    Public Event OKEvent As EventHandler
#End Region
#Region "Constructor"
    Public Sub New(ByVal View As IFMNewVersionView, ByVal Manager As IFMVersionManager)
        m_View = View
        m_Manager = Manager
    End Sub
#End Region
#Region "Methoden"
    ''' <summary>
    ''' InitRkvId must have at least six characters, because IsRkvIdObjectSplit takes Substring(0,
    ''' 6); Nothing or a shorter string throws here. The list is filled before RkvId is set so the
    ''' value can be found in it.
    ''' </summary>
    Public Sub Initialize(ByVal BerId As Integer, ByVal InitRkvId As String, ByVal UID As Integer, ByVal RKVIdSelectable As Boolean)
        m_BerId = BerId
        m_RkvId = InitRkvId
        m_UID = UID
        m_RKVIdSelectable = RKVIdSelectable
        FillLiegList()
        m_View.RkvId = InitRkvId
        m_View.ObjectSplit = IsRkvIdObjectSplit(BerId, InitRkvId)
        m_View.RKVIdSelectable = m_RKVIdSelectable
    End Sub
    ''' <summary>
    ''' IsValid comes from the view. When the manager throws, the message goes to ErrorMessage,
    ''' OKEvent is not raised and the control stays open. A mode other than 0, 1 or 2 does nothing.
    ''' </summary>
    Public Sub NewVersion(ByVal IsValid As Boolean)
        If IsValid Then
            Select Case m_View.Mode
                Case 0 ' Mode = NEU
                    Try
                        ' Only a new version uses the area and RKV id; copy and edit work from
                        ' VersionID alone.
                        m_Manager.NewVersion(m_BerId, m_View.VersionName, m_View.Desc, m_View.RkvId, m_UID)
                        RaiseEvent OKEvent(Me, Nothing)
                    Catch ex As Exception
                        m_View.ErrorMessage = "Fehler beim Anlegen der neuen Version!" + vbNewLine + ex.Message
                    End Try
                Case 1 ' Mode = Kopie
                    Try
                        m_Manager.CopyVersion(m_View.VersionID, m_View.VersionName, m_View.Desc, m_UID)
                        RaiseEvent OKEvent(Me, Nothing)
                    Catch ex As Exception
                        m_View.ErrorMessage = "Fehler beim Kopieren der Version!" + vbNewLine + ex.Message
                    End Try
                Case 2 ' Mode = Bearbeiten
                    Try
                        m_Manager.UpdateVersion(m_View.VersionID, m_View.VersionName, m_View.Desc, m_UID)
                        RaiseEvent OKEvent(Me, Nothing)
                    Catch ex As Exception
                        m_View.ErrorMessage = "Fehler beim Ändern der Version!" + vbNewLine + ex.Message
                    End Try
            End Select
        Else
            m_View.ErrorMessage = "Es wurden nicht alle Eingaben korrekt durchgeführt! Bitte korrigieren Sie die Eingaben."
        End If
    End Sub
    Public Sub Cancel()
        RaiseEvent CancelEvent(Me, Nothing)
    End Sub
    Public Sub UpdateObjectList(ByVal LiegId As String)
        FillObjList(LiegId)
    End Sub
#End Region
#Region "Private Methoden"
    ''' <summary>
    ''' Adds a computed NAME column to the returned table; for example, LIEGID "123" and
    ''' WIRTSCHAFTSKOERPER "Hof" give "(123) Hof". Rows are sorted by that text. A Nothing table
    ''' leaves the view's list unchanged.
    ''' </summary>
    Private Sub FillLiegList()
        Dim dt As DataTable = m_Manager.GetLiegs()
        If Not dt Is Nothing Then
            dt.Columns.Add("NAME", GetType(String), "'(' + LIEGID + ') ' + WIRTSCHAFTSKOERPER")
            Dim dv As DataView
            dv = New DataView(dt, "", "NAME", DataViewRowState.CurrentRows)
            m_View.RkvIdList = dv
        End If
    End Sub
    Private Sub FillObjList(ByVal LiegId As String)
        ' An empty id skips the lookup, so the previous object list stays in the view.
        If Not LiegId = String.Empty Then
            Dim dt As DataTable = m_Manager.GetObjectsByLiegId(LiegId)
            ' For example, OBJID "7" and BEZ "Halle" give "7 - Halle".
            dt.Columns.Add("NAME", GetType(String), "OBJID + ' - ' + BEZ")
            m_View.ObjectList = dt.DefaultView
        End If
    End Sub
    ''' <summary>
    ''' Looks up versions by the six-character RKV prefix and returns True as soon as any row has
    ''' RKV_Len above 6. For example, a version stored under "123456-001" (length 10) marks "123456"
    ''' as already split.
    ''' </summary>
    Private Function IsRkvIdObjectSplit(ByVal BerId As Integer, ByVal RKVId As String) As Boolean
        Dim dt As DataTable = m_Manager.GetVersionsByBerIDAndRKVID(BerId, RKVId.Substring(0, 6))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                If dr("RKV_Len") > 6 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Splitting is possible only while no version at all exists for the six-character prefix; even
    ''' one unsplit version blocks it.
    ''' </summary>
    Private Function IsRkvIdObjectSplitable(ByVal BerId As Integer, ByVal RKVId As String) As Boolean
        Dim dt As DataTable = m_Manager.GetVersionsByBerIDAndRKVID(BerId, RKVId.Substring(0, 6))
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return True
        End If
        Return False
    End Function
#End Region
    ''' <summary>
    ''' Switching splitting on is refused once any version exists for the prefix. Switching it off
    ''' is refused once a split version exists. Each refusal resets the view's checkbox and shows a
    ''' warning.
    ''' </summary>
    Public Sub RequestObjectSplittableChange(ByVal RkvId As String, ByVal Splitting As Boolean)
        If Splitting Then
            If Not IsRkvIdObjectSplitable(m_BerId, RkvId) Then
                m_View.ObjectSplit = False
                m_View.WarningMessage = "Objektteilung ist leider nicht mehr möglich, da bereits eine Version angelegt wurde die sich auf eine Liegenschaft bezieht!"
            Else
                m_View.ObjectSplit = True
            End If
        Else
            If IsRkvIdObjectSplit(m_BerId, RkvId) Then
                m_View.ObjectSplit = True
                m_View.WarningMessage = "Die Objektteilung kann leider nicht mehr aufgehoben werden, da bereit eine Version angelegt wurde die sich auf ein Objekt bezieht!"
            Else
                m_View.ObjectSplit = False
            End If
        End If
    End Sub
End Class

''' <summary>
''' Feeds the admin view its range, RKV and version lists. It raises events for the form to open the
''' add, copy or edit control. Delete, restore and Bestand marking are handled directly through the
''' manager after confirmations.
''' </summary>
Public Class FMVersionPresenter
#Region "Attribute"
    Private m_View As IFMVersionView
    Private m_Manager As IFMVersionManager
#End Region
#Region "Properties"
#End Region
#Region "Ereignisse"
    Public Event NewVersionEvent As EventHandler
    Public Event CopyVersionEvent As EventHandler
    Public Event EditVersionEvent As EventHandler
    Public Event CloseEvent As EventHandler
#End Region
#Region "Constructor"
    Public Sub New(ByVal View As IFMVersionView, ByVal Manager As IFMVersionManager)
        m_View = View
        m_Manager = Manager
    End Sub
#End Region

#Region "Methoden"
    Public Sub Initialize(ByVal BerId As Integer, ByVal RKVId As String, ByVal BereichIDs As Integer())
        Dim BereichIDsString As String = ""
        ' For example, {3, 5} builds "3,5," and is trimmed to "3,5"; Nothing or an empty array
        ' sends an empty string to GetVersionRanges.
        If Not BereichIDs Is Nothing AndAlso BereichIDs.Length > 0 Then
            For Each BereichID As Integer In BereichIDs
                BereichIDsString += BereichID & ","
            Next
            BereichIDsString = BereichIDsString.TrimEnd(",")
        End If
        m_View.VersionRangeList = m_Manager.GetVersionRanges(BereichIDsString)
        'Wenn BerId = -1 soll nichts einstellen werden
        If Not BerId = -1 Then
            m_View.BerId = BerId
            m_View.RKVId = RKVId
        End If
    End Sub
    ''' <summary>
    ''' The current RKVId needs at least six characters to get past the filter; any exception ends
    ''' up in ErrorMessage. The list keeps rows whose RKV_ID starts with that prefix and is sorted
    ''' by LiegName.
    ''' </summary>
    Public Sub UpdateRKVIdList(ByVal BerId As Integer)
        Try
            Dim RKVId As String = m_View.RKVId
            Dim dt As DataTable = m_Manager.GetVersionRKVIds(BerId)
            ' For example, "123456-001", "Hof" and "Halle" give "123456-001 - Hof (Halle)"; an
            ' empty ObjBez drops the parentheses.
            dt.Columns.Add("NAME", GetType(String), "RKV_ID + ' - ' + LiegName + IIF(Len(ObjBez)=0,'', ' (' + ObjBez + ')' )")
            Dim dv As DataView
            dv = New DataView(dt, "RKV_ID like '" & RKVId.Substring(0, 6) & "%'", "LiegName", DataViewRowState.CurrentRows)
            m_View.VersionRKVIdList = dv
            If Not RKVId = String.Empty Then
                Dim dv1 As DataView = New DataView(dt, "RKV_ID='" & RKVId.Substring(0, 6) & "'", "", DataViewRowState.CurrentRows)
                Dim dv2 As DataView = Nothing

                ' A bare six-character id such as "123456" is padded to "123456-001". The
                ' 10-character match is preferred, then the bare prefix row, then the padded text
                ' itself. An id of 7 to 9 characters makes Substring(0, 10) throw.
                If RKVId.Length = 6 Then
                    RKVId += "-001"
                End If
                dv2 = New DataView(dt, "RKV_ID='" & RKVId.Substring(0, 10) & "'", "", DataViewRowState.CurrentRows)

                If Not dv2 Is Nothing AndAlso dv2.Count > 0 Then
                    m_View.RKVId = dv2(0)("RKV_ID")
                ElseIf dv1.Count > 0 Then
                    m_View.RKVId = dv1(0)("RKV_ID")
                Else
                    m_View.RKVId = RKVId
                End If
            End If
        Catch ex As Exception
            m_View.ErrorMessage = ex.Message
        End Try
    End Sub
    Public Sub UpdateVersionList(ByVal BerId As Integer, ByVal RKVId As String)
        ' An empty id leaves the current version list unchanged.
        If Not RKVId = String.Empty Then
            m_View.VersionList = m_Manager.GetVersionsByBerIDAndRKVID(BerId, RKVId)
        End If
    End Sub
    Public Sub UpdateCaption(ByVal BerName As String, ByVal RKVId As String)
        ' For example, BerName "Bau" and RKVId "123456" give "Versionsverwaltung - Bau (123456)".
        Dim Caption As String = "Versionsverwaltung"
        If Not BerName = String.Empty Then
            Caption += " - " & BerName
        End If
        If Not RKVId = String.Empty Then
            Caption += " (" & RKVId & ")"
        End If
        m_View.Caption = Caption
    End Sub
    Public Sub NewVersion()
        RaiseEvent NewVersionEvent(Me, Nothing)
    End Sub
    Public Sub CopyVersion()
        RaiseEvent CopyVersionEvent(Me, Nothing)
    End Sub
    Public Sub EditVersion()
        ' Nothing happens when AllowEdit is false. A Bestand version also needs AllowBestand,
        ' while other versions open directly. And evaluates both sides, so IsVersionBestand can be
        ' queried twice.
        If m_View.AllowEdit Then
            If m_Manager.IsVersionBestand(m_View.VersionID) And m_View.AllowBestand Then
                RaiseEvent EditVersionEvent(Me, Nothing)
            ElseIf Not m_Manager.IsVersionBestand(m_View.VersionID) Then
                RaiseEvent EditVersionEvent(Me, Nothing)
            Else
                m_View.UserMessage("Sie haben nicht die notwendigen Rechte um diese Version zu verändern!", MsgBoxStyle.Exclamation, "Version verwalten...")
            End If
        End If
    End Sub
    Public Sub RestoreVersion()
        Try
            ' -1 means no version is selected in the view.
            If m_View.VersionID = -1 Then
                m_View.WarningMessage = "Achtung, es wurde keine gültige Version ausgewählt! Bitte wählen Sie eíne Version aus."
            Else
                If Not m_Manager.isVersionGeloescht(m_View.VersionID) Then
                    m_View.UserMessage("Nur gelöschte Versionen können wiederhergestellt werden!", MsgBoxStyle.Exclamation, "Version wiederherstellen...")
                Else
                    ' This confirmation uses MsgBox directly rather than the view's UserMessage.
                    ' The list is reloaded only after the restore succeeds.
                    If MsgBox("Wollen Sie diese Version wirklich wiederherstellen?", MsgBoxStyle.YesNo, "Version wiederherstellen...") = MsgBoxResult.Yes Then
                        m_Manager.RestoreVersion(m_View.VersionID, m_View.UID)
                        UpdateVersionList(m_View.BerId, m_View.RKVId)
                        m_View.SucessMessage = "Die Version wurde erfolgreich wiederhergestellt!"
                    End If
                End If
            End If
        Catch ex As Exception
            m_View.ErrorMessage = "Fehler beim Wiederherstellen der Version!" + vbNewLine + ex.Message
        End Try
    End Sub
    Public Sub DeleteVersion()
        Try
            If m_View.VersionID = -1 Then
                m_View.WarningMessage = "Achtung, es wurde keine gültige Version ausgewählt! Bitte wählen Sie eíne Version aus."
            Else
                ' Every gate can clear the flag: a Bestand version, a No on the linked-data
                ' prompt, and a No on the final confirmation. Because And does not short-circuit,
                ' VersionContainsData is still queried for Bestand versions.
                Dim _delete As Boolean = True
                If m_Manager.IsVersionBestand(m_View.VersionID) Then
                    m_View.UserMessage("Eine Bestandsversion kann nicht gelöscht werden!", MsgBoxStyle.Exclamation, "Version löschen...")
                    _delete = False
                End If
                If _delete And m_Manager.VersionContainsData(m_View.VersionID) Then
                    If m_View.UserMessage("Achtung, mit dieser Version sind Daten Verknüpft! Wollen Sie diese Daten wirklich löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical, "Versionsverwaltung...") = MsgBoxResult.No Then
                        _delete = False
                    End If
                End If
                If _delete Then
                    If MsgBox("Wollen Sie diese Version wirklich löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Version löschen...") = MsgBoxResult.No Then
                        _delete = False
                    End If
                End If
                If _delete Then
                    m_Manager.DeleteVersion(m_View.VersionID, m_View.UID)
                    UpdateVersionList(m_View.BerId, m_View.RKVId)
                    m_View.SucessMessage = "Die Version wurde erfolgreich gelöscht!"
                End If
            End If
        Catch ex As Exception
            m_View.ErrorMessage = "Fehler beim Löschen der Version!" + vbNewLine + ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Any manager failure is shown as an error, and the version list is then not reloaded.
    ''' </summary>
    Public Sub BestandVersion()
        Try
            m_Manager.BestandVersion(m_View.VersionID, m_View.UID)
            UpdateVersionList(m_View.BerId, m_View.RKVId)
            m_View.SucessMessage = "Version erfolgreich als Bestandsversion deklariert!"
        Catch ex As Exception
            m_View.ErrorMessage = "Fehler beim Setzten der Bestandsversion!" + vbNewLine + ex.Message
        End Try
    End Sub

    Public Sub SelectedVersionChanged(ByVal dr As DataRow)
        If dr Is Nothing Then

        Else

        End If
    End Sub

    Public Sub Close()
        ' FVersionAdmin handles this event by closing the whole form.
        RaiseEvent CloseEvent(Me, Nothing)
    End Sub
#End Region
#Region "Private Methoden"
#End Region
End Class
