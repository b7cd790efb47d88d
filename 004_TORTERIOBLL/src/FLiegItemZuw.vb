' Lets the user choose which objekttyp values and which liegid keys apply to an item, using a
' three-level checkbox tree, and stores the choice either on a t_umw_items row or on a
' TORTERIO_DOX type-definition row. The constructor reads the stored filter strings into tItem
' through SelectObjekttypLiegFilter. LoadTree then builds the tree from t_liegenschaft and
' T_OBJEKT and checks the nodes found in those strings, and LoadVorlagen fills the template combo.
' Saving and creating a template both walk the tree with PrintRecursive, which appends to the
' shared fields m_LiegIDS and m_Objekttypen, so both fields are reset before each walk. Picking a
' template re-sets check states from its stored strings, and chkAuswahl rebuilds the tree so that
' it shows only checked entries.
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Imports TORTERIO.TORTERIO_Theming
Imports TORTERIO.XMLStructure
Imports Microsoft.Win32

Public Class FLiegItemZuw


    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' Item being edited; the constructor overwrites its Objekttyp and Liegenschaft with the stored
    ''' filter strings, and LoadTree reads them to decide the initial checks.
    ''' </summary>
    Private tItem As Uwm.CatalogItemRightsRef
    ''' <summary>
    ''' Comma-terminated list of checked node keys built by PrintRecursive, for example
    ''' "4711,4711-000,"; PrintRecursive only appends, so callers clear it first.
    ''' </summary>
    Dim m_LiegIDS As String = ""
    ''' <summary>
    ''' Comma-terminated list of checked root node texts, built the same way as m_LiegIDS.
    ''' </summary>
    Dim m_Objekttypen As String = ""
    ''' <summary>
    ''' Filter strings of the selected template; PrintRecursive_SetCheckbox matches node keys and
    ''' texts against them by substring.
    ''' </summary>
    Private m_LiegIDS_Vorlage As String = ""
    Private m_Objekttypen_vorlage As String = ""

    ''' <summary>
    ''' Nodes collected by LeereKnotenEntfernen and removed only after that walk, so the collection
    ''' is not changed while For Each is enumerating it.
    ''' </summary>
    Private m_Rows2Remove As New ArrayList
    ''' <summary>
    ''' Decides which table SelectObjekttypLiegFilter reads from and cmdSave_Click writes to.
    ''' </summary>
    Private m_TableMode As TableModes
    ''' <summary>
    ''' Only read in DoxTypeDef mode, where .Value is taken and would throw if it were Nothing.
    ''' </summary>
    Private m_TypeUid As Guid?

    ''' <summary>
    ''' Source label passed to FMUmweltLayer.InsertLogSQL with each logged statement.
    ''' </summary>
    Public Const ProvidedName As String = "Umweltmanagement"

''' <summary>
''' The order matters here: the filter strings must be in tItem before LoadTree runs, because
''' LoadTree splits tItem.Liegenschaft. Any failure, including a missing filter row, is shown to the
''' user.
''' </summary>
Public Sub New(ByVal ds As TORTERIODataSource, ByVal item As Uwm.CatalogItemRightsRef, typeUid As Guid?, tableMode As TableModes)
        Try
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            tItem = item
            m_ds = ds
            m_TableMode = tableMode
            m_TypeUid = typeUid

            ' Element 0 is the objekttyp filter and element 1 is the liegid filter; NULL columns
            ' arrive as empty strings through ToString.
            Dim objLiegFilters = SelectObjekttypLiegFilter(Me.m_ds, tableMode, item.DbId, typeUid)
            tItem.Objekttyp = objLiegFilters(0)
            tItem.Liegenschaft = objLiegFilters(1)

            LoadTree()
            LoadVorlagen()

        Catch ex As Exception
            LogHandler.ShowError(GetType(FLiegItemZuw), "Fehler beim laden " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds three tree levels. Roots are the distinct non-empty objekttyp values, keyed and
    ''' labelled by that value. Below them sit properties keyed by liegid and labelled
    ''' "wirtschaftskoerper (liegid)". Below those sit objects keyed "liegid-OBJID". One query runs
    ''' per type and one per property.
    ''' </summary>
    Private Sub LoadTree()
        Try

            ' A stored trailing comma yields a final empty entry, for example "4711,4712," gives
            ' {"4711","4712",""}. The keys are compared exactly, so the empty entry matches
            ' nothing.
            Dim ArrLiegIDs = tItem.Liegenschaft.Split(",")

            Dim strObjektTypen = "select distinct objekttyp from t_liegenschaft  where LEN(objekttyp) > 0 order by objekttyp"
            Dim dtObjektTypen = m_ds.RunQuery(strObjektTypen)
            trv1.CheckBoxes = True
            For Each row As DataRow In dtObjektTypen.Rows

                trv1.Nodes.Add(row("objekttyp"), row("objekttyp"))

                Dim strAdress As String = "select wirtschaftskoerper + ' ('+ liegid + ')' as adresse,liegid,objekttyp from t_liegenschaft where objekttyp=@objekttyp order by wirtschaftskoerper"

                Dim dtAdress = m_ds.RunQuery(strAdress, {m_ds.GetNewParameter("@objekttyp", row("objekttyp"))})

                Dim node As TreeNode = trv1.Nodes(row("objekttyp"))
                ' A root is checked when its text occurs anywhere in the stored type list, since
                ' this is a substring test and not a split.
                If tItem.Objekttyp IsNot Nothing AndAlso tItem.Objekttyp.ToString.Contains(node.Text) Then node.Checked = True

                For Each adrrow As DataRow In dtAdress.Rows
                    Dim SubNode As TreeNode = Nothing
                    ' With chkAuswahl checked, only properties already in the stored list are
                    ' added; otherwise every property is added and the stored ones are checked.
                    If chkAuswahl.Checked Then
                        If ArrLiegIDs.Contains(adrrow("liegid")) Then
                            SubNode = node.Nodes.Add(adrrow("liegid"), adrrow("adresse"))
                            SubNode.Checked = True
                        End If

                    Else
                        SubNode = node.Nodes.Add(adrrow("liegid"), adrrow("adresse"))
                        If ArrLiegIDs.Contains(adrrow("liegid")) Then
                            SubNode.Checked = True

                        End If
                    End If

                    ' The left join keeps a property that has no objects. That row becomes a node
                    ' labelled "Alle" with key "liegid-000", so every property gets at least one
                    ' object-level node.
                    Dim strObj As String = "select isnull(BEZ,'Alle') as adresse,lieg.liegid + '-' + isnull(T_OBJEKT.OBJID,'000') as liegid,objekttyp "
                    strObj &= "from t_liegenschaft lieg" & vbCrLf
                    strObj &= "left join T_OBJEKT on lieg.LIEGID = T_OBJEKT.LIEGID" & vbCrLf
                    strObj &= "where lieg.LIEGID=@liegid"

                    Dim dtObj = m_ds.RunQuery(strObj, {m_ds.GetNewParameter("@liegid", adrrow("liegid"))})

                    For Each dr As DataRow In dtObj.Rows

                        If chkAuswahl.Checked Then
                            ' Object keys are found by substring in the whole stored string, for
                            ' example "4711-000" is found in "4711-000,4712,".
                            If tItem.Liegenschaft.Contains(dr("liegid")) = True Then
                                Dim subsubnode As TreeNode = SubNode.Nodes.Add(dr("liegid"), dr("adresse"))
                                subsubnode.Checked = True
                            End If

                        Else
                            Dim subsubnode As TreeNode = SubNode.Nodes.Add(dr("liegid"), dr("adresse"))
                            If tItem.Liegenschaft.Contains(dr("liegid")) = True Then
                                subsubnode.Checked = True
                            End If
                        End If

                    Next

                Next


            Next

        Catch ex As Exception
            ' Errors are only logged, so the tree may stay partly filled without the user being
            ' told.
            LogHandler.LogError(GetType(FLiegItemZuw), "Fehler beim Befüllen des Trees", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the templates sorted by bezeichung and puts a placeholder row with autoid -1 first.
    ''' That -1 is the sentinel that cmdDel_Click and cmbVorlage_SelectedValueChanged test so that
    ''' the placeholder is never deleted or applied.
    ''' </summary>
    Private Sub LoadVorlagen()
        Try
            Dim strSql = "select * from T_UMW_FILTER_VORLAGEN order by bezeichung"
            Dim dtVorlage = m_ds.RunQuery(strSql)
            cmbVorlage.DisplayMember = "bezeichung"
            cmbVorlage.ValueMember = "autoid"

            'leeren Eintrag einfügen 
            Dim leerRow = dtVorlage.NewRow
            leerRow("autoid") = -1
            leerRow("Bezeichung") = "Vorlage auswählen"
            dtVorlage.Rows.InsertAt(leerRow, 0)
            cmbVorlage.DataSource = dtVorlage
        Catch ex As Exception
            LogHandler.LogError(GetType(FLiegItemZuw), "Fehler beim Laden der Vorlagen", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds both lists from the current check states, then stores them with their trailing
    ''' commas. UmwItems mode runs two single-column updates, each logged before it executes.
    ''' DoxTypeDef mode updates both columns at once, keyed by item and type uid.
    ''' </summary>
    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Try
            m_LiegIDS = ""
            m_Objekttypen = ""
            For i = 0 To trv1.Nodes.Count - 1
                PrintRecursive(trv1.Nodes(i))
            Next
            If m_TableMode = TableModes.UmwItems Then
                Dim strSQL = "update t_umw_items set liegid=@liegid where autoid=@autoid"
                FMUmweltLayer.InsertLogSQL(m_ds, ProvidedName, "", "Speichern Liegzuw", strSQL)
                m_ds.ExcecuteNonQuery(strSQL, {m_ds.GetNewParameter("@liegid", m_LiegIDS), m_ds.GetNewParameter("@autoid", tItem.Id)})
                strSQL = "update t_umw_items set objekttyp=@objekttyp where autoid=@autoid"
                FMUmweltLayer.InsertLogSQL(m_ds, ProvidedName, "", "Speichern Liegzuw", strSQL)
                m_ds.ExcecuteNonQuery(strSQL, {m_ds.GetNewParameter("@objekttyp", m_Objekttypen), m_ds.GetNewParameter("@autoid", tItem.Id)})
            ElseIf m_TableMode = TableModes.DoxTypeDef Then
                Dim sql As String = "UPDATE TORTERIO_DOX.OT_UWM_DEF_TO_OBJECTTYPE set Lieg_Objekttyp_Filter=@objtyp,Lieg_LiegId_Filter=@lieg where ItemId=@itemid AND ObjectTypeId=@typeUid"
                Me.m_ds.ExcecuteNonQuery(sql, {Me.m_ds.GetNewParameter("@itemid", tItem.DbId), Me.m_ds.GetNewParameter("@typeUid", m_TypeUid.Value), Me.m_ds.GetNewParameter("@objtyp", m_Objekttypen), Me.m_ds.GetNewParameter("@lieg", m_LiegIDS)})
            End If
            LogHandler.ShowInfo(GetType(FLiegItemZuw), "Zuweisung erfolgreich gespeichert.")

        Catch ex As Exception
            LogHandler.LogError(GetType(FLiegItemZuw), "Fehler beim Speichern", ex)
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdAbschliessen_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Ignores an empty name. It uses the same tree walk as saving, so a template holds lists in
    ''' exactly the format that the saved filters use.
    ''' </summary>
    Private Sub cmdVorlage_Click(sender As Object, e As EventArgs) Handles cmdVorlageAdd.Click
        Try
            If tbVorlage.Text <> String.Empty Then
                m_LiegIDS = ""
                m_Objekttypen = ""
                For i = 0 To trv1.Nodes.Count - 1
                    PrintRecursive(trv1.Nodes(i))
                Next
                Dim strSQL = "insert into T_UMW_FILTER_VORLAGEN (bezeichung,liegids,objekttyp) values(@bezeichung,@liegids,@objekttyp)"
                m_ds.ExcecuteNonQuery(strSQL, {m_ds.GetNewParameter("@bezeichung", tbVorlage.Text.ToString), m_ds.GetNewParameter("@liegids", m_LiegIDS), m_ds.GetNewParameter("@objekttyp", m_Objekttypen)})

                MsgBox("Vorlage angelegt")
                ' Reloading re-inserts the placeholder row, so the new template appears in the
                ' combo without being applied.
                LoadVorlagen()
                tbVorlage.Text = ""
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(FLiegItemZuw), "Fehler beim Einfügen der Vorlage", ex)
        End Try

    End Sub

    Private Sub cmdDel_Click(sender As Object, e As EventArgs) Handles cmdDel.Click
        Try
            ' The placeholder value -1 is excluded, and deletion needs a Yes answer.
            If cmbVorlage.SelectedValue <> -1 Then
                If MsgBox("Wollen Sie die Vorlage wirklich löschen?", MsgBoxStyle.Question + vbYesNo) = vbYes Then
                    Dim strSql = "delete from T_UMW_FILTER_VORLAGEN where autoid = @autoid"
                    FMUmweltLayer.InsertLogSQL(m_ds, ProvidedName, "", "Löschen von Filtervorlagen ", strSql)
                    m_ds.ExcecuteNonQuery(strSql, {m_ds.GetNewParameter("@autoid", cmbVorlage.SelectedValue)})
                    LoadVorlagen()
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(FLiegItemZuw), "Fehler beim Löschen der Vorlage", ex)
        End Try


    End Sub

    Private Sub trv1_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles trv1.AfterCheck
    End Sub
    ''' <summary>
    ''' Changes only the direct children of ParentNode, not deeper levels; trv1_AfterCheck is empty,
    ''' so setting Checked does not cascade any further. Modes other than 0, 1 or 2 leave the
    ''' children as they are.
    ''' </summary>
    Private Sub CheckUncheckNode(ByVal ParentNode As TreeNode, ByVal Mode As Integer)
        'Value 0  = Check All
        'Value 1 = UnCheck All 
        'Value 2 = Ckeck Uncheck Alternate
        For Each node As TreeNode In ParentNode.Nodes
            'check all ChildNodes if ParentNode is Checked//for checking all childs of parent node
            If Mode = 0 AndAlso node.Checked = False Then
                node.Checked = True
            ElseIf Mode = 1 AndAlso node.Checked = True Then
                'uncheck all child nodes of parent node
                node.Checked = False
            ElseIf Mode = 2 Then
                If node.Checked = True Then
                    node.Checked = False
                Else
                    node.Checked = True
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Visits every node below n, whether or not its parent is checked. A checked root adds its
    ''' Text to m_Objekttypen; any deeper checked node adds its Name to m_LiegIDS. For example,
    ''' checked property 4711 with a checked "Alle" child gives "4711,4711-000,".
    ''' </summary>
    Private Sub PrintRecursive(ByVal n As TreeNode)
        Dim aNode As TreeNode
        If n.Checked AndAlso n.Level = 0 Then
            m_Objekttypen &= n.Text & ","
        End If
        For Each aNode In n.Nodes
            If aNode.Checked Then
                m_LiegIDS &= aNode.Name.ToString & ","
            End If
            PrintRecursive(aNode)
        Next
    End Sub

    ''' <summary>
    ''' A double-click on a checked node unchecks its direct children; otherwise it checks them.
    ''' </summary>
    Private Sub trv1_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles trv1.NodeMouseDoubleClick
        If e.Node.Checked Then
            CheckUncheckNode(e.Node, 1)
        Else
            CheckUncheckNode(e.Node, 0)
        End If
    End Sub

    Private Sub cmbVorlage_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbVorlage.SelectedValueChanged
        Try
            ' Skips Nothing, which can occur while the combo is being bound, and the -1
            ' placeholder; the query expects the selected autoid to return a row.
            If Not cmbVorlage.SelectedValue Is Nothing Then
                If cmbVorlage.SelectedValue <> -1 Then
                    Dim strSql = "select * from T_UMW_FILTER_VORLAGEN where autoid=@autoid"
                    Dim dtVorlageFilter = m_ds.RunQuery(strSql, {m_ds.GetNewParameter("@autoid", cmbVorlage.SelectedValue)})
                    m_LiegIDS_Vorlage = dtVorlageFilter.Rows(0)("liegids").ToString
                    m_Objekttypen_vorlage = dtVorlageFilter.Rows(0)("objekttyp").ToString
                    'Checkboxen setzen 
                    For i = 0 To trv1.Nodes.Count - 1
                        PrintRecursive_SetCheckbox(trv1.Nodes(i))
                    Next
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FLiegItemZuw), "Fehler bei  cmbVorlage.SelectedValueChanged " & ex.Message, ex)
        End Try


    End Sub

    ''' <summary>
    ''' Sets the root's state by finding its text in the template's type list. It then sets each
    ''' direct child's state by finding the child's key in the template's liegid list.
    ''' </summary>
    Private Sub PrintRecursive_SetCheckbox(ByVal n As TreeNode)
        Try
            If m_Objekttypen_vorlage.Contains(n.Text) Then
                n.Checked = True
            Else
                n.Checked = False
            End If

            Dim aNode As TreeNode

            For Each aNode In n.Nodes
                ' This is a substring test, so a key counts as present whenever its text appears
                ' anywhere in the stored list.
                If m_LiegIDS_Vorlage.ToString.Contains(aNode.Name.ToString) Then
                    aNode.Checked = True
                Else
                    aNode.Checked = False
                End If
                PrintRecursive(aNode)
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(FLiegItemZuw), "Fehler in der Rekursion " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Always rebuilds from scratch. With the box checked, LoadTree already limits the properties
    ''' and objects to stored ones, and the unchecked nodes that LeereKnotenEntfernen collects are
    ''' then removed.
    ''' </summary>
    Private Sub chkAuswahl_CheckedChanged(sender As Object, e As EventArgs) Handles chkAuswahl.CheckedChanged
        Try
            trv1.Nodes.Clear()
            LoadTree()
            If chkAuswahl.Checked Then
                m_Rows2Remove.Clear()
                LeereKnotenEntfernen(trv1.Nodes)
                For Each rRow As TreeNode In m_Rows2Remove
                    trv1.Nodes.Remove(rRow)
                Next
            Else
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FLiegItemZuw), "Fehler bei  chkAuswahl_CheckedChanged" & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' An unchecked node with children is skipped without descending, and a checked node is
    ''' descended into. An unchecked leaf, such as a root type left with no properties after
    ''' filtering, is collected for removal.
    ''' </summary>
    Private Sub LeereKnotenEntfernen(trv As TreeNodeCollection)
        Try
            For Each row As TreeNode In trv
                If row.Nodes.Count > 0 Then
                    If Not row.Checked Then
                        Continue For
                    Else
                        LeereKnotenEntfernen(row.Nodes)
                    End If
                Else
                    If Not row.Checked Then
                        m_Rows2Remove.Add(row)
                    Else
                        LeereKnotenEntfernen(row.Nodes)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors here go to a message box rather than the log.
            MsgBox("Fehler " & ex.Message, vbExclamation)
        End Try
    End Sub

    ''' <summary>
    ''' UmwItems keeps the filters in the liegid and objekttyp columns of t_umw_items, keyed by
    ''' autoid. DoxTypeDef keeps them in OT_UWM_DEF_TO_OBJECTTYPE, keyed by ItemId and ObjectTypeId.
    ''' </summary>
    Public Enum TableModes
        UmwItems
        DoxTypeDef
    End Enum
    ''' <summary>
    ''' Both queries select the type filter first and the liegid filter second, so the result can be
    ''' read by column position. Rows(0) throws when no row matches, and the constructor catches
    ''' that.
    ''' </summary>
    Private Shared Function SelectObjekttypLiegFilter(ds As TORTERIODataSource, tableMode As TableModes, defItemId As Integer, typeUid As Guid?) As String()
        Dim sql As String = ""
        Dim dt As DataTable
        If tableMode = TableModes.UmwItems Then
            sql = "select objekttyp,liegid from t_umw_items where autoid=@itemid"
            dt = ds.RunQuery(sql, {ds.GetNewParameter("@itemid", defItemId)})
        Else
            sql = "select Lieg_Objekttyp_Filter,Lieg_LiegId_Filter from TORTERIO_DOX.OT_UWM_DEF_TO_OBJECTTYPE where ItemId=@itemid AND ObjectTypeId=@typeUid"
            dt = ds.RunQuery(sql, {ds.GetNewParameter("@itemid", defItemId), ds.GetNewParameter("@typeUid", typeUid.Value)})
        End If
        ' The VB bound 1 is the upper index, so the array has two elements.
        Dim objLiegFilter(1) As String
        objLiegFilter(0) = dt.Rows(0)(0).ToString
        objLiegFilter(1) = dt.Rows(0)(1).ToString
        Return objLiegFilter
    End Function

End Class
