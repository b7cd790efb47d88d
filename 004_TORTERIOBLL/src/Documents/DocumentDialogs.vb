Imports TORTERIO.XMLStructure

Namespace Documents

    ''' <summary>
    ''' Which keyword list of a document is edited.
    ''' </summary>
    Public Enum enumSchlagwort
        Schlagwort
        Schlagwort2
    End Enum

    ''' <summary>
    ''' Base of the small document dialogs: a checked list with OK and Cancel.
    ''' </summary>
    Public Class FDocListDialog
        Inherits Form

        Protected WithEvents lstItems As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}
        Protected WithEvents cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Protected cmdCancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel}

        Public Sub New(title As String)
            Text = title
            Size = New Size(420, 480)
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False
            MaximizeBox = False
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
            buttons.Controls.AddRange({cmdCancel, cmdOK})
            Controls.Add(lstItems)
            Controls.Add(buttons)
            AcceptButton = cmdOK
            CancelButton = cmdCancel
        End Sub

        ''' <summary>
        ''' Fills the list with the rows of table: text column, value column.
        ''' </summary>
        Protected Sub FillList(table As DataTable, textColumn As String, valueColumn As String)
            If table Is Nothing Then Return
            For Each r As DataRow In table.Rows
                lstItems.Items.Add(New KeyValuePair(Of Object, String)(r(valueColumn), r(textColumn).ToString))
            Next
            lstItems.DisplayMember = "Value"
        End Sub

        Protected ReadOnly Property CheckedValues As IEnumerable(Of Object)
            Get
                Return lstItems.CheckedItems.Cast(Of KeyValuePair(Of Object, String)).Select(Function(i) i.Key).ToList
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Picks the keywords of a document from the keyword definitions (T_DOC_SCHLAGWORT); the
    ''' keywords are kept as a ";"-separated text.
    ''' </summary>
    Public Class FDocAddSchlagwort
        Inherits FDocListDialog

        ''' <summary>
        ''' The keywords after the dialog; unchanged unless OK was pressed.
        ''' </summary>
        Public Property Schlagwort As String

        Public Sub New(ds As TORTERIODataSource, name As String, az As String, art As enumSchlagwort, text As String)
            MyBase.New(If(art = enumSchlagwort.Schlagwort2, "Schlagwörter 2", "Schlagwörter") & ": " & name & If(String.IsNullOrEmpty(az), "", " (" & az & ")"))
            Schlagwort = If(text, "")
            Dim current = Schlagwort.Split(";"c).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToList
            FillList(FMDocuments.GetAlleSchlagwortdefinitionen(ds, art.ToString), "Schlagwort", "Schlagwort")
            For i = 0 To lstItems.Items.Count - 1
                lstItems.SetItemChecked(i, current.Contains(CStr(CType(lstItems.Items(i), KeyValuePair(Of Object, String)).Key)))
            Next
        End Sub

        ''' <summary>
        ''' For a stored document (FDoc): its keywords of that kind are read from T_DOC_EXT and
        ''' written back there on OK.
        ''' </summary>
        Public Sub New(ds As TORTERIODataSource, docId As Integer, name As String, az As String, art As enumSchlagwort)
            Me.New(ds, name, az, art, ds.GetValue("SELECT " & Spalte(art) & " FROM T_DOC_EXT WHERE DocID=@id", ds.GetNewParameter("@id", docId)) & "")
            m_ds = ds
            m_DocId = docId
            m_Art = art
        End Sub

        Private m_ds As TORTERIODataSource
        Private m_DocId As Integer = -1
        Private m_Art As enumSchlagwort

        Private Shared Function Spalte(art As enumSchlagwort) As String
            Return If(art = enumSchlagwort.Schlagwort2, "Schlagwoerter2", "Schlagwoerter")
        End Function

        Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
            Schlagwort = String.Join(";", CheckedValues.Select(Function(v) CStr(v)))
            If m_DocId >= 0 Then m_ds.ExcecuteNonQuery("UPDATE T_DOC_EXT SET " & Spalte(m_Art) & "=@s WHERE DocID=@id", m_ds.GetNewParameter("@s", Schlagwort), m_ds.GetNewParameter("@id", m_DocId))
        End Sub
    End Class

    ''' <summary>
    ''' Takes over documents that already exist (the documents offered in additionalDocIds) into
    ''' the key, category and word of the document being added: each chosen one is stored again
    ''' under that key, with the retention period when one is used.
    ''' </summary>
    Public Class FDocAddExsisting
        Inherits FDocListDialog

        Private m_ds As TORTERIODataSource
        Private m_Category As Integer
        Private m_Word As Integer
        Private m_RkvId As String
        Private m_Laufzeit As Dokumentenlaufzeit

        Public Sub New(ds As TORTERIODataSource, category As Integer, word As Integer, rkvId As String, additionalDocIds As List(Of Integer), laufzeit As Dokumentenlaufzeit)
            MyBase.New("Vorhandene Dokumente hinzufügen")
            m_ds = ds
            m_Category = category
            m_Word = word
            m_RkvId = rkvId
            m_Laufzeit = laufzeit
            If additionalDocIds?.Count > 0 Then FillList(FMDocuments.GetAlleDokumenteByDocIDs(ds, String.Join(",", additionalDocIds)), "Bezeichnung", "DocID")
        End Sub

        Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
            Dim uid = PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
            For Each docId In CheckedValues
                Dim doc = FMDocuments.SelectDocument(m_ds, CInt(docId))
                doc.Key = m_RkvId
                doc.Category = m_Category
                doc.Word = m_Word
                doc.DocumentAssigns = Nothing
                If m_Laufzeit IsNot Nothing AndAlso m_Laufzeit.UseDokumentenLaufzeit Then
                    doc.LaufzeitVon = m_Laufzeit.DatumFrom
                    doc.LaufzeitBis = m_Laufzeit.DatumTo
                End If
                FMDocuments.InsertDocument(m_ds, doc, uid, Nothing)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The documents the user put on his document clipboard (T_DOC_CLIPBOARD); the chosen ones are
    ''' SelectedDocIds.
    ''' </summary>
    Public Class FDocClip
        Inherits FDocListDialog

        Public ReadOnly Property SelectedDocIds As IEnumerable(Of Integer)
            Get
                Return CheckedValues.Select(Function(v) CInt(v)).ToList
            End Get
        End Property

        Public Sub New(ds As TORTERIODataSource, uid As Integer)
            MyBase.New("Dokumente aus der Zwischenablage")
            FillList(ds.RunQuery("SELECT clip.DocID, ISNULL(ext.Bezeichnung, ix.Name) as Bezeichnung FROM T_DOC_CLIPBOARD clip INNER JOIN ixDoc ix ON ix.ID = clip.DocID" &
                                 " LEFT JOIN T_DOC_EXT ext ON ext.DocID = clip.DocID WHERE clip.UID=@uid ORDER BY clip.CRDAT DESC", ds.GetNewParameter("@uid", uid)),
                     "Bezeichnung", "DocID")
        End Sub
    End Class

End Namespace

Namespace DRARALIO
    ''' <summary>
    ''' Control for adding a document inside another window; FDoc keeps a field of it.
    ''' </summary>
    Public Class ucDocAdd
        Inherits UserControl
    End Class
End Namespace
