''' <summary>
''' A user control that serves as the view for a form creating a new version, passing user actions
''' to an FMNewVersionPresenter attached through AttachPresenter. The presenter fills and reads the
''' view through the interface properties: caption, name, description, the cmbLiegId and object
''' combo lists, the split flag, mode and message properties. Changing the cmbLiegId selection asks
''' the presenter to reload the object list, and toggling the split checkbox asks it to approve the
''' change. OK validates the child controls first and passes the result to NewVersion. Cancel tags
''' the control so that an empty name no longer blocks validation.
''' </summary>
Public Class ucNewVersion
    Implements IFMNewVersionView

    Private m_Presenter As FMNewVersionPresenter
    Private m_VersionId As Integer
    Private m_BerId As Integer
    Private m_LastError As String
    Private m_Mode As Integer = 0
    ''' <summary>
    ''' When True, chkObjSplit_CheckedChanged does not forward to the presenter, so only user clicks
    ''' reach RequestObjectSplittableChange.
    ''' </summary>
    Private m_DisableEvents As Boolean = False

    ''' <summary>
    ''' Must run before any event handler fires, since every handler dereferences m_Presenter
    ''' without a check.
    ''' </summary>
    Public Sub AttachPresenter(ByVal presenter As FMNewVersionPresenter) Implements IFMNewVersionView.AttachPresenter
        Me.m_Presenter = presenter
    End Sub

    Public Property Caption As String Implements IFMNewVersionView.Caption
        Get
            Return Me.lblCaption.Text
        End Get
        Set(ByVal value As String)
            Me.lblCaption.Text = value
        End Set
    End Property

    Public Property VersionID As Integer Implements IFMNewVersionView.VersionID
        Get
            Return Me.m_VersionId
        End Get
        Set(ByVal value As Integer)
            Me.m_VersionId = value
        End Set
    End Property

    Public Property Bereich As String Implements IFMNewVersionView.Bereich
        Get
            ' m_BerId is an Integer, so the string is converted on set and back on get, and a
            ' non-numeric value fails the conversion.
            Return Me.m_BerId
        End Get
        Set(ByVal value As String)
            Me.m_BerId = value
        End Set
    End Property

    Public Property Desc As String Implements IFMNewVersionView.Desc
        Get
            Return Me.txtDesc.Text
        End Get
        Set(ByVal value As String)
            Me.txtDesc.Text = value
        End Set
    End Property

    Public Property VersionName As String Implements IFMNewVersionView.VersionName
        Get
            Return Me.txtName.Text
        End Get
        Set(ByVal value As String)
            Me.txtName.Text = value
        End Set
    End Property

    Public Property RkvId As String Implements IFMNewVersionView.RkvId
        Get
            ' The ID reads cmbLiegId's value, plus "-" and the object value when splitting is
            ' checked, e.g. "123456" and "789" give "123456-789".
            If Me.ObjectSplit Then
                Return Me.cmbLiegId.SelectedValue & "-" & Me.cmbObjectId.SelectedValue
            Else
                Return Me.cmbLiegId.SelectedValue
            End If
        End Get
        Set(ByVal value As String)
            ' The value needs at least 6 characters. cmbLiegId is set first because its change
            ' handler asks the presenter to reload cmbObjectId's list before the object part is
            ' selected.
            Me.cmbLiegId.SelectedValue = value.Substring(0, 6)
            If value.Length > 6 Then
                ' Characters 7 to 9 skip the separator at index 6, so any value longer than 6 must
                ' have at least 10 characters.
                Me.cmbObjectId.SelectedValue = value.Substring(7, 3)
                ' Appending "" turns a Nothing selection into an empty string, which means the
                ' object ID was not in the current list.
                If Me.cmbObjectId.SelectedValue & "" = String.Empty Then
                    Dim tObjs As New DataTable
                    tObjs.Columns.Add("OBJID", GetType(String))
                    tObjs.Columns.Add("BEZ", GetType(String))
                    tObjs.Columns.Add("NAME", GetType(String))
                    Dim newrow As DataRow = tObjs.NewRow
                    newrow.Item("OBJID") = value.Substring(7, 3)
                    newrow.Item("BEZ") = "keine Bezeichnung"
                    newrow.Item("NAME") = newrow.Item("OBJID") & " " & newrow.Item("BEZ")
                    tObjs.Rows.Add(newrow)
                    ' The list is replaced by a single placeholder row, so the given object ID can
                    ' still be shown and selected.
                    Me.cmbObjectId.DataSource = tObjs
                    Me.cmbObjectId.SelectedValue = value.Substring(7, 3)
                End If
            End If
        End Set
    End Property

    Public Property RkvIdList As DataView Implements IFMNewVersionView.RkvIdList
        Get
            Return CType(Me.cmbLiegId.DataSource, DataView)
        End Get
        Set(ByVal value As DataView)
            Me.cmbLiegId.DisplayMember = "NAME"
            Me.cmbLiegId.ValueMember = "LIEGID"
            Me.cmbLiegId.DataSource = value
        End Set
    End Property

    Public Property ObjectList As DataView Implements IFMNewVersionView.ObjectList
        Get
            Return Me.cmbObjectId.DataSource
        End Get
        Set(ByVal value As DataView)
            Me.cmbObjectId.ValueMember = "OBJID"
            Me.cmbObjectId.DisplayMember = "NAME"
            Me.cmbObjectId.DataSource = value
        End Set
    End Property

    Public Property ObjectSplit As Boolean Implements IFMNewVersionView.ObjectSplit
        Get
            Return Me.chkObjSplit.Checked
        End Get
        Set(ByVal value As Boolean)
            ' The flag is raised around the assignment so that setting the checkbox from code does
            ' not send a change request back to the presenter.
            Me.m_DisableEvents = True
            Me.chkObjSplit.Checked = value
            Me.cmbObjectId.Enabled = value
            Me.m_DisableEvents = False
        End Set
    End Property

    Public Property Mode As Integer Implements IFMNewVersionView.Mode
        Get
            Return m_Mode
        End Get
        Set(ByVal value As Integer)
            m_Mode = value
            ' Mode 0 leaves the controls as they are. Modes 1 and 2 lock the ID selection, and
            ' other values change nothing.
            If m_Mode = 0 Then

            ElseIf m_Mode = 1 OrElse m_Mode = 2 Then
                Me.cmbLiegId.Enabled = False
                Me.chkObjSplit.Enabled = False
                Me.cmbObjectId.Enabled = False
            End If
        End Set
    End Property

    Public Property RKVIdSelectable As Boolean Implements IFMNewVersionView.RKVIdSelectable
        Get
            Return Me.cmbLiegId.Enabled
        End Get
        Set(ByVal value As Boolean)
            Me.cmbLiegId.Enabled = value
        End Set
    End Property

    Public Property ErrorMessage As String Implements IFMNewVersionView.ErrorMessage
        Get
            Return m_LastError
        End Get
        Set(ByVal value As String)
            m_LastError = value
            ' The text is kept so the getter returns the last error shown. The warning and success
            ' getters below keep nothing and always return "".
            MsgBox(value, vbOKOnly Or MsgBoxStyle.Critical, "Versionsverwaltung...")
        End Set
    End Property

    Public Property WarningMessage As String Implements IFMNewVersionView.WarningMessage
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            MsgBox(value, vbOKOnly Or MsgBoxStyle.Exclamation, "Versionsverwaltung...")
        End Set
    End Property

    Public Property SucessMessage As String Implements IFMNewVersionView.SucessMessage
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            MsgBox(value, vbOKOnly Or MsgBoxStyle.Information, "Versionsverwaltung...")
        End Set
    End Property

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' ValidateChildren raises Validating on the child controls, so an empty name passes False
        ' to NewVersion.
        Me.m_Presenter.NewVersion(Me.ValidateChildren)
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Setting a non-Nothing Tag stops txtName_Validating from rejecting an empty name. The tag
        ' stays set after this handler ends.
        Me.Tag = "cancel"
        Me.Validate()
        Me.m_Presenter.Cancel()
    End Sub

    Private Sub txtName_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtName.Validating
        ' Setting e.Cancel keeps focus in the box and shows the ErrorProvider message. A valid
        ' entry clears the message.
        If txtName.Text.Length = 0 AndAlso Me.Tag Is Nothing Then
            e.Cancel = True
            Me.errPro.SetError(Me.txtName, "Name muss ausgefüllt werden!")
        Else
            Me.errPro.SetError(Me.txtName, String.Empty)
        End If
    End Sub

    Private Sub cmbLiegId_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbLiegId.SelectedValueChanged
        ' This also fires when RkvIdList assigns a new DataSource or the RkvId setter selects a
        ' value.
        m_Presenter.UpdateObjectList(Me.cmbLiegId.SelectedValue)
    End Sub

    Private Sub chkObjSplit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkObjSplit.CheckedChanged
        If Me.m_DisableEvents = False Then
            ' Checked has already changed at this point, so RkvId reflects the new split state.
            Me.m_Presenter.RequestObjectSplittableChange(Me.RkvId, Me.chkObjSplit.Checked)
        End If
    End Sub
End Class
