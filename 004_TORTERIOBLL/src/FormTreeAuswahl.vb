''' <summary>
''' A selection dialog that shows project rows from the data source as a checkable tree and returns
''' the names of the checked nodes in SelNodes. LoadNodes queries the rows, leaving out the
''' configured class IDs, and keys each node by ID in m_Nodes. It then links each node to its parent
''' by parent ID and pre-checks nodes named in the preselection list. When CheckBox1 is ticked it
''' also prunes the tree. The Load event and every CheckBox1 change rebuild the tree, and the
''' confirm button walks the tree to fill SelNodes before closing with OK.
''' </summary>
Public Class FormTreeAuswahl
    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource
    Private m_Nodes As New Dictionary(Of String, FmsTreeNodes.cFMSTreeNode)
    Private m_ClassIDNotShow As String = ""
    Private m_SelectParents As Boolean = False
    Private m_VorSelekierteKnoten As New List(Of String)
    Private m_SelNodes As New List(Of String)
    ''' <summary>
    ''' Filled only by the confirm button; it holds the Name of each checked node in depth-first
    ''' order.
    ''' </summary>
    Property SelNodes() As List(Of String)
        Get
            Return m_SelNodes
        End Get
        Set(value As List(Of String))
            m_SelNodes = value
        End Set
    End Property

    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal ClassIDNotShow As String, SelectParents As Boolean, ByVal VorSeletierteIDs As List(Of String))
        InitializeComponent()
        m_ds = ds
        m_SelectParents = SelectParents
        m_ClassIDNotShow = ClassIDNotShow
        m_VorSelekierteKnoten = VorSeletierteIDs
    End Sub
    Private Sub FormTreeAuswahl_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            LoadNodes()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FormTreeAuswahl), " " & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a comma-separated ID list from integers only, dropping anything that does not
    ''' parse; for example "'3', 5,x" becomes "3,5".
    ''' </summary>
    Private Function SichereIdListe(ByVal ids As String) As String
        Dim teile As New List(Of String)
        If ids IsNot Nothing Then
            For Each teil As String In ids.Split(","c)
                Dim wert As Integer
                ' Trimming spaces, then quotes, then spaces again accepts entries written as ' 7 '
                ' or '7'.
                If Integer.TryParse(teil.Trim().Trim("'"c).Trim(), wert) Then
                    teile.Add(wert.ToString())
                End If
            Next
        End If
        Return String.Join(",", teile)
    End Function

    Private Sub LoadNodes()
        Try
            ' Both are cleared because LoadNodes runs again on each CheckBox1 change, and old
            ' nodes or keys would otherwise be duplicated.
            trvFMS.Nodes.Clear()
            m_Nodes.Clear()
            Dim sql As String = "SELECT fmsProject.*, T_LIEGENSCHAFT.SapNr,t_liegenschaft.eigentuemer FROM fmsProject" & Environment.NewLine
            sql &= "LEFT JOIN T_LIEGENSCHAFT ON fmsProject.RKV_key = T_LIEGENSCHAFT.LIEGID" & Environment.NewLine
            sql &= "where  classid  not in (" & SichereIdListe(m_ClassIDNotShow) & ") " & Environment.NewLine
            sql &= "ORDER BY fmsProject.NAMESORT"
            Dim dt As DataTable = m_ds.RunQuery(sql)
            Dim RootNode As FmsTreeNodes.cFMSTreeNode = Nothing
            For Each r As DataRow In dt.Rows
                Dim node As New FmsTreeNodes.cFMSTreeNode(CInt(r("ID")), CInt(r("ParentId")), r, CStr(r("RKV_KEY")))
                ' If two rows share an ID, the first row's node is kept and the later one is
                ' dropped.
                If (Not m_Nodes.ContainsKey(CStr(node.ID))) Then
                    m_Nodes.Add(CStr(node.ID), node)
                End If
            Next

            ' A node whose parent ID is not in the dictionary is attached nowhere and is not
            ' shown. If several nodes have parent ID 0, the last one reached becomes the root.
            For Each r As FmsTreeNodes.cFMSTreeNode In m_Nodes.Values
                If (r.PID = 0) Then
                    RootNode = r
                End If
                If (m_Nodes.ContainsKey(CStr(r.PID))) Then
                    m_Nodes(CStr(r.PID)).Nodes.Add(r)
                End If
            Next
            If (RootNode IsNot Nothing) Then Me.trvFMS.Nodes.Add(RootNode)

            ' Preselection must run before the pruning below, because the pruning keeps or drops
            ' nodes by their checked state.
            If (m_VorSelekierteKnoten IsNot Nothing AndAlso m_VorSelekierteKnoten.Count > 0) Then
                SelektierteKnoten(trvFMS.Nodes) ' Parent des Liegenschaft knotens auch anhaken
            End If

            If (CheckBox1.Checked) Then
                NichtSelektierteLiegenschaftenEntfernen(trvFMS.Nodes)
                ' The class 30 pass runs before the class 1 pass, so class 1 nodes are tested for
                ' children only after class 30 nodes are gone.
                LeereKnotenEntfernen(trvFMS.Nodes, 30)
                LeereKnotenEntfernen(trvFMS.Nodes, 1)
            End If


            Me.trvFMS.Nodes(0).Expand()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FormTreeAuswahl), "Fehler beim Laden der FMS-Baum Elemente." & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub trvFMS_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvFMS.AfterCheck
        Try

            ' Checking a node sets its parent's Checked, which raises AfterCheck again for the
            ' parent. The check therefore climbs to the root. Unchecking likewise cascades down
            ' through every descendant.
            If m_SelectParents Then ' den Kompletten Pfad an oder ausschalten
                If (e.Node.Checked AndAlso e.Node.Parent IsNot Nothing AndAlso Not e.Node.Parent.Checked) Then
                    e.Node.Parent.Checked = True
                End If
                If (Not e.Node.Checked) Then ' die Kinder auch unchecken
                    For Each c As TreeNode In e.Node.Nodes
                        If c.Checked Then
                            c.Checked = False
                        End If
                    Next
                End If
                If (TypeOf (e.Node) Is FmsTreeNodes.cFMSTreeNode) Then
                    Dim node As FmsTreeNodes.cFMSTreeNode = CType(e.Node, FmsTreeNodes.cFMSTreeNode)
                    If ({2, 3, 4, 100}.Contains(node.ClassId)) Then ' physikal, status, pali, Projektordner

                        If node.Checked Then

                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FormTreeAuswahl), "Fehler beim Selektieren der Parentknoten" & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub NichtSelektierteLiegenschaftenEntfernen(ByVal trv As System.Windows.Forms.TreeNodeCollection)
        Try

            Dim nodesToRemove As New ArrayList()

            ' Nodes are collected first and removed after the loop because a collection cannot be
            ' changed while For Each enumerates it. The recursion visits every level of the tree.
            For Each trvNode As TreeNode In trv
                If ((trvNode.[GetType]().Name = "cFMSTreeNode" AndAlso Not trvNode.Checked) And (CType(trvNode, FmsTreeNodes.cFMSTreeNode).ClassId = 2)) Then ' physikal
                    nodesToRemove.Add(trvNode)
                End If

                NichtSelektierteLiegenschaftenEntfernen(trvNode.Nodes)
            Next

            For Each node As TreeNode In nodesToRemove
                trvFMS.Nodes.Remove(node)
            Next
        Catch ex As Exception
            MsgBox("Fehler " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub LeereKnotenEntfernen(trv As TreeNodeCollection, tclassid As Integer)
        Try

            Dim nodesToRemove As New ArrayList()

            For Each trvNode As TreeNode In trv

                ' Only unchecked leaf nodes of the given class are collected.
                If (CType(trvNode, FmsTreeNodes.cFMSTreeNode).ClassId = tclassid AndAlso CType(trvNode, FmsTreeNodes.cFMSTreeNode).Nodes.Count = 0 AndAlso Not CType(trvNode, FmsTreeNodes.cFMSTreeNode).Checked) Then
                    nodesToRemove.Add(trvNode)
                End If
                LeereKnotenEntfernen(trvNode.Nodes, tclassid)
            Next
            For Each node As TreeNode In nodesToRemove
                trvFMS.Nodes.Remove(node)
            Next

        Catch ex As Exception
            MsgBox("Fehler " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Despite its name, this handler serves the close button. It collects the checked nodes and
    ''' returns OK, while cmdAbbruch returns Cancel and leaves SelNodes unchanged.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Try
            ' Clearing first means the list holds exactly the current checks, even if it was
            ' filled before.
            m_SelNodes.Clear()
            FindSelKnoten(trvFMS.Nodes)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FormTreeAuswahl), "Fehler " & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub
    Private Sub cmdAbbruch_Click(sender As Object, e As EventArgs) Handles cmdAbbruch.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub FindSelKnoten(ByVal trv As TreeNodeCollection)
        Try
            For Each trvNode As TreeNode In trv
                If (trvNode.Checked) Then
                    ' Checked nodes are expanded as they are found, so the visible tree shows what
                    ' was picked.
                    trvNode.Expand()
                    m_SelNodes.Add(trvNode.Name)
                End If
                If (trvNode.Nodes.Count > 0) Then
                    FindSelKnoten(trvNode.Nodes)
                End If
            Next
        Catch ex As Exception
            MsgBox("Fehler " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub SelektierteKnoten(ByVal trv As TreeNodeCollection)
        Try
            For Each trvNode As TreeNode In trv
                ' Matching is by the node's Name against the preselected IDs passed to the
                ' constructor.
                If (m_VorSelekierteKnoten.Contains(trvNode.Name)) Then
                    ' Setting Checked raises AfterCheck, so when m_SelectParents is set, the
                    ' parent rule in that handler also applies to each preselected node.
                    trvNode.Checked = True
                    trvNode.Expand()
                End If
                If (trvNode.Nodes.Count > 0) Then
                    SelektierteKnoten(trvNode.Nodes)
                End If
            Next
        Catch ex As Exception
            MsgBox("Fehler " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        ' Rebuilding from the query restores nodes that an earlier pruning pass removed, and
        ' re-applies the preselection.
        LoadNodes()
    End Sub
End Class
