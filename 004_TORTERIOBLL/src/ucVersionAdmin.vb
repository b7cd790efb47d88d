' Provides the form view for a version-management presenter. It keeps the constructor inputs,
' reports the current range, RKV and grid selection, and passes each button click to the
' presenter. Selecting a range asks the presenter for a new RKV list. The RKV combo's change then
' reloads the version grid and the caption. Each action button's Tag holds the presenter's
' permission, and the button is enabled only when that permission is True and the grid has rows.
' AttachPresenter must run before any combo selection changes or RKVId is set, because those
' handlers call m_Presenter directly.
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports TORTERIO.PlugInLib

Public Class ucVersionAdmin
    Implements IFMVersionView

#Region " Windows Form Designer generated code "

    Public Sub New(ByVal ds As TORTERIODataSource, ByVal BereichID As Integer, ByVal RKVId As String, ByVal UID As Integer)

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_DataSource = ds
        m_BereichID = BereichID
        m_RKVID = RKVId
        m_UID = UID

        ' Show the Deleted column & Restore button for group levels below 100
        Dim secPol As ISecurityPolicy = PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy("")
        ' With the null-conditional, a missing policy makes the comparison Nothing, which If
        ' treats as False, so the Else branch hides Restore. The Deleted column is shown only here
        ' and otherwise keeps its designer setting.
        If secPol?.GroupLevel < 100 Then
            btnRestore.Visible = True
            btnRestore.Enabled = True
            dgVersion.Columns("colDeleted").Visible = True
        Else
            btnRestore.Visible = False
        End If

        ' Without this, binding a DataTable would add a column for every table field next to the
        ' designer columns such as colVersId, colName and colDesc.
        dgVersion.AutoGenerateColumns = False


    End Sub

#End Region

    Private m_DataSource As TORTERIODataSource
    Private m_BereichID As Integer = -1
    Private m_RKVID As String = Nothing
    Private m_UID As Integer
    Private m_Presenter As FMVersionPresenter
    Private m_LastError As String
    Public Sub AttachPresenter(ByVal presenter As FMVersionPresenter) Implements IFMVersionView.AttachPresenter
        m_Presenter = presenter
    End Sub

    Public Property BerId() As Integer Implements IFMVersionView.BerId
        Get
            Return m_BereichID
        End Get
        Set(ByVal value As Integer)
            m_BereichID = value
            ' If this changes the combo's selection, its SelectedValueChanged handler runs and
            ' asks the presenter for the RKV list of the new range.
            cmbVersionRanges.SelectedValue = value
        End Set
    End Property

    Public Property RKVId() As String Implements IFMVersionView.RKVId
        Get
            ' When the combo has no usable value, such as during rebinding or when the set value
            ' is not in its list, this falls back to the last value stored by the setter.
            If IsDBNull(cmbRKVIds.SelectedValue) OrElse cmbRKVIds.SelectedValue Is Nothing Then
                Return m_RKVID
            End If
            Return CType(cmbRKVIds.SelectedValue, String)
        End Get
        Set(ByVal value As String)
            ' The field is stored before the combo is set, so the getter can still return this
            ' value if the combo cannot select it. Setting the combo may also raise
            ' cmbRKVIds_SelectedValueChanged, which refreshes the same list.
            m_RKVID = value
            cmbRKVIds.SelectedValue = value
            m_Presenter.UpdateVersionList(cmbVersionRanges.SelectedValue, Me.RKVId)
            m_Presenter.UpdateCaption(cmbVersionRanges.Text, Me.RKVId)
        End Set
    End Property

    Public ReadOnly Property VersionID() As Integer Implements IFMVersionView.VersionID
        Get
            ' Only the first selected row is used, and -1 signals that no version is selected.
            If dgVersion.SelectedRows.Count > 0 Then
                Return CType(dgVersion.SelectedRows(0).Cells(colVersId.Name).Value, Integer)
            Else
                Return -1
            End If
        End Get
    End Property
    Public ReadOnly Property VersionDesc() As String Implements IFMVersionView.VersionDesc
        Get
            If dgVersion.SelectedRows.Count > 0 Then
                ' Concatenating with "" turns a Nothing cell value into an empty string.
                Return dgVersion.SelectedRows(0).Cells(colDesc.Name).Value & ""
            Else
                Return String.Empty
            End If
        End Get
    End Property
    Public ReadOnly Property VersionName() As String Implements IFMVersionView.VersionName
        Get
            If dgVersion.SelectedRows.Count > 0 Then
                Return dgVersion.SelectedRows(0).Cells(colName.Name).Value & ""
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property UID() As Integer Implements IFMVersionView.UID
        Get
            Return m_UID
        End Get
    End Property

    ''' <summary>
    ''' The button's Tag stores the granted permission separately from Enabled, because Enabled also
    ''' depends on whether rows exist. The getter returns False while Tag is still Nothing.
    ''' </summary>
    Public Property AllowBestand() As Boolean Implements IFMVersionView.AllowBestand
        Get
            Return CType(cmdBestand.Tag, Boolean)
        End Get
        Set(ByVal value As Boolean)
            ' For example, with 0 rows and value True, both buttons stay disabled until
            ' VersionList binds rows and re-checks the Tags.
            cmdBestand.Enabled = (dgVersion.Rows.Count > 0) And value
            cmdVersionRelations.Enabled = (dgVersion.Rows.Count > 0) And value
            cmdBestand.Tag = value
            cmdVersionRelations.Tag = value
        End Set
    End Property
    Public Property AllowCopy() As Boolean Implements IFMVersionView.AllowCopy
        Get
            Return CType(cmdCopy.Tag, Boolean)
        End Get
        Set(ByVal value As Boolean)
            cmdCopy.Enabled = (dgVersion.Rows.Count > 0) And value
            cmdCopy.Tag = value
        End Set
    End Property
    Public Property AllowDelete() As Boolean Implements IFMVersionView.AllowDelete
        Get
            Return CType(cmdDelete.Tag, Boolean)
        End Get
        Set(ByVal value As Boolean)
            cmdDelete.Enabled = (dgVersion.Rows.Count > 0) And value
            cmdDelete.Tag = value
            ' This sets Restore's visibility after the constructor's group-level check, so
            ' whichever of the two runs last decides whether Restore is shown.
            btnRestore.Visible = (dgVersion.Rows.Count > 0) And value
        End Set
    End Property



    Public Property AllowNew() As Boolean Implements IFMVersionView.AllowNew
        Get
            Return CType(cmdNew.Tag, Boolean)
        End Get
        Set(ByVal value As Boolean)
            ' This is not tied to the row count, because creating a version needs no existing
            ' selection.
            cmdNew.Enabled = value
            cmdNew.Tag = value
        End Set
    End Property
    Public Property AllowEdit() As Boolean Implements IFMVersionView.AllowEdit
        Get
            Return CType(cmdEdit.Tag, Boolean)
        End Get
        Set(ByVal value As Boolean)
            cmdEdit.Enabled = (dgVersion.Rows.Count > 0) And value
            cmdEdit.Tag = value
        End Set
    End Property

    Public Property BerIdSelectable() As Boolean Implements IFMVersionView.BerIdSelectable
        Get
            Return cmbVersionRanges.Enabled
        End Get
        Set(ByVal value As Boolean)
            cmbVersionRanges.Enabled = value
        End Set
    End Property
    Public Property RKVIdSelectable() As Boolean Implements IFMVersionView.RKVIdSelectable
        Get
            Return cmbRKVIds.Enabled
        End Get
        Set(ByVal value As Boolean)
            cmbRKVIds.Enabled = value
        End Set
    End Property

    Public Property Caption() As String Implements IFMVersionView.Caption
        Get
            Return lbl.Text
        End Get
        Set(ByVal value As String)
            lbl.Text = value
        End Set
    End Property

    Public Property VersionList() As DataTable Implements IFMVersionView.VersionList
        Get
            Return CType(dgVersion.DataSource, DataTable)
        End Get
        Set(ByVal value As DataTable)
            dgVersion.DataSource = value
            ' Re-applies each stored permission against the new row count. For example, 3 rows
            ' with cmdEdit.Tag True enables Edit. cmdVersionRelations and btnRestore are not
            ' re-evaluated here.
            cmdCopy.Enabled = ((dgVersion.Rows.Count > 0) And cmdCopy.Tag)
            cmdDelete.Enabled = ((dgVersion.Rows.Count > 0) And cmdDelete.Tag)
            cmdBestand.Enabled = ((dgVersion.Rows.Count > 0) And cmdBestand.Tag)
            cmdEdit.Enabled = ((dgVersion.Rows.Count > 0) And cmdEdit.Tag)
        End Set
    End Property
    Public Property VersionRangeList() As DataTable Implements IFMVersionView.VersionRangeList
        Get
            Return CType(cmbVersionRanges.DataSource, DataTable)
        End Get
        Set(ByVal value As DataTable)
            ' The members are set before DataSource so the binding uses ID and NAME as soon as it
            ' attaches. Binding can raise SelectedValueChanged and start the
            ' range-to-RKV-to-version cascade.
            cmbVersionRanges.ValueMember = "ID"
            cmbVersionRanges.DisplayMember = "NAME"
            cmbVersionRanges.DataSource = value
        End Set
    End Property

    Public Property VersionRKVIdList() As DataView Implements IFMVersionView.VersionRKVIdList
        Get
            Return CType(cmbRKVIds.DataSource, DataView)
        End Get
        Set(ByVal value As DataView)

            cmbRKVIds.ValueMember = "RKV_ID"
            cmbRKVIds.DisplayMember = "NAME"
            cmbRKVIds.DataSource = value

        End Set
    End Property

#Region " Events "
    Private Sub cmbVersionRanges_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbVersionRanges.SelectedValueChanged
        ' Binding can fire this while the value is still Nothing or DBNull, and this guard skips
        ' the presenter calls in that state.
        If Not (cmbVersionRanges.SelectedValue Is Nothing OrElse IsDBNull(cmbVersionRanges.SelectedValue)) Then
            m_BereichID = CType(cmbVersionRanges.SelectedValue, Integer)
            m_Presenter.UpdateRKVIdList(cmbVersionRanges.SelectedValue)
            ' This passes the RKV combo's display text, while the other caption updates pass the
            ' RKVId value.
            m_Presenter.UpdateCaption(cmbVersionRanges.Text, cmbRKVIds.Text)
        End If
    End Sub
    Private Sub cmbRKVIds_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbRKVIds.SelectedValueChanged
        ' There is no guard here, because RKVId falls back to the stored value when the combo is
        ' empty.
        m_Presenter.UpdateVersionList(cmbVersionRanges.SelectedValue, Me.RKVId)
        m_Presenter.UpdateCaption(cmbVersionRanges.Text, Me.RKVId)
    End Sub

    Private Sub cmdNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNew.Click
        m_Presenter.NewVersion()
    End Sub
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        m_Presenter.DeleteVersion()
    End Sub
    Private Sub cmdCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCopy.Click
        m_Presenter.CopyVersion()
    End Sub
    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        m_Presenter.EditVersion()
    End Sub
    Private Sub cmdBestand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBestand.Click
        m_Presenter.BestandVersion()
    End Sub
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        m_Presenter.Close()
    End Sub

    Public Property ErrorMessage() As String Implements IFMVersionView.ErrorMessage
        Get
            Return m_LastError
        End Get
        Set(ByVal value As String)
            ' The text is kept for the getter and also shown at once in a modal critical message
            ' box.
            m_LastError = value
            MsgBox(value, MsgBoxStyle.Critical, "Versionsverwaltung...")
        End Set
    End Property
    ''' <summary>
    ''' This is effectively write-only: setting it shows the text, and reading it always returns an
    ''' empty string.
    ''' </summary>
    Public Property SucessMessage() As String Implements IFMVersionView.SucessMessage
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            MsgBox(value, MsgBoxStyle.Information, "Versionsverwaltung...")
        End Set
    End Property
    Public Property WarningMessage() As String Implements IFMVersionView.WarningMessage
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            MsgBox(value, MsgBoxStyle.Exclamation, "Versionsverwaltung...")
        End Set
    End Property
    ''' <summary>
    ''' Returns the button the user chose, so the presenter can branch on confirmations.
    ''' </summary>
    Public Function UserMessage(ByVal Message As String, ByVal Style As MsgBoxStyle, ByVal Titel As String) As MsgBoxResult Implements IFMVersionView.UserMessage
        Return MsgBox(Message, Style, Titel)
    End Function

    Private Sub cmdVersionRelations_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdVersionRelations.Click

        ' This view is hidden rather than removed, so its state survives until the relations
        ' control closes.
        Me.Visible = False

        Dim VR As ucVersionRelations = New ucVersionRelations(m_DataSource, Me.RKVId, Me.VersionID, Me.VersionName, BerId, m_UID)
        ' The fixed name is the key that VersionRelationsClosed uses to find and remove this
        ' control from the parent.
        VR.Name = "VR"
        Me.Parent.Controls.Add(VR)
        VR.Dock = DockStyle.Fill

        ' The handler is attached after the control is added and docked.
        AddHandler VR.Closing, AddressOf VersionRelationsClosed '...dann den Handler setzen

    End Sub

    Private Sub VersionRelationsClosed(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The control is looked up by the key "VR" in the shared parent's collection, so only one
        ' such child should exist there at a time.
        Dim CV As UserControl = CType(Me.Parent.Controls.Item("VR"), UserControl)
        Me.Parent.Controls.RemoveByKey("VR")
        ' RemoveByKey only detaches the control, so it is disposed here explicitly.
        CV.Dispose()
        Me.Visible = True
    End Sub

#End Region

    Private Sub dgVersion_SelectionChanged(sender As Object, e As EventArgs) Handles dgVersion.SelectionChanged

    End Sub

    ''' <summary>
    ''' The setter does nothing, so the presenter is assigned only through AttachPresenter.
    ''' </summary>
    Public Property Presenter As FMVersionPresenter Implements IFMVersionView.Presenter
        Get
            Return m_Presenter
        End Get
        Set(value As FMVersionPresenter)

        End Set
    End Property

    Private Sub btnRestore_Click(sender As Object, e As EventArgs) Handles btnRestore.Click
        ' The presenter reads the selected row through VersionID.
        m_Presenter.RestoreVersion()
    End Sub
End Class
