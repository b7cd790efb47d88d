' Lists the documents attached to one RKV_ID, category and WID in a data grid and lets the user
' open, edit, delete, re-date, tag, move, drag in and drag out those documents. FillDocList is the
' hub: it builds the filtered query, adds reminder data and assignment flags to each row, binds
' the result to dgDoc, and is called again after every change that touches the database. Edits in
' the grid mark the bound DataTable as changed, which enables cmdSave; SaveChangedDocDates writes
' changed rows back to T_DOC_EXT, ixDoc and the reminder layer, and closing asks before discarding
' pending edits. Several actions save first, or refuse to run, because a reload replaces the bound
' table and would drop unsaved edits. m_DialogResult starts as Cancel and turns OK after a
' successful add, document delete or save; cmdClose hands it to the caller.
Imports TORTERIO.PlugInLib
Imports TORTERIO.Utilites
Imports TORTERIO.DragDrop
Imports TORTERIO.BLL.PM.Parameters
Imports TORTERIO.BLL.Persons
Imports TORTERIO.BLL.Forms
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.Documents.Signing
Imports System.Data.Common

Namespace DRARALIO
''' <summary>
''' The constructors only store context; all loading happens in the Load handler. Properties such as
''' DokLaufzeit, MehrfachAnzeigeWords, DocAssignType or ZusaetzlicheRkvIds therefore take effect
''' only if they are set between construction and showing the form.
''' </summary>
Public Class FDoc

    Private m_CatID As Integer
    Private m_WID As Integer
    Private m_RKV_ID As String
    ''' <summary>
    ''' Upper bound for CategoryId in the list query. The default -1 disables the filter; any other
    ''' value keeps only categories strictly below it.
    ''' </summary>
    Private m_MaxCatId As Integer = -1
    Private m_ds As XMLStructure.TORTERIODataSource
    Private m_PluginManager As PlugInLib.PlugInManager
    Private m_ucDocAdd As DRARALIO.ucDocAdd
    ''' <summary>
    ''' Set by the constructors and forced to False in the Load handler when the form is read-only.
    ''' </summary>
    Private m_EnableMove As Boolean
    ''' <summary>
    ''' Write permission from the constructor. It decides which edit columns are visible, whether
    ''' cmdSave can become enabled, and whether closing asks about pending edits.
    ''' </summary>
    Private m_AllowWrite As Boolean
    ''' <summary>
    ''' Document-server settings, read only when moving a document. Jobs are written as XML into
    ''' DocServerPath, results are read back from DocServerVerifyPath, and DocServerTimeOut goes to
    ''' the waiting dialog.
    ''' </summary>
    Private m_DocServerPath As String
    Private m_DocServerVerifyPath As String
    Private m_DocServerTimeOut As Integer
    Private m_DocServerUse As Boolean = False
    ''' <summary>
    ''' Optional root folder for added documents. When it is set, RootFolder and DestFile of a new
    ''' document are computed from it, with m_Directory appended when that is set as well.
    ''' </summary>
    Private m_FixedDocumentPath As String
    Private m_Directory As String
    Private m_DokLaufzeit As Dokumentenlaufzeit
    ''' <summary>
    ''' Passed unchanged to the add dialog as its ZusaetzlicheDokumente.
    ''' </summary>
    Private m_ListOfDoks As New List(Of Integer)
    Private m_UseExtension As New List(Of String)
    Private m_UseDatabase As Boolean = False
    Private m_ShowAlleDokumenteZurLiegenschaft As Boolean = False
    ''' <summary>
    ''' Shared, so it holds the document most recently added by any FDoc instance, not only this
    ''' one.
    ''' </summary>
    Public Shared m_UploadedDokument As Document ' letztes hochgeladenes Dokument
    ''' <summary>
    ''' 0 means no preselection. Otherwise the match is made against the colDocId cell after each
    ''' reload.
    ''' </summary>
    Private m_SelectedDocID As Integer = 0 ' wird die DocId gesetzt wird nach dem Laden die DocID selektiert
    Private m_AddSchlagwort As String = ""
    ''' <summary>
    ''' Expected form is category/WID pairs such as '3,17;3,22;'. FillDocList uses only the WID of
    ''' each pair and skips pairs whose category part is empty.
    ''' </summary>
    Private m_MehrfachAnzeigeWords As String = "" 'Dokumente werden anhand der  Schlagworte gesucht
    Private m_Defaultschlagwort As String = "" 'Schlagwörter die automatisch zu jedem Dokument hinzugefügt werden
    ''' <summary>
    ''' Extra id lists passed to FMDocuments.GetDocumentExtraSqlCondition when the list query is
    ''' built. They stay Nothing unless the widest constructor was used.
    ''' </summary>
    Private m_ExtraRkvIds As IEnumerable(Of String)
    Private m_ExtraCatIds As IEnumerable(Of Integer)
    Private m_ExtraWordIds As IEnumerable(Of Integer)
    ''' <summary>
    ''' Returned to the caller when the form is closed with cmdClose.
    ''' </summary>
    Private m_DialogResult As DialogResult = DialogResult.Cancel
    ''' <summary>
    ''' Area and name under which document reminders are stored in FMTerminLayer. Loading and saving
    ''' must use the same values to reach the same entries.
    ''' </summary>
    Const TerminBereich As String = "Dokumente"
    Const TerminName As String = "Dokument"
    Private Property m_ZusaetzlicheRkvIds As New List(Of String)
    ''' <summary>
    ''' Filled by the delete handler with the ids of documents removed from the database, and
    ''' exposed through RemovedDokIDs.
    ''' </summary>
    Private m_RemovedDokIDs As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Chooses how extra documents are linked in through assignments. None turns off the assignment
    ''' lookup in FillDocList and disables adding from the document clipboard.
    ''' </summary>
    Public Property DocAssignType As DocumentAssignType
    ''' <summary>
    ''' Data format names for drops and the clipboard: a plain file list, or a file descriptor whose
    ''' contents come as streams, such as Outlook attachments.
    ''' </summary>
    Const DROPDATA_FileDrop = "FileDrop"
    Const DROPDATA_FileGroupDescriptorW As String = "FileGroupDescriptorW"
    ''' <summary>
    ''' Grid position of the last mouse press. It is the origin for the drag threshold in
    ''' dgDokumente_MouseMove.
    ''' </summary>
    Private m_LastMouseClickPos As Point
    ''' <summary>
    ''' Backing field for DocAssignPrimaryKey. Nothing means the RKV_ID is used.
    ''' </summary>
    Private _DocAssignPrimaryKey As Object

    Public Property DocServerPath() As String
        Get
            Return m_DocServerPath
        End Get
        Set(ByVal value As String)
            m_DocServerPath = value
        End Set
    End Property

    Public Property DocServerVerifyPath() As String
        Get
            Return m_DocServerVerifyPath
        End Get
        Set(ByVal value As String)
            m_DocServerVerifyPath = value
        End Set
    End Property

    Public Property DocServerTimeOut() As Integer
        Get
            Return m_DocServerTimeOut
        End Get
        Set(ByVal value As Integer)
            m_DocServerTimeOut = value
        End Set
    End Property

    Public Property DocServerUse() As Boolean
        Get
            Return m_DocServerUse
        End Get
        Set(ByVal value As Boolean)
            m_DocServerUse = value
        End Set
    End Property

    ''' <summary>
    ''' The visibility and header properties pass straight through to the designer columns, so they
    ''' can be set any time after construction.
    ''' </summary>
    Public Property ShowAZColumn() As Boolean
        Get
            Return colAZ.Visible
        End Get
        Set(ByVal value As Boolean)
            colAZ.Visible = value
        End Set
    End Property

    Public Property ShowDatumVertragColumn() As Boolean
        Get
            Return colDatVertrag.Visible
        End Get
        Set(ByVal value As Boolean)
            colDatVertrag.Visible = value
        End Set
    End Property

    Public Property ShowDatumBeginColumn() As Boolean
        Get
            Return colDatBeginn.Visible
        End Get
        Set(ByVal value As Boolean)
            colDatBeginn.Visible = value
        End Set
    End Property

    Public Property ShowDatumEndColumn() As Boolean
        Get
            Return colDatEnde.Visible
        End Get
        Set(ByVal value As Boolean)
            colDatEnde.Visible = value
        End Set
    End Property

    Public Property ShowDatumErinnerungColumn() As Boolean
        Get
            Return colDatErinner.Visible
        End Get
        Set(ByVal value As Boolean)
            colDatErinner.Visible = value
        End Set
    End Property

    Public Property ShowEntfernenColumn() As Boolean
        Get
            Return colDel.Visible
        End Get
        Set(ByVal value As Boolean)
            colDel.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides both ways of adding documents together: the button and the drop panel.
    ''' </summary>
    Public Property ShowAddLink() As Boolean
        Get
            Return cmdDocAdd.Visible
        End Get
        Set(ByVal value As Boolean)
            cmdDocAdd.Visible = value
            DragDropPanel.Visible = value
        End Set
    End Property

    Public Property UseExtensions() As List(Of String)
        Get
            Return m_UseExtension
        End Get
        Set(ByVal value As List(Of String))
            m_UseExtension = value
        End Set
    End Property


    Public Property ColumnAzHeader As String
        Get
            Return colAZ.HeaderText
        End Get
        Set(ByVal value As String)
            colAZ.HeaderText = value
        End Set
    End Property

    Public Property ColumnDatumVertrag As String
        Get
            Return colDatVertrag.HeaderText
        End Get
        Set(ByVal value As String)
            colDatVertrag.HeaderText = value
        End Set
    End Property

    Public Property ColumnDatumBegin As String
        Get
            Return colDatBeginn.HeaderText
        End Get
        Set(ByVal value As String)
            colDatBeginn.HeaderText = value
        End Set
    End Property

    Public Property ColumnDatumEnd As String
        Get
            Return colDatEnde.HeaderText
        End Get
        Set(ByVal value As String)
            colDatEnde.HeaderText = value
        End Set
    End Property

    Public Property ColumnDatumErinnerung As String
        Get
            Return colDatErinner.HeaderText
        End Get
        Set(ByVal value As String)
            colDatErinner.HeaderText = value
        End Set
    End Property

    ''' <summary>
    ''' Setting True clears ReadOnly so the name column becomes editable. The getter returns the
    ''' ReadOnly flag itself.
    ''' </summary>
    Public Property AllowChangeBezeichnung() As Boolean
        Get
            Return colBez.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            colBez.ReadOnly = Not value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as AllowChangeBezeichnung, applied to the AZ column.
    ''' </summary>
    Public Property AllowChangeAZ() As Boolean
        Get
            Return colAZ.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            colAZ.ReadOnly = Not value
        End Set
    End Property

    ''' <summary>
    ''' Takes effect at the next FillDocList. See m_MaxCatId for the meaning of -1.
    ''' </summary>
    Public Property MaxCatId() As Integer
        Get
            Return m_MaxCatId
        End Get
        Set(ByVal value As Integer)
            m_MaxCatId = value
        End Set
    End Property

    ''' <summary>
    ''' Dokumentenlaufzeit (DateTime die für neue Dokumente übernommen werden, die Laufzeit-Jahre der angezeig ten Dokumente anzeigen)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DokLaufzeit() As Dokumentenlaufzeit
        Get
            Return m_DokLaufzeit
        End Get
        Set(ByVal value As Dokumentenlaufzeit)
            m_DokLaufzeit = value
        End Set
    End Property

    Public Property ZusaetzlicheDokumente() As List(Of Integer)
        Get
            Return m_ListOfDoks
        End Get
        Set(ByVal value As List(Of Integer))
            m_ListOfDoks = value
        End Set
    End Property

    Public Property UseDatabaseForDocuments() As Boolean
        Get
            Return m_UseDatabase
        End Get
        Set(ByVal value As Boolean)
            m_UseDatabase = value
        End Set
    End Property

    Public Property ShowAlleDokumenteZurLiegenschaft() As Boolean
        Get
            Return m_ShowAlleDokumenteZurLiegenschaft
        End Get
        Set(ByVal value As Boolean)
            m_ShowAlleDokumenteZurLiegenschaft = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the shared field, so every instance sees the same value.
    ''' </summary>
    Property UploadedDokument() As Document
        Get
            Return m_UploadedDokument
        End Get
        Set(value As Document)
            m_UploadedDokument = value
        End Set
    End Property

    Public Property SelectedDokID() As Integer
        Get
            Return m_SelectedDocID
        End Get
        Set(ByVal value As Integer)
            m_SelectedDocID = value
        End Set
    End Property

    Public Property AddSchlagwort() As String
        Get
            Return m_AddSchlagwort
        End Get
        Set(ByVal value As String)
            m_AddSchlagwort = value
        End Set
    End Property

    Public Property DefaultSchlagwort() As String
        Get
            Return m_Defaultschlagwort
        End Get
        Set(ByVal value As String)
            m_Defaultschlagwort = value
        End Set
    End Property

    Public Property MehrfachAnzeigeWords() As String
        Get
            Return m_MehrfachAnzeigeWords
        End Get
            Set(ByVal value As String)
                m_MehrfachAnzeigeWords = value
            End Set
    End Property

    Public Property RemovedDokIDs() As List(Of Integer)
        Get
            Return m_RemovedDokIDs
        End Get
        Set(ByVal value As List(Of Integer))
            m_RemovedDokIDs = value
        End Set
    End Property

    ''' <summary>
    ''' Wird dieses Property angegeben, so werden die Information in ixfms anhand des DocumentAssignModus verknüpft.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DocAssignPrimaryKey As Object
        Get
            ' Falls back to m_RKV_ID when no key was set, so assignments are keyed by the RKV_ID
            ' by default.
            Return If(_DocAssignPrimaryKey, m_RKV_ID)
        End Get
        Set(ByVal value As Object)
            _DocAssignPrimaryKey = value
        End Set
    End Property

    ''' <summary>
    ''' zusätzliche IDs, die beim Abfragen der Dokumente berücksichtigt werden sollen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ZusaetzlicheRkvIds() As List(Of String)
        Get
            Return m_ZusaetzlicheRkvIds
        End Get
        Set(ByVal value As List(Of String))
            m_ZusaetzlicheRkvIds = value
        End Set
    End Property

    ''' <summary>
    ''' Base constructor; every other overload chains here. The signing button, the column
    ''' generation setting and the default m_EnableMove all come from this one.
    ''' </summary>
    Public Sub New(ByVal dsixfms As XMLStructure.TORTERIODataSource, ByVal PluginManager As PlugInLib.PlugInManager, ByVal CatId As Integer, ByVal WID As Integer, ByVal RKV_Id As String, ByVal Write As Boolean)
        InitializeComponent()

        m_ds = dsixfms
        m_PluginManager = PluginManager
        m_CatID = CatId
        m_WID = WID
        m_RKV_ID = RKV_Id
        m_EnableMove = True
        m_AllowWrite = Write
        ' The signature query button appears only when this setting is True; a missing setting
        ' counts as False.
        cmdQuerySignatures.Visible = PropertyService.Get(Of Boolean)("RKVView.Documents.Signing.EnableSigning", False)

        ' The columns come from the designer. With auto generation off, the query's helper columns
        ' (sort keys, PNRs, placeholders) never show up as extra grid columns.
        dgDoc.AutoGenerateColumns = False

    End Sub

    ''' <summary>
    ''' Same as the base overload, but lets the caller switch moving off.
    ''' </summary>
    Public Sub New(ByVal dsixfms As XMLStructure.TORTERIODataSource, ByVal PluginManager As PlugInLib.PlugInManager, ByVal CatId As Integer, ByVal WID As Integer, ByVal RKV_Id As String, ByVal EnableMove As Boolean, ByVal Write As Boolean)
        Me.New(dsixfms, PluginManager, CatId, WID, RKV_Id, Write)
        m_EnableMove = EnableMove
    End Sub

    ''' <summary>
    ''' Adds a fixed root folder for documents added through this form.
    ''' </summary>
    Public Sub New(ByVal dsixfms As XMLStructure.TORTERIODataSource, ByVal PluginManager As PlugInLib.PlugInManager, ByVal CatId As Integer, ByVal WID As Integer, ByVal RKV_Id As String, ByVal Write As Boolean, fixedDocumentPath As String)
        Me.New(dsixfms, PluginManager, CatId, WID, RKV_Id, Write)
        m_FixedDocumentPath = fixedDocumentPath
    End Sub

    ''' <summary>
    ''' Adds extra id lists to the list query. It chains through the fixed-path overload.
    ''' </summary>
    Public Sub New(ByVal dsixfms As XMLStructure.TORTERIODataSource, ByVal PluginManager As PlugInLib.PlugInManager, ByVal CatId As Integer, ByVal WID As Integer, ByVal RKV_Id As String, Write As Boolean, fixedDocumentPath As String, extraRkvIds As IEnumerable(Of String), extraCatIds As IEnumerable(Of Integer), extraWordIds As IEnumerable(Of Integer))
        Me.New(dsixfms, PluginManager, CatId, WID, RKV_Id, Write, fixedDocumentPath)
        m_ExtraRkvIds = extraRkvIds
        m_ExtraCatIds = extraCatIds
        m_ExtraWordIds = extraWordIds
    End Sub

    ''' <summary>
    ''' Adds a subfolder name (m_Directory) that is applied to new documents.
    ''' </summary>
    Public Sub New(ByVal dsixfms As XMLStructure.TORTERIODataSource, ByVal PluginManager As PlugInLib.PlugInManager, Directory As String, ByVal CatId As Integer, ByVal WID As Integer, ByVal RKV_Id As String, ByVal Write As Boolean)
        Me.New(dsixfms, PluginManager, CatId, WID, RKV_Id, Write)
        m_Directory = Directory
    End Sub

    Private Sub FDoc_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try


            ' The year combo column gets its list before FillDocList binds the rows, so stored
            ' year values can be matched against it.
            LoadcomboJahr()

            FillDocList()

            ' Read-only mode: adding, dropping and deleting are switched off and the close button
            ' is relabelled.
            If Not m_AllowWrite Then
                cmdClose.Text = "Schließen"
                cmdDocAdd.Enabled = False
                DragDropPanel.Enabled = False
                colDel.Visible = False
                m_EnableMove = False

            End If

            ' The expired-documents checkbox only makes sense while a runtime filter is active.
            If m_DokLaufzeit IsNot Nothing AndAlso m_DokLaufzeit.UseDokumentenLaufzeit Then
                chkAbgelaufene.Visible = m_DokLaufzeit.UseDokumentenLaufzeit
            Else
                chkAbgelaufene.Visible = False
            End If

            ' disable 'Von Zwischenablage zuweisen...', 
            ' when the module uses a DocumentAssignType that has not implemented this function yet ...
            mnuAddFromClip.Enabled = (mnuAddFromClip.Enabled AndAlso DocAssignType <> DocumentAssignType.None)
            ' The previous line ANDs with the entry's current state, so the entry can also arrive
            ' disabled from the designer. Either way, the tooltip explains it as unsupported in
            ' this module.
            If mnuAddFromClip.Enabled = False Then
                mnuAddFromClip.ToolTipText = "In diesem Modul wird die Zuweisung aus der Zwischenablage nicht unterstützt"
            End If

            dgDoc.ShowCellToolTips = True

        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler " & ex.Message, ex)
        End Try

    End Sub
    ''' <summary>
    ''' laden der Dokumente der Liegenschaft
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FillDocList()

        ' Without a data source nothing is queried, and the grid keeps whatever it showed before.
        If Not m_ds Is Nothing Then
            Try
                Dim Sql As String

                ' Base query: one row per document, with its category name and the last-change
                ' user from t_doc_bin and ixuser. Each date column has a companion *Sort column
                ' converted by FromX8Date_DDMMYYYY, which header clicks sort on instead of the
                ' displayed text. The empty literal columns are placeholders that are filled per
                ' row from the reminder layer further down.
                Sql = "SELECT T_DOC_EXT.CategoryId,T_DOC_EXT.WID,T_DOC_EXT.DocId,T_DOC_EXT.RKV_ID,T_DOC_EXT.AZ,T_DOC_EXT.Bezeichnung, T_DOC_EXT.Datum_Vertrag,
					T_DOC_EXT.Datum_Beginn, T_DOC_EXT.Datum_Ende, T_DOC_EXT.Datum_Erinnerung, ixDoc.Name, ixDoc.Path, ixDoc.Ext, ixDoc.Tooltip,
					DocCat.ProvidedName,FirmenID,'...' as FirmaAuswahl,T_DOC_EXT.schlagwoerter,T_DOC_EXT.Schlagwoerter2
					,LaufzeitVon,LaufzeitBis,year(laufzeitvon) as jahr
					,'' as EmailZusaetzliche,'' as EmailZusaetzlichePNR,'' Person1, dbin.chdat, ixu.name as chuser,
					dbo.FromX8Date_DDMMYYYY(datum_vertrag) as datum_vertragSort,
					dbo.FromX8Date_DDMMYYYY(Datum_Beginn) as datum_BeginnSort,
					dbo.FromX8Date_DDMMYYYY(datum_ende) as datum_EndeSort,
					dbo.FromX8Date_DDMMYYYY(Datum_Erinnerung) as datum_ErinnerungSort
					FROM T_DOC_EXT
					INNER JOIN ixDoc ON T_DOC_EXT.DocID = ixDoc.ID 
					INNER JOIN T_DOC_CAT as DocCat ON T_DOC_EXT.CategoryId=DocCat.CategoryId
					left join t_doc_bin dbin on dbin.docid = t_doc_ext.docid
					left join ixuser ixu on ixu.id = dbin.chuid "

                ' Collects the WIDs named in MehrfachAnzeigeWords as a comma-separated list.
                Dim Condition As String = ""

                ' Example: '3,17;3,22;' splits into '3,17', '3,22' and a trailing empty entry. The
                ' first two add 17 and 22, and the empty one is skipped because its first part is
                ' empty, which leaves '17,22'. CInt throws on non-numeric text, so only numbers
                ' reach the SQL, and the error surfaces through the Catch below.
                If MehrfachAnzeigeWords <> String.Empty Then
                    Dim WordArr = MehrfachAnzeigeWords.ToString.Split(";")
                    For Each Row In WordArr
                        Dim RowArr = Row.Split(",")
                        If RowArr(0) <> String.Empty Then
                            Condition &= CInt(RowArr(1)) & ","
                        End If
                    Next
                    Condition = Condition.TrimEnd(",")

                End If
                Dim RkvIdCondition As String = ""
                Dim rkvIdParams As New List(Of DbParameter)
                ' With extra RKV_IDs, the own id is ORed with an IN list of numbered parameters.
                ' The null-conditional Count makes a Nothing list behave like an empty one.
                If m_ZusaetzlicheRkvIds?.Count > 0 Then
                    Dim rkvIdNames As New List(Of String)
                    For i As Integer = 0 To m_ZusaetzlicheRkvIds.Count - 1
                        rkvIdNames.Add("@zrkvid" & i)
                        rkvIdParams.Add(m_ds.GetNewParameter("zrkvid" & i, m_ZusaetzlicheRkvIds(i)))
                    Next
                    ' With ShowAlleDokumenteZurLiegenschaft the RKV_ID is matched as a prefix
                    ' (LIKE @rkvid + '%'), so documents of every id that starts with m_RKV_ID are
                    ' included; otherwise only an exact match counts.
                    RkvIdCondition &= $"(T_DOC_EXT.RKV_ID { If(m_ShowAlleDokumenteZurLiegenschaft, "like @rkvid + '%'", "=@rkvid") } or T_DOC_EXT.RKV_ID in ({String.Join(",", rkvIdNames)}))" & vbNewLine
                Else
                    RkvIdCondition &= $"T_DOC_EXT.RKV_ID { If(m_ShowAlleDokumenteZurLiegenschaft, "like @rkvid + '%'", "=@rkvid") }" & vbNewLine
                End If

                ' In multi-word mode the WID must be in the parsed list. @wid is still passed but
                ' is not referenced then.
                RkvIdCondition &= $"And T_DOC_EXT.CategoryId=@catid AND T_DOC_EXT.WID {If(MehrfachAnzeigeWords <> String.Empty, "IN (" & Condition & ") ", "=@wid")}" & vbNewLine

                ' The fragment from FMDocuments is appended after the main group inside one more
                ' pair of parentheses, giving the shape ((main) extra).
                Dim extraCondition As String = FMDocuments.GetDocumentExtraSqlCondition("t_doc_ext", m_ExtraRkvIds, m_ExtraCatIds, m_ExtraWordIds)
                RkvIdCondition = $"(({RkvIdCondition}) {extraCondition})"
                Dim assignPrimaryKeyCondition As String = ""

                ' Maps DocId to its assignment id. When a document is assigned several times
                ' across the queried WIDs, only the first assignment found is kept.
                Dim docAssigns = New Dictionary(Of Integer, Integer) 'Key=DocID, Value=AssignId
                If DocAssignType <> DocumentAssignType.None Then
                    Dim assignDocIds As String = ""
                    'Bei mehrfachanzeige kommt keine wid vorher...
                    Dim aWordIds = If(MehrfachAnzeigeWords <> String.Empty, Condition.Split(",").ToArray(), {m_WID.ToString()})
                    For Each sWordId In aWordIds
                        Dim docAssignsWithCatId = FMDocuments.SelectDocumentAssignsWithCatId(m_ds, DocAssignType, DocAssignPrimaryKey, m_CatID, CType(sWordId, Integer))
                        For Each docAssign In docAssignsWithCatId
                            assignDocIds &= docAssign.DocId.ToString() & ","
                            If Not docAssigns.ContainsKey(docAssign.DocId) Then
                                docAssigns.Add(docAssign.DocId, docAssign.Id)
                            End If
                        Next
                    Next
                    ' Assigned documents are ORed into the result, so they appear even when their
                    ' own RKV_ID, category or WID would not match.
                    If assignDocIds <> String.Empty Then
                        assignPrimaryKeyCondition = "T_DOC_EXT.DocId in (" & assignDocIds.TrimEnd(",") & ")"
                    End If
                End If


                If assignPrimaryKeyCondition <> String.Empty Then
                    RkvIdCondition = "((" & RkvIdCondition & ") OR " & assignPrimaryKeyCondition & ")"
                End If

                Sql &= "WHERE " & RkvIdCondition & vbNewLine

                ' Runtime filter: unless expired documents are requested, a row is kept only when
                ' its runtime covers the selected year. A null start or end counts as open, so for
                ' a selected year Y, a start year at most Y and an end year at least Y both pass.
                If Not m_DokLaufzeit Is Nothing AndAlso m_DokLaufzeit.UseDokumentenLaufzeit Then
                    If Not chkAbgelaufene.Checked Then
                        Sql &= " and (year(LaufzeitVon) <=  " & m_DokLaufzeit.Jahr & " or LaufzeitVon is null)" & vbNewLine
                        Sql &= " and (year(LaufzeitBis) >=  " & m_DokLaufzeit.Jahr & " or LaufzeitBis is null)" & vbNewLine
                    End If

                End If
                ' Appended after the whole WHERE group, so it also limits assigned documents.
                If m_MaxCatId > -1 Then
                    Sql &= " AND T_DOC_EXT.CategoryId < " & m_MaxCatId
                End If

                ' Parameter names must match the @rkvid, @catid, @wid and @zrkvidN placeholders
                ' above. The numbered ones are appended last.
                Dim params As New List(Of DbParameter)
                params.Add(m_ds.GetNewParameter("rkvid", m_RKV_ID))
                params.Add(m_ds.GetNewParameter("catid", m_CatID))
                params.Add(m_ds.GetNewParameter("wid", m_WID))
                params.AddRange(rkvIdParams)

                Dim tb As DataTable = m_ds.RunQuery(Sql, params.ToArray)

                ' Columns filled in memory rather than by the query. They are added before the
                ' loop so each row can be written.
                tb.Columns.Add("EMail", GetType(String))
                tb.Columns.Add("IsAssign", GetType(Boolean))
                tb.Columns.Add("AssignId", GetType(Integer))
                tb.Columns.Add("Person1PNR", GetType(String))

                For Each row As DataRow In tb.Rows
                    ' Reminder data is looked up per document by category name, area, DocId and
                    ' RKV_ID. Rows without a reminder keep the empty placeholder values.
                    Dim aTermin = FMTerminLayer.LoadDateValues(m_ds, row("ProvidedName") & "", TerminBereich, row("docid"), row("rkv_id"))
                    If Not aTermin Is Nothing Then
                        row("EMail") = aTermin.Email1
                        row("EMailZusaetzliche") = aTermin.Email2
                        row("EMailZusaetzlichePNR") = aTermin.Person2
                        row("Person1PNR") = aTermin.Person1
                        ' Person1 holds the ident resolved from the stored PNR, while Person1PNR
                        ' keeps the PNR itself.
                        row("Person1") = FMCommon.GetIdentFromPNR(m_ds, aTermin.Person1)

                    End If
                    ' IsAssign later decides in the delete handler whether only the assignment or
                    ' the document itself is removed. AssignId is DBNull for rows that are not
                    ' assigned.
                    row("IsAssign") = docAssigns.ContainsKey(row("DocId"))
                    row("AssignId") = If(docAssigns.ContainsKey(row("DocId")), docAssigns.Item(CType(row("DocId"), Integer)), DBNull.Value)
                Next

                ' From here on, any row change enables cmdSave through DocTableChanged. Each
                ' reload attaches the handler to its own new table.
                AddHandler tb.RowChanged, AddressOf DocTableChanged

                LoadBerechtigung()

                ' AcceptChanges marks the freshly filled rows as unchanged, so
                ' SaveChangedDocDates(True) skips them until they are edited. cmdSave is disabled
                ' afterwards so the form starts with no pending edits.
                tb.AcceptChanges()
                cmdSave.Enabled = False

                dgDoc.DataSource = tb

                ' Every non-matching row is explicitly deselected, so only the preselected
                ' document stays highlighted.
                If m_SelectedDocID <> 0 Then
                    For Each row As DataGridViewRow In dgDoc.Rows
                        If row.Cells("colDocId").Value = m_SelectedDocID Then
                            row.Selected = True
                        Else
                            row.Selected = False
                        End If
                    Next
                End If

                'Check ob Berechtigung Firma ändern
                Dim tbeFirmen As DataTable = FMFirmen.GetAlleFirmenWoUserBerechtigt(m_ds, False, PlugInManager.Instance.SecurityProvider)

                ' An empty 'Keine Auswahl' entry is added so rows without a company still have
                ' something to display.
                FMCommon.InsertLeerzeileToDatatable(tbeFirmen, "FirmenID", "Firma", "Keine Auswahl")

                ' The combo shows the company name and stores FirmenID in the row, which
                ' SaveChangedDocDates writes back.
                Dim col As DataGridViewComboBoxColumn = dgDoc.Columns("colFirma")
                col.DisplayMember = "Firma"
                col.ValueMember = "FirmenID"
                col.DataSource = tbeFirmen

            Catch ex As Exception
                ' Any failure while loading, including SQL or conversion errors, is reported in a
                ' message box instead of being rethrown.
                MsgBox("Fehler beim Laden der Dokumente." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Dokumente...")
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Sets column visibility on every reload: the runtime columns follow DokLaufzeit, and the
    ''' company, keyword and edit columns follow m_AllowWrite.
    ''' </summary>
    Private Sub LoadBerechtigung()
        Try

            If Not m_DokLaufzeit Is Nothing AndAlso m_DokLaufzeit.UseDokumentenLaufzeit Then
                ' Whole-year mode shows a single year picker instead of the from/to dates.
                ' SaveChangedDocDates turns the chosen year back into a full-year runtime.
                If m_DokLaufzeit.GanzesJahr Then
                    Me.dgDoc.Columns("colLaufzeitVon").Visible = False
                    Me.dgDoc.Columns("colLaufzeitBis").Visible = False
                    Me.dgDoc.Columns("colJahr").Visible = True
                Else
                    Me.dgDoc.Columns("colJahr").Visible = False
                End If
            Else
                Me.dgDoc.Columns("colLaufzeitVon").Visible = False
                Me.dgDoc.Columns("colLaufzeitBis").Visible = False
                Me.dgDoc.Columns("colJahr").Visible = False
            End If

            Me.dgDoc.Columns("colFirmaAuswahl").Visible = m_AllowWrite
            Me.dgDoc.Columns("colEditSchlagwort").Visible = m_AllowWrite
            Me.dgDoc.Columns("colEditSchlagwoerter2").Visible = m_AllowWrite

            colEdit.Visible = m_AllowWrite

            Me.dgDoc.Columns("colDocId").Visible = True

        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler bei der Berechtigung " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the colJahr combo with a fixed range of years stored as strings. A stored year outside
    ''' that range has no matching entry.
    ''' </summary>
    Private Sub LoadcomboJahr()
        Try

            Dim col As DataGridViewComboBoxColumn = dgDoc.Columns("colJahr")
            col.DisplayMember = "jahr"
            col.ValueMember = "jahr"

            Dim table As DataTable = New DataTable
            table.Columns.Add("Jahr", GetType(String))

            ' 31 entries, one for each year in the loop range.
            For i = 2005 To 2035

                Dim row As DataRow = table.NewRow
                row("jahr") = i

                table.Rows.Add(row)

            Next

            col.DataSource = table

        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler beim Befüllen " & ex.Message, ex)

        End Try
    End Sub

    Private Sub cmdDocAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDocAdd.Click
        Try
            ' The add dialog takes category/WID pairs in the same 'cat,wid;' form as
            ' MehrfachAnzeigeWords; for example category 3 and WID 17 give '3,17;'. In multi-word
            ' mode the whole configured list is passed instead.
            Dim Word As String = m_CatID & "," & m_WID & ";"
            If MehrfachAnzeigeWords <> String.Empty Then
                Word = MehrfachAnzeigeWords
            End If
            Dim dokadd = New Documents.FDocAdd(m_ds, PlugInManager.Instance.SecurityProvider.CurrentUser, m_CatID & ";", Word, m_RKV_ID)
            dokadd.ZusaetzlicheDokumente = ZusaetzlicheDokumente

            ' Runtime defaults from DokLaufzeit prefill the dialog. DBNull values leave the
            ' dialog's own values untouched.
            If Not m_DokLaufzeit Is Nothing AndAlso Not IsDBNull(m_DokLaufzeit.DatumFrom) Then
                dokadd.datLZVon.Value = m_DokLaufzeit.DatumFrom()
            End If
            If Not m_DokLaufzeit Is Nothing AndAlso Not IsDBNull(m_DokLaufzeit.DatumTo) Then
                dokadd.datLZBis.Value = m_DokLaufzeit.DatumTo
            End If

            If DefaultSchlagwort <> String.Empty Then
                dokadd.SetSchlagwort(DefaultSchlagwort)
            End If
            dokadd.SelectedCategory = m_CatID
            If dokadd.ShowDialog() = DialogResult.OK Then
                m_DialogResult = DialogResult.OK
                ' The returned document is re-keyed to this form's RKV_ID with an empty sub key,
                ' whatever the dialog had set.
                Dim aDocument As Document = dokadd.Document
                aDocument.KeyType = DocumentHelper.DocumentKeyType.RKV
                aDocument.Sub_Key_Type = String.Empty
                aDocument.Sub_Key_Value = String.Empty
                aDocument.Key = m_RKV_ID

                ' Database storage is used when either the global DocumentHelper switch or this
                ' form's UseDatabaseForDocuments is on.
                If DocumentHelper.UseDatabaseDocuments OrElse UseDatabaseForDocuments Then
                    aDocument.DataType = DocumentHelper.DocumentDataType.Database
                End If
                If m_Directory <> String.Empty Then
                    aDocument.Directory = m_Directory
                End If
                ' With a fixed root, the destination becomes root, then m_Directory, then the
                ' source file name; for example root R, directory D and source a.pdf give
                ' R\D\a.pdf. Without a fixed root, RootFolder and DestFile stay as the dialog
                ' produced them.
                If m_FixedDocumentPath <> String.Empty Then
                    aDocument.RootFolder = m_FixedDocumentPath
                    If m_Directory <> String.Empty Then
                        aDocument.RootFolder = IO.Path.Combine(aDocument.RootFolder, m_Directory)
                    End If
                    aDocument.DestFile = IO.Path.Combine(aDocument.RootFolder, IO.Path.GetFileName(aDocument.SourceFile))
                End If


                DocumentHelper.AddDocument(aDocument, m_ds, PlugInManager.Instance, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

                ' Stored in the shared field before the list is reloaded.
                m_UploadedDokument = aDocument


                FillDocList()

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler beim hinzufügen eines Dokuments." & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub FDoc_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Every way of closing asks about pending edits while cmdSave is enabled. If CloseForm
        ' returns False, the close is cancelled.
        If cmdSave.Enabled Then
            e.Cancel = Not CloseForm()
        End If
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        ' CloseForm disables cmdSave when the user agrees to discard edits, so the FormClosing
        ' raised by Me.Close does not ask a second time.
        If CloseForm() Then

            Me.DialogResult = m_DialogResult
            Me.Close()

        End If
    End Sub

    Private Function CloseForm() As Boolean

        ' Returns True when closing may go ahead: always for read-only forms, for writable forms
        ' with nothing pending, and after the user confirms discarding edits. Only a No answer to
        ' that question returns False.
        If m_AllowWrite AndAlso cmdSave.Enabled AndAlso
            MsgBox("Wollen Sie das Fenster wirklich schließen, ohne die Änderungen zu speichern?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Schließen...") = MsgBoxResult.Yes Then

            cmdSave.Enabled = False
            CloseForm = True
        Else
            If m_AllowWrite AndAlso Not cmdSave.Enabled Then
                CloseForm = True
            Else
                If Not m_AllowWrite Then
                    CloseForm = True
                Else
                    CloseForm = False
                End If
            End If

        End If

    End Function
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        ' Saves with messages, so only rows that are Modified or Added are written.
        SaveChangedDocDates(True)

    End Sub


    Private Sub DocTableChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Any row change in the bound table enables saving, but only on writable forms.
        cmdSave.Enabled = m_AllowWrite
    End Sub

    Private Sub dgDoc_CellValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgDoc.CellValueChanged
        ' Same rule as DocTableChanged, for values changed directly in grid cells.
        cmdSave.Enabled = m_AllowWrite
    End Sub

    Private Sub dgDoc_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgDoc.CellContentClick

        ' Header clicks (index -1) are ignored. The bound DataRowView gives access to query
        ' columns that the grid does not show.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim row As DataRowView = dgDoc.Rows(e.RowIndex).DataBoundItem

            Select Case dgDoc.Columns(e.ColumnIndex).Name
                Case colOpen.Name
                    DocumentHelper.OpenDocument(row("DocID"), m_ds)

                Case colEdit.Name
                    ' Waits for the editing process to exit, which blocks the form in the
                    ' meantime. Nothing means there is no process to wait for.
                    Dim p As Process = DocumentHelper.OpenDocumentForEdit(row("DocID"), m_ds)
                    If p IsNot Nothing Then
                        p.WaitForExit()
                    End If

                Case colDel.Name

                    ' IsAssign from FillDocList decides the action: an assigned row only loses its
                    ' assignment, while an own row deletes the document itself.
                    Dim assignExists As Boolean = CType(row("IsAssign"), Boolean)
                    Dim msg As String
                    If assignExists Then
                        msg = "Wollen Sie die Dokumentenzuweisung wirklich löschen?"
                    Else
                        msg = "Wollen Sie das Dokument wirklich löschen?"
                    End If

                    If MsgBox(msg, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Dokument löschen...") = MsgBoxResult.Yes Then
                        If Not m_ds Is Nothing Then

                            Try
                                If Not assignExists Then

                                    ' The grid row is removed and the id recorded only when
                                    ' RemoveDocument reports success, so a failed removal leaves
                                    ' the list as it was.
                                    Dim iDOKID As Integer = dgDoc.Rows(e.RowIndex).Cells(colDocId.Name).Value

                                    Dim success = DocumentHelper.RemoveDocument(m_ds, iDOKID, m_PluginManager)
                                    If success Then
                                        dgDoc.Rows.RemoveAt(e.RowIndex)
                                        m_RemovedDokIDs.Add(iDOKID)
                                        m_DialogResult = DialogResult.OK
                                    End If

                                Else
                                    ' Removing an assignment leaves m_DialogResult unchanged.
                                    FMDocuments.DeleteDocumentAssign(m_ds, row("AssignId"))
                                    dgDoc.Rows.RemoveAt(e.RowIndex)
                                End If

                            Catch ex As Exception
                                MsgBox("Fehler beim Löschen des Dokumentes." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Dokumente...")
                            End Try
                        Else
                            MsgBox("Datenquelle konnte nicht gefunden werden.", MsgBoxStyle.Exclamation, "Dokumente...")
                        End If
                    End If

                Case colFirmaAuswahl.Name
                    Dim aFDocFirmenAusw As New FDocFirmenAuswahl(m_ds)

                    aFDocFirmenAusw.StartPosition = FormStartPosition.CenterParent
                    aFDocFirmenAusw.ShowDialog()

                    ' The company picker's pFirmenID stays -1 when nothing was chosen. A chosen id
                    ' is written into colFirma, which enables cmdSave through
                    ' dgDoc_CellValueChanged.
                    If aFDocFirmenAusw.pFirmenID > -1 Then
                        dgDoc.Rows(e.RowIndex).Cells("colFirma").Value = aFDocFirmenAusw.pFirmenID
                    End If
                Case colEditSchlagwort.Name
                    ' Pending edits are saved silently first, because the FillDocList after the
                    ' dialog replaces the bound table and would otherwise discard them. With
                    ' MitMeldung False, every bound row is written, not only changed ones.
                    SaveChangedDocDates(False)
                    Dim selectedRow = dgDoc.Rows(e.RowIndex)
                    Dim aFDocAddSchlagwort As New FDocAddSchlagwort(m_ds, selectedRow.Cells(colDocId.Name).Value, selectedRow.Cells(colBez.Name).Value.ToString, selectedRow.Cells(colAZ.Name).Value.ToString, enumSchlagwort.Schlagwort)
                    aFDocAddSchlagwort.StartPosition = FormStartPosition.CenterParent
                    aFDocAddSchlagwort.ShowDialog()
                    FillDocList()
                Case colEditSchlagwoerter2.Name
                    SaveChangedDocDates(False)
                    Dim selectedRow = dgDoc.Rows(e.RowIndex)
                    Dim aFDocAddSchlagwort2 As New FDocAddSchlagwort(m_ds, selectedRow.Cells(colDocId.Name).Value, selectedRow.Cells(colBez.Name).Value.ToString, selectedRow.Cells(colAZ.Name).Value.ToString, enumSchlagwort.Schlagwort2)
                    aFDocAddSchlagwort2.StartPosition = FormStartPosition.CenterParent
                    aFDocAddSchlagwort2.ShowDialog()
                    FillDocList()
                Case colIPA.Name
                    ' The selector starts from the row's stored PNR list for additional
                    ' recipients. On OK, both the resolved e-mail text and the PNRs are written
                    ' back for SaveChangedDocDates to use.
                    Dim rowViewe As DataRowView = dgDoc.Rows(e.RowIndex).DataBoundItem

                    Dim ipax As New Persons.PersonSelector(rowViewe("EMailZusaetzlichePNR"), 10, m_ds, Persons.PersonSelector.FormContent.IPA_External, Persons.PersonSelector.FormInitialState.IPA, Persons.PersonSelector.ExternalActions.SelectAddRemove, Nothing)

                    If ipax.ShowSelector(Nothing) = DialogResult.OK Then
                        dgDoc.Rows(e.RowIndex).Cells("colEmailZusatz").Value = FMCommon.GetEmailFromPNR(m_ds, ipax.PNRs, False, "")
                        dgDoc.Rows(e.RowIndex).Cells("colEmailZusatzPNR").Value = ipax.PNRs

                    End If
                Case colPerson1Btn.Name
                    ' Starts from the row's Person1 value and, on OK, stores the ident and the PNR
                    ' in separate cells.
                    Dim rowViewe As DataRowView = dgDoc.Rows(e.RowIndex).DataBoundItem

                    Dim ipax As New Persons.PersonSelector(rowViewe("Person1"), 1, m_ds, Persons.PersonSelector.FormContent.IPA_External, Persons.PersonSelector.FormInitialState.IPA, Persons.PersonSelector.ExternalActions.SelectAddRemove, Nothing)

                    If ipax.ShowSelector(Nothing) = DialogResult.OK Then
                        dgDoc.Rows(e.RowIndex).Cells("colPerson1").Value = FMCommon.GetIdentFromPNR(m_ds, ipax.PNRs)
                        dgDoc.Rows(e.RowIndex).Cells("colPerson1PNR").Value = ipax.PNRs


                    End If
            End Select

        End If

    End Sub
    ''' <summary>
    ''' Writes grid rows back one by one: the T_DOC_EXT fields, the ixDoc name and tooltip, and the
    ''' reminder entry. With MitMeldung True only Modified or Added rows are written and a result
    ''' message follows; with False every bound row is written and no message appears. A failing row
    ''' does not stop the loop.
    ''' </summary>
    Private Sub SaveChangedDocDates(ByVal MitMeldung As Boolean)


        If Not m_ds Is Nothing Then

            ' Turns False on a validation problem and is never reset. Every later row in the same
            ' pass then skips its update, the final message is suppressed, and cmdSave stays
            ' enabled.
            Dim bMoreInfo As Boolean
            bMoreInfo = True
            Dim saveErr As Exception = Nothing

            For Each row As DataGridViewRow In dgDoc.Rows

                ' Only rows bound to a DataRowView are processed.
                If row.DataBoundItem.GetType Is GetType(DataRowView) Then
                    Dim drv As DataRowView = row.DataBoundItem

                    If drv.Row.RowState <> DataRowState.Modified AndAlso _
            drv.Row.RowState <> DataRowState.Added AndAlso MitMeldung Then
                        GoTo NextRow
                    End If

                    Dim r As DataRow = drv.Row
                    Try


                        ' Validation: a row with a reminder date needs a main or an additional
                        ' e-mail. Rows without a reminder date always pass; a row with a date
                        ' passes unless both Email and EmailZusaetzliche are empty.
                        If Not ((r("datum_erinnerung").ToString = String.Empty OrElse r("email").ToString = String.Empty) AndAlso r("emailzusaetzliche").ToString = String.Empty) OrElse r("datum_erinnerung").ToString = String.Empty Then

                            Dim params As New List(Of DbParameter)

                            Dim sSql As String = "UPDATE T_DOC_EXT SET Bezeichnung=@bez,AZ=@az,Datum_Vertrag=@DatVertrag, Datum_Beginn=@DatBeginn, DATUM_Ende=@DatEnde," & vbNewLine
                            sSql &= "Datum_Erinnerung=@daterinner" & vbNewLine

                            ' A FirmenID of DBNull or 0 resets the stored company to -1. Only a
                            ' real id is bound as @Firma further down.
                            If Not IsDBNull(r("FirmenID")) AndAlso r("FirmenID") <> 0 Then
                                sSql &= ",FirmenID=@Firma" & vbNewLine
                            Else
                                sSql &= ",FirmenID = -1" & vbNewLine 'Firma zurücksetzen!
                            End If


                            If Not m_DokLaufzeit Is Nothing AndAlso m_DokLaufzeit.UseDokumentenLaufzeit Then


                            

                                ' A runtime that ends before it starts blocks the update for this
                                ' row and for all later rows of this pass, although the statement
                                ' is still built.
                                If Not IsDBNull(r("laufzeitvon")) AndAlso Not IsDBNull(r("laufzeitbis")) Then
                                    If r("laufzeitbis") < r("laufzeitvon") Then
                                        MsgBox("""Laufzeit von"" darf nicht größer als ""Laufzeit bis"" sein", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                                        bMoreInfo = False
                                    End If

                                End If

                                ' Whole-year mode writes the first and the last day of the chosen
                                ' year. Otherwise LaufzeitVon is written only when set, and
                                ' LaufzeitBis is cleared to null when empty.
                                If m_DokLaufzeit.GanzesJahr Then
                                    sSql &= ",LaufzeitVon=@LaufzeitVon" & vbNewLine
                                    Dim iLaufzeitVon As New DateTime(r("jahr"), 1, 1)
                                    params.Add(m_ds.GetNewParameter("laufzeitVon", iLaufzeitVon))
                                Else
                                    If Not IsDBNull(r("Laufzeitvon")) Then
                                        sSql &= ",LaufzeitVon=@LaufzeitVon" & vbNewLine
                                        params.Add(m_ds.GetNewParameter("laufzeitVon", r("LaufzeitVon")))
                                    End If
                                End If

                                If m_DokLaufzeit.GanzesJahr Then
                                    sSql &= ",LaufzeitBis=@LaufzeitBis" & vbNewLine
                                    Dim iLaufzeitbis As New DateTime(r("jahr"), 12, 31)
                                    params.Add(m_ds.GetNewParameter("LaufzeitBis", iLaufzeitbis))
                                Else
                                    If Not IsDBNull(r("laufzeitbis")) Then
                                        sSql &= ",LaufzeitBis=@LaufzeitBis" & vbNewLine
                                        params.Add(m_ds.GetNewParameter("LaufzeitBis", r("LaufzeitBis")))
                                    Else
                                        sSql &= ",LaufzeitBis = null" & vbNewLine
                                    End If

                                End If

                            End If

                            If bMoreInfo Then
                                sSql &= "WHERE docid=@docid"


                                ' Maps each date column to its parameter name, so all four dates
                                ' go through the same normalisation before they are bound.
                                Dim colFilter As Dictionary(Of String, String) = New Dictionary(Of String, String) From {{"datum_vertrag", "datvertrag"}, {"Datum_Beginn", "DatBeginn"}, {"DATUM_Ende", "DatEnde"}, {"Datum_Erinnerung", "daterinner"}}

                                For Each propy As KeyValuePair(Of String, String) In colFilter
                                    'Datumsgreng abfangen!
                                    Dim aDatum As String = r(propy.Key)
                                    Dim aDtafinaled As Date
                                    If Not Date.TryParseExact(aDatum, "dd.MM.yyyy", System.Globalization.CultureInfo.CreateSpecificCulture("de-AT"), Globalization.DateTimeStyles.None, aDtafinaled) Then
                                        Date.TryParse(aDatum, aDtafinaled)
                                    End If
                                    Dim entry As String
                                    If aDtafinaled = Date.MinValue Then
                                        entry = ""
                                    Else
                                        entry = aDtafinaled.ToString("dd.MM.yyyy")
                                    End If

                                    params.Add(m_ds.GetNewParameter(propy.Value, entry))
                                Next

                                params.Add(m_ds.GetNewParameter("bez", r("bezeichnung").ToString))
                                params.Add(m_ds.GetNewParameter("az", r("az").ToString))
                                If Not IsDBNull(r("FirmenID")) AndAlso r("firmenID") <> 0 Then
                                    params.Add(m_ds.GetNewParameter("Firma", r("FirmenID").ToString))
                                End If
                                params.Add(m_ds.GetNewParameter("docid", r("docid").ToString))

                                m_ds.ExcecuteNonQuery(sSql, params.ToArray)

                                ' A fresh list is needed because the ixDoc statement has its own
                                ' parameters; reusing the old list would bind the T_DOC_EXT ones
                                ' as well.
                                params = New List(Of DbParameter)

                                'Dokument
                                sSql = "UPDATE ixDoc SET Name=@name,ToolTip=@tooltip,UId=@uid WHERE ID=@id " & vbNewLine
                                ' Name and tooltip are written back from the row, and UId is set
                                ' to the current user's id.
                                params.Add(m_ds.GetNewParameter("@name", r("Name")))
                                params.Add(m_ds.GetNewParameter("@tooltip", r("tooltip")))
                                params.Add(m_ds.GetNewParameter("@uid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID))
                                params.Add(m_ds.GetNewParameter("@id", r("docid")))

                                m_ds.RunQuery(sSql, params.ToArray)

                                ' --- document reminder
                                Dim ErinnerDat As String = ""

                                ' The reminder date is taken apart by position: characters 0-1 are
                                ' the day, 3-4 the month and the last four the year, so the text
                                ' must be in dd.MM.yyyy form. An empty value gives a Nullable
                                ' without value, meaning no reminder.
                                ErinnerDat = r("Datum_Erinnerung").ToString

                                Dim ErinnerDatNullable As New Nullable(Of DateTime)()
                                If (ErinnerDat <> String.Empty) Then
                                    ErinnerDatNullable = CType(New DateTime(CType(Microsoft.VisualBasic.Right(ErinnerDat, 4), Integer), CType(ErinnerDat.Substring(3, 2), Integer), CType(ErinnerDat.Substring(0, 2), Integer)), Nullable(Of DateTime))
                                End If

                                ' The description is the Bezeichnung followed by the AZ in
                                ' parentheses when the AZ is not empty. For example 'Vertrag' with
                                ' AZ '12' gives 'Vertrag (12)'; with an empty AZ it is just
                                ' 'Vertrag'.
                                Dim ErinnerBeschreibung As String = CType(r("bezeichnung").ToString + (If((If(CType(r("az").ToString, String), "")) <> String.Empty, " (" & CType(r("az"), String) & ")", "")), String)
                                ' The Termin is identified by category name, area, DocId and
                                ' RKV_ID, the same key FillDocList uses to load the reminder.
                                Dim t As Termin = New Termin(String.Empty, TerminName, CType(r("ProvidedName") & "", String), TerminBereich, CType(r("docid"), Integer), CType(r("rkv_id"), String), ErinnerDatNullable)
                                t.Beschreibung = ErinnerBeschreibung

                                t.Email1 = r("Email").ToString
                                t.Person2 = r("EMailZusaetzlichePNR").ToString
                                t.Person1 = r("Person1").ToString
                                ' Email2 is recomputed from the PNRs instead of being taken from
                                ' the displayed text.
                                t.Email2 = FMCommon.GetEmailFromPNR(m_ds, r("EMailZusaetzlichePNR").ToString, False, "")

                                'Erledigung von Termin korrekt übertragen
                                If Not IsDBNull(r("Datum_ende")) AndAlso r("datum_ende").ToString <> String.Empty Then
                                    ' A set end date is passed on as the completion timestamp in
                                    ' X14 form.
                                    t.ErledigungsDT = FMCommon.ToX14Date(r("Datum_ende"))
                                End If


                                ' The reminder layer is called three times in this order: the
                                ' event handler with the full Termin, SaveDates for date,
                                ' description and main e-mail, then UpdateTermin for the
                                ' additional recipients and persons.
                                FMTerminLayer.HandleTerminEvent(m_ds, t, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                FMTerminLayer.SaveDates(m_ds, CType(r("ProvidedName") & "", String), TerminBereich, r("docid"), r("rkv_id") & "", ErinnerDatNullable, TerminName, ErinnerBeschreibung, r("EMail").ToString)
                                FMTerminLayer.UpdateTermin(m_ds, r("ProvidedName").ToString, TerminBereich, CInt(r("docid")), t.Email2, "", t.Person1, t.Person2, "")
                                ' Any successfully saved row lets the caller see OK.
                                m_DialogResult = DialogResult.OK
                            End If
                        Else

                            ' The user may pick additional recipients right away. They are written
                            ' into the row, but this pass still skips the update, so a further
                            ' save is needed to store them.
                            If MsgBox("Wenn ein Erinnerungsdatum ausgefüllt ist, muss auch eine Emailadresse eingetragen sein" & vbCrLf & "Wollen Sie eine Person hinzufügen?", MsgBoxStyle.Information Or MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
                                Dim ipax As New FIPASelect(drv("EMailZusaetzlichePNR"), 10, m_ds, FIPASelect.FormContent.IPA_External, FIPASelect.FormInitialState.IPA, FIPASelect.ExternalActions.SelectAddRemove)

                                If ipax.ShowDialog() = DialogResult.OK Then
                                    drv("EmailZusaetzliche") = FMCommon.GetEmailFromPNR(m_ds, ipax.PNRs, False, "")
                                    drv("EmailZusaetzlichePNR") = ipax.PNRs

                                End If
                            End If
                            bMoreInfo = False

                        End If

                    Catch ex As Exception

                        ' Only the last error is kept, and the loop moves on to the next row.
                        saveErr = ex

                    End Try
                End If
NextRow:
            Next

            ' The success message and disabling cmdSave happen only with MitMeldung and no error.
            ' With MitMeldung False, cmdSave keeps its current state.
            If bMoreInfo Then
                If MitMeldung Then
                    If saveErr Is Nothing Then
                        MsgBox("Erfolgreich gespeichert!", MsgBoxStyle.Information, "Speichern...")

                        cmdSave.Enabled = False
                    Else
                        MsgBox("Fehler beim Speichern!" & vbCrLf & saveErr.Message, MsgBoxStyle.Critical, "Speichern...")

                    End If
                End If
            End If

        End If

    End Sub



    Private Sub dgDoc_RowContextMenuStripNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowContextMenuStripNeededEventArgs) Handles dgDoc.RowContextMenuStripNeeded

    End Sub

    ''' <summary>
    ''' Moves the document in the row whose index is stored in cmnuDocMove.Tag to the category in
    ''' the clicked item's Tag and the WID in its Name. With the document server enabled, the file
    ''' is first moved by a server job into the subfolder given by the owner item's Tag. The
    ''' database is then updated unless the server reports failure.
    ''' </summary>
    Private Sub MoveToDropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)

        Try

            ' The menu is hidden before the confirmation box appears.
            cmnuDocMove.Hide()

            If MsgBox("Sind Sie sicher, dass Sie dieses Dokument in die Unterkategorie " & e.ClickedItem.Text & " verschieben wollen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Dokument verschieben...") = MsgBoxResult.Yes Then

                ' The connection is opened explicitly for the raw DbCommand. It is closed again at
                ' the end, or in the Catch.
                m_ds.OpenConnection()
                Dim aCmd As DbCommand = m_ds.Connection.CreateCommand

                Dim iDocIDToMove As Integer = dgDoc.Rows(cmnuDocMove.Tag).Cells(colDocId.Name).Value
                Dim DocServerNewPath As String = String.Empty
                Dim MovedOnDocServer As Boolean = False

                If m_DocServerUse Then
                    ' The base folder is looked up for the first six characters of the RKV_ID; if
                    ' that yields an empty string, the full RKV_ID is tried.
                    Dim Path As String = CType(m_PluginManager.QueryInformation(m_RKV_ID.Substring(0, 6), "FMS Baum", "objman"), String)

                    If Path = String.Empty Then
                        Path = CType(m_PluginManager.QueryInformation(m_RKV_ID, "FMS Baum", "objman"), String)
                    End If

                    If Path <> String.Empty Then
                        Path = IO.Path.Combine(Path, e.ClickedItem.OwnerItem.Tag)

                        aCmd = m_ds.Connection.CreateCommand
                        ' The full source path is rebuilt from the ixDoc Path, Name and Ext, and
                        ' doubled backslashes are collapsed.
                        aCmd.CommandText = "SELECT Path + '\' + [Name] + '.' + Ext FROM ixDoc where id=" & iDocIDToMove

                        Dim SourcePath As String = CType(aCmd.ExecuteScalar, String)
                        SourcePath = SourcePath.Replace("\\", "\")
                        Dim NewPath As String = IO.Path.Combine(Path, IO.Path.GetFileName(SourcePath))

                        ' The folders are compared case-insensitively. If the target folder equals
                        ' the current one, no job is sent and only the category and WID are
                        ' updated.
                        If IO.Path.GetDirectoryName(SourcePath).ToUpper() <> IO.Path.GetDirectoryName(NewPath).ToUpper() Then

                            ' The job is written as XML into DocServerPath. FDocServerTimeout
                            ' receives the timeout and the result file with the same job file name
                            ' in DocServerVerifyPath.
                            Dim j As New DocServerLib.DocJob("Move", SourcePath, NewPath, IO.Path.GetFileName(SourcePath), True, TORTERIO.Utilites.Info.UserName, False, True)
                            j.ToXML(m_DocServerPath)
                            DocServerNewPath = NewPath

                            Dim t As New FDocServerTimeout(m_DocServerTimeOut, IO.Path.Combine(m_DocServerVerifyPath, j.JobFileName))

                            ' If no result arrives in time, the user is warned, but the database
                            ' is still updated, including the new path.
                            If t.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                                MsgBox("Dokumentenserver ist ausgelastet oder nicht gestartet! Das Dokument wurde eventuell nich verschoben am Server!", MsgBoxStyle.Exclamation, "")
                            Else
                                Dim j2 As DocServerLib.DocJob = DocServerLib.DocJob.FromXML(IO.Path.Combine(m_DocServerVerifyPath, j.JobFileName))

                                ' A failed job sets MovedOnDocServer, and the database update
                                ' below is then skipped.
                                If j2.JobStatus = "Failed" Then
                                    MsgBox("Der Auftrag am Dokumentenserver ist fehlgeschlagen!" & vbCrLf & j2.Reason, MsgBoxStyle.Critical, "")
                                    MovedOnDocServer = True
                                End If
                            End If

                        End If
                    End If
                End If
                ' Zero affected rows raises an error, which the Catch reports as a failed move.
                If Not MovedOnDocServer Then
                    aCmd.CommandText = "UPDATE T_DOC_EXT SET CategoryId=@catid, WID=@wid WHERE DocId=" & iDocIDToMove
                    aCmd.Parameters.Add(m_ds.GetNewParameter("catid", e.ClickedItem.Tag))
                    aCmd.Parameters.Add(m_ds.GetNewParameter("wid", e.ClickedItem.Name))
                    If aCmd.ExecuteNonQuery = 0 Then
                        Throw New InvalidOperationException("Dokument konnte nicht verschoben werden!")
                    Else
                        ' The ixDoc path changes only when a server job was sent, and it stores
                        ' the target folder, not the full file path.
                        If DocServerNewPath <> String.Empty Then
                            aCmd.Parameters.Clear()
                            aCmd.CommandText = "UPDATE ixDoc Set Path =@path WHERE Id=" & iDocIDToMove
                            aCmd.Parameters.Add(m_ds.GetNewParameter("path", IO.Path.GetDirectoryName(DocServerNewPath)))
                            If aCmd.ExecuteNonQuery = 0 Then
                                Throw New InvalidOperationException("Dokument konnte nicht verschoben werden!")
                            End If
                        End If

                    End If
                End If

                aCmd.Dispose()

                m_ds.CloseConnection()

                ' The reload drops the moved document from the list when it no longer matches the
                ' filter.
                FillDocList()

            End If

        Catch ex As Exception

            ' Also closes the connection when a command failed, since the normal path closes it
            ' only after all commands have run.
            If m_ds IsNot Nothing Then
                m_ds.CloseConnection()
            End If

            MsgBox("Fehler beim Verschieben des Dokuments!", MsgBoxStyle.Critical, "Dokument verschieben...")

        End Try

    End Sub

    Private Sub chkAbgelaufene_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAbgelaufene.CheckedChanged

        ' The expired filter is part of the SQL, so the list is queried again.
        FillDocList()

    End Sub

    Private Sub dgDoc_DataError(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgDoc.DataError
        ' Grid data errors, such as a cell value with no match in its combo list, are cancelled
        ' quietly instead of being reported.
        e.Cancel = True
    End Sub

    Private Sub dgDoc_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgDoc.CellMouseEnter
        Try

            ' Tooltips for the three action columns are set when the mouse enters one of their
            ' cells.
            If e.ColumnIndex >= 0 AndAlso e.RowIndex >= 0 Then
                If dgDoc.Columns(e.ColumnIndex).Name = "colOpen" Then
                    dgDoc.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = "Öffnen"
                ElseIf dgDoc.Columns(e.ColumnIndex).Name = "colEdit" Then
                    dgDoc.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = "Bearbeiten"
                ElseIf dgDoc.Columns(e.ColumnIndex).Name = "colDel" Then
                    dgDoc.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = "Löschen"
                End If
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler beim Tooltip setzen " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub ToolTip(ByVal e As DataGridViewCellEventArgs)

        ' Uses the image column's Description as the tooltip. The DirectCast fails for cells that
        ' are not image cells.
        Dim cel As DataGridViewImageCell = DirectCast(dgDoc.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewImageCell)
        Dim col As DataGridViewImageColumn = DirectCast(dgDoc.Columns(cel.ColumnIndex), DataGridViewImageColumn)

        cel.ToolTipText = col.Description

    End Sub

    Private Sub dgDoc_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles dgDoc.ColumnHeaderMouseClick
        Try

            ' Only date columns, whose names start with colDat, sort on click. The DataView is
            ' sorted by the companion '<DataPropertyName>Sort' column from the query, so a column
            ' bound to Datum_Beginn sorts by datum_BeginnSort. A first click, or a click after a
            ' descending sort, sorts ascending; otherwise it sorts descending, and the glyph is
            ' set to match.
            Dim dv As DataView = CType(dgDoc.DataSource, DataTable).DefaultView
            Dim iCol As DataGridViewColumn = dgDoc.Columns(e.ColumnIndex)


            If iCol.Name Like "colDat*" Then
                Dim sSortOrder As String
                Select Case iCol.HeaderCell.SortGlyphDirection
                    Case SortOrder.None, SortOrder.Descending
                        sSortOrder = " Asc"
                    Case Else
                        sSortOrder = " Desc"
                End Select
                dv.Sort = iCol.DataPropertyName & "Sort" & sSortOrder
                Select Case iCol.HeaderCell.SortGlyphDirection
                    Case SortOrder.None, SortOrder.Descending
                        iCol.HeaderCell.SortGlyphDirection = SortOrder.Ascending
                    Case Else
                        iCol.HeaderCell.SortGlyphDirection = SortOrder.Descending
                End Select

            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler bei der Sortierung " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub mnuAddFromClip_Click(sender As Object, e As EventArgs) Handles mnuAddFromClip.Click
        Try

            ' Refuses while edits are pending, because the reload after assigning would discard
            ' them.
            If cmdSave.Enabled Then
                MsgBox("Bitte speichern Sie zuerst ihre Änderungen!", MsgBoxStyle.Information, "Dokumente...")
                Return
            End If

            Dim UserId As Integer = PlugInManager.Instance.SecurityProvider.CurrentUser.ID

            ' DocAssignPrimaryKey falls back to m_RKV_ID, so this branch fails only when neither
            ' is set. The exception is caught below and shown.
            If Not DocAssignPrimaryKey Is Nothing Then
                Using aFClip As New FDocClip(m_ds, UserId)
                    Dim dlgResult = aFClip.ShowDialog()
                    If dlgResult = DialogResult.OK Then
                        For Each selectedClipId In aFClip.SelectedDocIds
                            Dim newAssign As New DocumentAssign
                            newAssign.DocId = selectedClipId
                            newAssign.AssignType = DocAssignType
                            newAssign.AssignKey = DocAssignPrimaryKey
                            newAssign.CategoryId = m_CatID
                            newAssign.WordId = m_WID
                            ' A result of 0 means no such assignment exists yet, so the same
                            ' document is never assigned twice for this key, category and WID.
                            If FMDocuments.ExistsDocumentAssign(m_ds, newAssign) = 0 Then
                                FMDocuments.InsertDocumentAssign(m_ds, newAssign, UserId)
                            End If
                        Next
                        FillDocList()
                    End If
                End Using
            Else
                Throw New NotImplementedException("Das Zuweisen aus der Zwischenablage wird in diesem Modul nicht unterstützt.")
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler beim Hinzufügen eines Dokumentes aus der Zwischenablage.", ex)
        End Try
    End Sub

    Private Sub mnuAddDocsToClip_Click(sender As Object, e As EventArgs) Handles mnuAddDocsToClip.Click
        Try
            Dim UserId As Integer = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
            ' Every row with at least one selected cell is collected; Distinct drops the repeats
            ' when several cells of one row are selected.
            Dim selectedRows = dgDoc.SelectedCells.
                                Cast(Of Object)().
                                Select(Function(cell As Object) CType(cell, DataGridViewCell)).
                                Select(Function(cell As DataGridViewCell) CType(dgDoc.Rows(cell.RowIndex).DataBoundItem, DataRowView)).
                                Distinct()

            For Each selected In selectedRows
                ' Documents already in the current user's document clipboard are skipped.
                If FMDocuments.ExistsDocumentInClipboard(m_ds, selected("DocId"), UserId) = 0 Then
                    FMDocuments.InsertDocumentToClipboard(m_ds, selected("DocId"), UserId)
                End If
            Next
            LogHandler.ShowInfo(GetType(FDoc), "Dokumente wurden erfolgreich in die Zwischenablage übernommen.", "Dokumente...")

        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler beim hinzufügen der Dokumente zur Zwischenablage.", ex)
        End Try
    End Sub


    Private Sub cmdAddDocument_DragEnter(sender As Object, e As DragEventArgs) Handles DragDropPanel.DragEnter
        ' Accepts plain file lists and descriptor-based drops. For anything else the effect keeps
        ' its default of None, so the drop is refused.
        Dim formats() As String = e.Data.GetFormats()
        If formats.Contains(DROPDATA_FileDrop) OrElse 'files
           formats.Contains(DROPDATA_FileGroupDescriptorW) Then 'outlook message with files, folders,...

            e.Effect = DragDropEffects.All
        End If
    End Sub

    Private Sub cmdAddDocument_Drop(sender As Object, e As DragEventArgs) Handles DragDropPanel.DragDrop
        ' Handles both drop formats and is also reused by cmdClipboard_Click with clipboard data.
        ' Each file becomes a Document keyed with this form's RKV_ID, category and WID, is added,
        ' and the list is reloaded after every single file.
        Try


            Dim formats() As String = e.Data.GetFormats()

            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim iArray() As String
                Dim iDokument As Document
                iArray = e.Data.GetData(DROPDATA_FileDrop)
                ' Sorted by full path, so files are added in alphabetical order.
                Array.Sort(iArray)
                If MsgBox("Wollen Sie die Dateien als Dokumente hinzufügen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Dokumente hinzufügen...") = MsgBoxResult.Yes Then
                    For Each path As String In iArray

                        iDokument = New Document
                        iDokument.Category = m_CatID
                        iDokument.Word = m_WID
                        iDokument.Key = m_RKV_ID
                        iDokument.KeyType = DocumentHelper.DocumentKeyType.RKV
                        iDokument.SourceFile = path
                        iDokument.Bezeichnung = IO.Path.GetFileName(path)
                        iDokument.Kurzinfo = ""
                        iDokument.Aktenzeichnung = ""
                        ' RootFolder stays Nothing when no fixed path was given, and DestFile is
                        ' then not set.
                        iDokument.RootFolder = m_FixedDocumentPath
                        iDokument.Directory = m_Directory
                        If m_Directory <> String.Empty AndAlso m_FixedDocumentPath <> String.Empty Then
                            iDokument.RootFolder = IO.Path.Combine(iDokument.RootFolder, m_Directory)
                        End If
                        If iDokument.RootFolder IsNot Nothing Then
                            iDokument.DestFile = IO.Path.Combine(iDokument.RootFolder, IO.Path.GetFileName(iDokument.SourceFile))
                        End If

                        ' Name falls back to the file name without extension.
                        If iDokument.Name = String.Empty Then
                            iDokument.Name = IO.Path.GetFileNameWithoutExtension(path)
                        End If


                        If Not m_Defaultschlagwort = String.Empty Then
                            ' The default keyword is appended to any keywords the Document already
                            ' has.
                            iDokument.Schlagwoerter &= m_Defaultschlagwort
                        End If

                        If DocumentHelper.UseDatabaseDocuments OrElse UseDatabaseForDocuments Then
                            iDokument.DataType = DocumentHelper.DocumentDataType.Database
                        End If

                        ' Runtime defaults come from DokLaufzeit; the descriptor branch below sets
                        ' none.
                        If Not m_DokLaufzeit Is Nothing AndAlso Not IsDBNull(m_DokLaufzeit.DatumFrom) Then
                            iDokument.LaufzeitVon = m_DokLaufzeit.DatumFrom()
                        End If
                        If Not m_DokLaufzeit Is Nothing AndAlso Not IsDBNull(m_DokLaufzeit.DatumTo) Then
                            iDokument.LaufzeitBis = m_DokLaufzeit.DatumTo
                        End If

                        DocumentHelper.AddDocument(iDokument, m_ds, m_PluginManager, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

                        FillDocList()

                        m_UploadedDokument = iDokument
                    Next

                    ' Set only after all files are processed. An exception midway leaves it
                    ' unchanged, even though earlier files were already added.
                    m_DialogResult = DialogResult.OK

                End If

            ElseIf e.Data.GetDataPresent(DROPDATA_FileGroupDescriptorW) Then 'Outlook Messages, Ordner? mit Dateien,...

                ' Descriptor drops carry names and contents separately. Each FileContents stream
                ' is written to a real file so it can take the same add path as a normal file.
                Dim dataservice As OutlookDataObject = New OutlookDataObject(CType(e.Data, DataObject))

                Dim filenames As String() = dataservice.GetData(DROPDATA_FileGroupDescriptorW)
                If MsgBox("Wollen Sie die Dateien als Dokumente hinzufügen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Dokumente hinzufügen...") = MsgBoxResult.Yes Then
                    ' Last index of the loop; for example 3 names give indexes 0 to 2.
                    Dim fileCount As Integer = filenames.Length - 1

                    For fileNr As Integer = 0 To fileCount
                        Dim ms As IO.MemoryStream = dataservice.GetData("FileContents", fileNr)
                        If ms IsNot Nothing Then

                            ' A new Guid folder for each file keeps attachments with the same name
                            ' apart.
                            Dim sTempFolder As String = IO.Path.Combine(TORTERIO.Utilites.Info.TempFolder, Guid.NewGuid().ToString())
                            IO.Directory.CreateDirectory(sTempFolder)

                            Dim sTempFile As String = IO.Path.Combine(sTempFolder, IO.Path.GetFileName(filenames(fileNr)))
                            ' The buffer is sized to the whole stream, and the read fills it.
                            Dim Dat As Byte() = New Byte(CInt(ms.Length - 1)) {}

                            ms.Read(Dat, 0, CInt(ms.Length))

                            IO.File.WriteAllBytes(sTempFile, Dat)
                            Dim iDokument As New Document

                            iDokument.Category = m_CatID
                            iDokument.Word = m_WID
                            iDokument.Key = m_RKV_ID
                            iDokument.KeyType = DocumentHelper.DocumentKeyType.RKV
                            iDokument.SourceFile = sTempFile
                            iDokument.Directory = m_Directory
                            iDokument.Bezeichnung = IO.Path.GetFileName(sTempFile)
                            iDokument.Kurzinfo = ""
                            iDokument.Aktenzeichnung = ""
                            iDokument.RootFolder = m_FixedDocumentPath
                            If m_Directory <> String.Empty AndAlso m_FixedDocumentPath <> String.Empty Then
                                iDokument.RootFolder = IO.Path.Combine(iDokument.RootFolder, m_Directory)
                            End If

                            If iDokument.RootFolder IsNot Nothing Then
                                iDokument.DestFile = IO.Path.Combine(iDokument.RootFolder, IO.Path.GetFileName(iDokument.SourceFile))
                            End If

                            If Not m_Defaultschlagwort = String.Empty Then
                                iDokument.Schlagwoerter &= m_Defaultschlagwort
                            End If

                            If iDokument.Name = String.Empty Then
                                iDokument.Name = IO.Path.GetFileNameWithoutExtension(iDokument.SourceFile)
                            End If

                            If DocumentHelper.UseDatabaseDocuments OrElse UseDatabaseForDocuments Then
                                iDokument.DataType = DocumentHelper.DocumentDataType.Database
                            End If

                            DocumentHelper.AddDocument(iDokument, m_ds, m_PluginManager, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

                            FillDocList()
                            m_DialogResult = DialogResult.OK
                            ' The temporary file and folder are removed after the add. If an
                            ' exception occurs before this point, they remain.
                            IO.File.Delete(sTempFile)
                            IO.Directory.Delete(sTempFolder)
                        End If 'if ms nothing

                    Next 'next file
                End If
            End If 'outlook message

        Catch ex As Exception
            MsgBox("Fehler beim Einfügen von einem Dokument " & ex.Message)
        End Try
    End Sub

    Private Sub dgDokumente_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgDoc.MouseDown
        ' Remembers where the press happened, as the origin for the drag threshold.
        m_LastMouseClickPos = e.Location
    End Sub

    Private Sub dgDokumente_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgDoc.MouseMove

        ' A drag starts only with the left button held over a data row, after moving more than 5
        ' pixels on either axis from the press point. For example, a press at (100,50) and a
        ' current position of (104,57) give a Y distance of 7, which starts the drag.
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            Dim hti As DataGridView.HitTestInfo = dgDoc.HitTest(e.Location.X, e.Location.Y)

            If hti.RowIndex >= 0 Then

                'check the movement
                Dim DragStartPos As Point = m_LastMouseClickPos - e.Location
                If Math.Abs(DragStartPos.X) > 5 OrElse
                    Math.Abs(DragStartPos.Y) > 5 Then
                    'we are dragging it over the treshold and therefore allowed to start the DoDragDrop-method
                    Call StartDragDrop()
                End If
            End If
        End If
    End Sub

    Private Sub StartDragDrop()

        Try
            ' Drags out every row with a selected cell as a file list. Each document is prepared
            ' as a file by PrepareDragDropDocument, and its DestFile is offered to the drop
            ' target. DoDragDrop blocks until the drop ends, so the files exist for the whole
            ' drag; afterwards each one goes to DeleteTempDocument.
            Dim selectedrow As List(Of DataGridViewRow) = GetSelectedRows()
            If selectedrow?.Count > 0 Then
                Dim dokarray As New List(Of Document)

                For Each row As DataGridViewRow In selectedrow

                    Dim dokument As Document = DocumentHelper.PrepareDragDropDocument(row.DataBoundItem("docid"), m_ds)
                    ' Documents that cannot be prepared are left out of the drag.
                    If dokument IsNot Nothing Then
                        dokarray.Add(dokument)
                    End If
                Next
                If dokarray IsNot Nothing AndAlso dokarray.Count > 0 Then
                    Dim filedragData As DataObject = New DataObject()
                    Dim filecolletion As New System.Collections.Specialized.StringCollection

                    For Each dok In dokarray
                        filecolletion.Add(dok.DestFile)
                    Next

                    filedragData.SetFileDropList(filecolletion)

                    'call the do drag drop method
                    Dim result As DragDropEffects = dgDoc.DoDragDrop(filedragData, DragDropEffects.All)

                    'delete the files after the drop
                    For Each dok In dokarray
                        DocumentHelper.DeleteTempDocument(dok)
                    Next
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler beim Drag & Drop!" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdClipboard_Click(sender As Object, e As EventArgs) Handles cmdClipboard.Click
        Try
            ' Feeds the clipboard contents to the drop handler through a synthetic DragEventArgs,
            ' so pasting follows exactly the drop path.
            Dim data As New DragEventArgs(My.Computer.Clipboard.GetDataObject(),
                                           0, 0, 0, DragDropEffects.All, DragDropEffects.All)

            cmdAddDocument_Drop(Me, data)

        Catch ex As Exception
            MsgBox("Fehler beim Einfügen von der Zwischenablage" & ex.Message)
        End Try
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The paste button is shown only while the clipboard holds descriptor-based content. A
        ' plain file list does not show it, even though the drop handler would accept one.
        If My.Computer.Clipboard.GetData(DROPDATA_FileGroupDescriptorW) IsNot Nothing Then
            cmdClipboard.Visible = True
        Else
            cmdClipboard.Visible = False
        End If
    End Sub

    Private Sub MarkierteDokumenteSpeichernToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MarkierteDokumenteSpeichernToolStripMenuItem.Click
        Try
            ' Passes the DocIds of all rows with a selected cell to DocumentHelper.SaveDocument.
            Dim aDocIds As New List(Of Integer)

            Dim selectedrow As List(Of DataGridViewRow) = GetSelectedRows()

            For Each CellIndex In selectedrow
                aDocIds.Add(CellIndex.Cells(colDocId.Name).Value)
            Next
            DocumentHelper.SaveDocument(m_ds, aDocIds)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Fehler beim Speichern der Dokumente " & vbCrLf & ex.Message, ex)
        End Try

    End Sub

    Private Function GetSelectedRows() As List(Of DataGridViewRow)
        ' Collects the rows that contain at least one selected cell, each only once, in the order
        ' the cells are enumerated. The list is empty when nothing is selected.
        Dim SelectedRowsIndex As New List(Of DataGridViewRow)()

        If dgDoc.SelectedCells.Count > 0 Then
            For Each oCell In dgDoc.SelectedCells
                If Not SelectedRowsIndex.Contains(dgDoc.Rows(oCell.RowIndex)) Then
                    SelectedRowsIndex.Add(dgDoc.Rows(oCell.RowIndex))
                End If
            Next
        End If
        Return SelectedRowsIndex
    End Function

    Private Sub cmdQuerySignatures_Click(sender As Object, e As EventArgs) Handles cmdQuerySignatures.Click
        Try
            ' Queries the signing state of every listed document, then reloads so the grid shows
            ' the new state. An exception stops at the failing row; rows before it have already
            ' been queried.
            For Each row As DataGridViewRow In dgDoc.Rows
                Dim docID As Object = row.Cells("colDocId").Value
                FMSigning.QuerySignatureState(m_ds, docID)
            Next

            FillDocList()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDoc), "Es ist ein Fehler beim Abfragen der Signaturen aufgetreten.", ex)
        End Try
    End Sub

End Class
End Namespace
