' A user control for linking one source version to versions in other ranges. On load it titles
' itself with the source range name and lists the version's existing relations in lstDest. It then
' fills cmbRanges with candidate ranges, leaving out the source range. Picking a range lists that
' range's versions in lstSrc, skipping any already in lstDest. Each drag from lstSrc to lstDest
' stores a relation at once, and the delete menu removes one and returns the version to lstSrc.
' Save, Cancel and a failed load all just raise Closing.
Imports TORTERIO.XMLStructure
Public Class ucVersionRelations
    Private m_datasource As TORTERIODataSource
    Private m_RKVId As String
    Private m_SrcVersId As Integer
    Private m_SrcVersName As String
    Private m_SrcBerId As Integer
    Private m_DestBerIds As String
    ''' <summary>
    ''' Passed as the user id to AddVersionRelation.
    ''' </summary>
    Private m_UID As Integer

    ''' <summary>
    ''' Raised by Cancel, Save and a failed load, always with Nothing as the event arguments.
    ''' </summary>
    Public Event Closing(ByVal sender As System.Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Image key shared by every item the control adds to either list.
    ''' </summary>
    Private Const VersionImgKey As String = "version"

#Region "New"
    ''' <summary>
    ''' Joins the destination range ids into a comma list, e.g. 3 and 7 give "3,7," trimmed to
    ''' "3,7". With no ids the list stays empty, so FillRangeCombo applies no range filter.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource, RKVId As String, SrcVersId As Integer, SrcVersName As String, SrcBer As Integer, UID As Integer, ParamArray DestBerIds() As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        m_datasource = ds
        m_RKVId = RKVId
        m_SrcVersId = SrcVersId
        m_SrcBerId = SrcBer
        m_SrcVersName = SrcVersName
        m_UID = UID

        Dim DestIds As String = ""

        For Each i As Integer In DestBerIds
            DestIds &= i & ","
        Next

        m_DestBerIds = DestIds.TrimEnd(",")
    End Sub

    ''' <summary>
    ''' Takes the destination range filter as an already formatted comma list.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource, RKVId As String, SrcVersId As Integer, SrcVersName As String, SrcBer As Integer, UID As Integer, DestBerIds As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        m_datasource = ds
        m_RKVId = RKVId
        m_SrcVersId = SrcVersId
        m_SrcBerId = SrcBer
        m_SrcVersName = SrcVersName
        m_DestBerIds = DestBerIds
        m_UID = UID
    End Sub

    ''' <summary>
    ''' With no destination filter, FillRangeCombo loads all ranges.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource, RKVId As String, SrcVersId As Integer, SrcVersName As String, SrcBer As Integer, UID As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        m_datasource = ds
        m_RKVId = RKVId
        m_SrcVersId = SrcVersId
        m_SrcBerId = SrcBer
        m_SrcVersName = SrcVersName
        m_UID = UID
        m_DestBerIds = String.Empty
    End Sub
#End Region

    Private Sub ucVersionRelations_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim DtBerName As DataTable = FMVersionLayer.GetVersionRanges(m_datasource, CStr(m_SrcBerId))
            Me.BackColor = Color.White
            ' Rows(0) throws when the source range has no row; the Catch then shows a message and
            ' raises Closing.
            lblTitle.Text = "Versionsbeziehung Quelle - " & DtBerName.Rows(0)("NAME") & " Version - " & m_SrcVersName
            FillDestVersions()

            FillRangeCombo()
        Catch ex As Exception
            MsgBox("Fehler beim Laden der Versionsrealtionen!", MsgBoxStyle.Exclamation, "Versionsrelationen...")
            RaiseEvent Closing(Me, Nothing)
        End Try

    End Sub

    Private Sub FillRangeCombo()
        Dim DtRanges As DataTable

        ' An empty filter loads all ranges; otherwise only the listed ids are loaded.
        If m_DestBerIds = String.Empty Then
            DtRanges = FMVersionLayer.GetVersionRanges(m_datasource)
        Else
            DtRanges = FMVersionLayer.GetVersionRanges(m_datasource, m_DestBerIds)
        End If

        If DtRanges IsNot Nothing AndAlso DtRanges.Rows.Count > 0 Then
            For i As Integer = 0 To DtRanges.Rows.Count - 1
                ' Only the first row for the source range is removed. Exit For is needed because
                ' the loop bound was fixed before the removal, so going on would index past the
                ' shrunken table.
                If DtRanges.Rows(i)("ID") = m_SrcBerId Then
                    DtRanges.Rows.RemoveAt(i)
                    Exit For
                End If
            Next

            cmbRanges.DisplayMember = "NAME"
            cmbRanges.ValueMember = "ID"
            cmbRanges.DataSource = DtRanges
        End If
    End Sub

    Private Sub cmdRanges_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbRanges.SelectedValueChanged
        If cmbRanges.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cmbRanges.SelectedValue) Then
            ' Only the first six characters of m_RKVId are used; a shorter id makes Substring
            ' throw.
            Dim DtVersions As DataTable = FMVersionLayer.GetVersionsByBerIdAndRKVId(m_datasource, CInt(cmbRanges.SelectedValue), m_RKVId.Substring(0, 6), False)

            If DtVersions IsNot Nothing Then
                lstSrc.Items.Clear()
                For Each d As DataRow In DtVersions.Rows
                    ' Items are keyed by version id, so versions already related in lstDest are
                    ' not offered again.
                    If Not lstDest.Items.ContainsKey(d("ID").ToString) Then
                        Dim NewItem As ListViewItem = lstSrc.Items.Add(d("ID").ToString, CStr(d("NAME")), VersionImgKey)
                        NewItem.Tag = d("ID")
                    End If
                Next
            End If


        End If
    End Sub

    Private Sub FillDestVersions()
        Try
            ' Exceptions here are swallowed, so lstDest may stay empty or only partly filled.
            Dim DtRelations As DataTable = FMVersionLayer.GetVersionRealtionsDestinations(m_datasource, CStr(m_SrcVersId))

            If DtRelations IsNot Nothing Then
                For Each drDestVersion As DataRow In DtRelations.Rows
                    ' The item key is the destination version id, the text is "range - version",
                    ' and the Tag is the relation id that mnuDelete deletes.
                    Dim NewItem As ListViewItem = lstDest.Items.Add(CStr(drDestVersion("DEST_VERS_ID")), CStr(drDestVersion("BERNAME") & " - " & drDestVersion("DESTNAME")), VersionImgKey)
                    NewItem.Tag = drDestVersion("ID")
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

#Region "DragDrop"

    Private Sub lstSrc_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles lstSrc.ItemDrag
        ' The dragged data is the item's Tag, which is the version id.
        lstSrc.DoDragDrop(DirectCast(e.Item, ListViewItem).Tag, DragDropEffects.Copy)
    End Sub

    Private Sub lstDest_DragEnter(sender As Object, e As DragEventArgs) Handles lstDest.DragEnter
        If e.Data IsNot Nothing Then
            Dim formats() As String = e.Data.GetFormats
            If formats.Length > 0 Then
                ' A drop is accepted only when the first data format is the full Integer type
                ' name, which holds when the dragged Tag is a boxed Integer.
                If formats(0) = GetType(Integer).FullName Then
                    If e.AllowedEffect = DragDropEffects.Copy Then
                        e.Effect = DragDropEffects.Copy
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub lstDest_DragDrop(sender As Object, e As DragEventArgs) Handles lstDest.DragDrop
        If e.Data IsNot Nothing Then
            Dim formats() As String = e.Data.GetFormats
            If formats.Length > 0 Then
                If formats(0) = GetType(Integer).FullName Then
                    Dim DestVersId As Integer = CInt(e.Data.GetData(GetType(Integer).FullName))

                    ' The relation is stored at once, so Save has nothing left to persist. Any
                    ' result other than OK is reported as a likely circular relation.
                    Dim Result As FMVersionLayer.VersionRelationErrorEnum = FMVersionLayer.AddVersionRelation(m_datasource, m_SrcBerId _
                                                                                                              , m_SrcVersId _
                                                                                                              , CInt(cmbRanges.SelectedValue) _
                                                                                                              , CStr(DestVersId) _
                                                                                                              , m_UID)
                    If Result = FMVersionLayer.VersionRelationErrorEnum.OK Then

                        ' Looks the item up by its key, the version id string.
                        Dim LastAddedItem As ListViewItem = lstSrc.Items(DestVersId.ToString)
                        Dim LastAddedEntry As DataRow = FMVersionLayer.GetLastAddedRelation(m_datasource)


                        ' The text repeats the "range - version" layout of FillDestVersions, so
                        ' mnuDelete can strip the range name later.
                        Dim NewItem As ListViewItem = lstDest.Items.Add(LastAddedItem.Name, cmbRanges.Text & " - " & LastAddedItem.Text, LastAddedItem.ImageKey)
                        NewItem.Tag = LastAddedEntry("ID")

                        lstSrc.Items.Remove(LastAddedItem)
                    Else
                        MsgBox("Fehler beim hinzufügen der Version! Beachten Sie bitte das zirkuläre Beziehungen nicht gültig sind!", MsgBoxStyle.Exclamation, "Versionsbeziehungen...")
                    End If
                End If
            End If
        End If
    End Sub

#End Region

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        RaiseEvent Closing(Me, Nothing)
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        RaiseEvent Closing(Me, Nothing)
    End Sub

    Private Sub mnuDelete_Click(sender As Object, e As EventArgs) Handles mnuDelete.Click
        ' Only the first selected relation is deleted.
        If lstDest.SelectedItems.Count > 0 Then
            If MsgBox("Wollen Sie diese Versionsbeziehung wirklich löschen?", MsgBoxStyle.YesNo, "Versionsbeziehung löschen...") = MsgBoxResult.Yes Then
                Dim selItem As ListViewItem = lstDest.SelectedItems(0)
                FMVersionLayer.DeleteVersionRealtion(m_datasource, CInt(selItem.Tag))
                lstDest.Items.Remove(selItem)
                ' The version goes back to lstSrc only if its text contains the range shown in
                ' cmbRanges. For example, "Range A - V1" with "Range A" selected becomes " - V1"
                ' and then "V1".
                If selItem.Text.Contains(cmbRanges.Text) Then
                    Dim NewItem As ListViewItem = lstSrc.Items.Add(selItem.Name, selItem.Text.Replace(cmbRanges.Text, "").Replace(" - ", ""), VersionImgKey)
                    ' The Tag is set to a boxed Integer so the item passes the drag format check
                    ' again.
                    NewItem.Tag = CInt(selItem.Name)
                End If
            End If
        End If
    End Sub
End Class
