' View model for a comments panel: it loads the comments stored under an assign type and key, and
' it lets the user write, reply to, copy and send comments with one optional file attachment.
' Setting AssignKey drives the main flow. It may redirect an ATVComment key to a MangelComment
' key, then resets NewComment and reloads Comments through GetComments. DataSource and AssignType
' should be set before AssignKey, because the key setter, loading and saving all read them. Each
' command can-execute check returns True. Every property setter raises PropertyChanged so bound
' views refresh.
Imports TORTERIO.PlugInLib

Public Class ucCommentsViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    Public ds As XMLStructure.TORTERIODataSource
    Private m_AssignKey As String
    Private m_AssignType As Documents.DocumentAssignType

    Private m_CommandAttachFile As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAttachFile, AddressOf OnCanAttachFile)
    Private m_CommandSendComment As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSendComment, AddressOf OnCanSendComment)

    Private m_Comments As List(Of Documents.Comment)
    ''' <summary>
    ''' Declared without a type, so it is an Object, and it stays Nothing when any link in the
    ''' plug-in chain is missing.
    ''' </summary>
    Private m_UserID = PlugInManager.Instance?.SecurityProvider?.CurrentUser?.ID
    ''' <summary>
    ''' Field initializers run in order, so m_UserID is already filled when this first draft comment
    ''' is built.
    ''' </summary>
    Private m_NewComment As New Documents.Comment With {.UserID = m_UserID}

    ''' <summary>
    ''' When this has a value, the AssignType getter returns it instead of m_AssignType.
    ''' </summary>
    Private m_OverrideAssignType As Documents.DocumentAssignType? = Nothing

#Region "Public Properties"
    Public Property AssignKey As String
        Get
            Return m_AssignKey
        End Get
        Set(value As String)
            If value IsNot Nothing Then
                ' Because the getter returns the override, a key set while the override is
                ' MangelComment takes the Else branch, which clears it.
                If AssignType = Documents.DocumentAssignType.ATVComment Then
                    ' For an ATV order that belongs to a defect correction, the lookup returns the
                    ' defect's key and type, and the comments are then read and saved there.
                    Dim assignResult = Documents.Comments.GetCommentAssignKeyForAuftrag(ds, value)
                    If assignResult.Assigntype = Documents.DocumentAssignType.MangelComment Then
                        'Atv auftrag der Mangelbereinigung, gehört in die Kommenzare Mangelbereinigung
                        m_OverrideAssignType = Documents.DocumentAssignType.MangelComment
                        value = assignResult.Assignkey
                    End If
                Else
                    m_OverrideAssignType = Nothing
                End If
                m_AssignKey = value
                OnPropertyChanged(NameOf(AssignKey))
                ' A key change discards any unsent draft, then loads the list for the new key.
                NewComment = New Documents.Comment With {.UserID = m_UserID}
                Comments = GetComments()
            Else
                ' A Nothing key leaves m_AssignKey unchanged, but it empties the list and gives a
                ' draft with no UserID.
                Comments = New List(Of Documents.Comment)
                NewComment = New Documents.Comment
            End If
        End Set
    End Property

    Public Property AssignType As Documents.DocumentAssignType
        Get
            ' If() on a nullable returns the override's value when it has one, otherwise the
            ' stored type.
            Return If(m_OverrideAssignType, m_AssignType)
        End Get
        Set(value As Documents.DocumentAssignType)
            m_AssignType = value
            OnPropertyChanged(NameOf(AssignType))
        End Set
    End Property

    Public ReadOnly Property CommandAttachFile As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandAttachFile
        End Get
    End Property

    Public ReadOnly Property CommandSendComment As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandSendComment
        End Get
    End Property

#End Region

#Region "Reply"

    Private m_CommandReply As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnReply, AddressOf OnCanReply)
    Public ReadOnly Property CommandReply As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandReply
        End Get
    End Property
    ''' <summary>
    ''' Initiert eine Antwort auf einen bestehenden Kommentar, indem der Text des Kommentars in das Eingabefeld kopiert wird.
    ''' </summary>
    ''' <param name="param"></param>
    Private Sub OnReply(param As Object)
        'Text extrahieren
        Dim comment = DirectCast(param, Documents.Comment)

        'Ursprüngliche Nachricht zitieren
        Dim oUserToName As New UIDNameConverter
        ' Only the value argument is used, so the converter gets Nothing for target type,
        ' parameter and culture.
        Dim user = oUserToName.Convert(comment.UserID, Nothing, Nothing, Nothing)
        ' Example: message "a" & vbCr & "b" splits into "a" and "b", joins to "a" & vbCrLf & ">>
        ' b", and gives ">> user um date:", ">> a", ">> b" on separate lines.
        Dim messageParts = comment.Message.Split(vbCr)
        Dim quotedText = String.Join($"{vbCrLf}>> ", messageParts)
        Dim replyStr = $">> {user} um {comment.DatePosted}:{vbCrLf}>> {quotedText}{vbCrLf}"
        'Text ins Eingabefeld kopieren (Data Binding)
        NewComment.Message = replyStr
    End Sub

    Private Function OnCanReply(param As Object) As Boolean
        Return True
    End Function
#End Region

#Region "CopyComment"
    Private m_CommandCopyComment As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnCopyComment, AddressOf OnCanCopyComment)
    Public ReadOnly Property CommandCopyComment As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandCopyComment
        End Get
    End Property
    Private Sub OnCopyComment(param As Object)
        'Text extrahieren
        'Text in die Zwischenablage kopieren
        Dim comment = DirectCast(param, Documents.Comment)
        System.Windows.Clipboard.SetText(comment.Message)
    End Sub

    Private Function OnCanCopyComment(param As Object) As Boolean
        Return True
    End Function
#End Region
    Public Property Comments As List(Of Documents.Comment)
        Get
            ' The first read loads lazily, so ds must already be set or the load fails and the
            ' list stays empty.
            If m_Comments Is Nothing Then
                m_Comments = GetComments()
            End If
            Return m_Comments
        End Get
        Set(value As List(Of Documents.Comment))
            m_Comments = value
            OnPropertyChanged(NameOf(Comments))
        End Set
    End Property

    Public Property NewComment As Documents.Comment
        Get
            Return m_NewComment
        End Get
        Set(value As Documents.Comment)
            m_NewComment = value
            OnPropertyChanged(NameOf(NewComment))
        End Set
    End Property

    Public ReadOnly Property CommandOpenAttachment As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandOpenAttachment
        End Get
    End Property

#Region "Public Methods"


    Public Property DataSource As XMLStructure.TORTERIODataSource
        Get
            Return ds
        End Get
        Set(value As XMLStructure.TORTERIODataSource)
            ds = value
            OnPropertyChanged(NameOf(DataSource))
        End Set
    End Property

    Public Sub New()
        ' This repeats the field initializer. m_NewComment has already taken the value read before
        ' this body runs.
        m_UserID = PlugInManager.Instance?.SecurityProvider?.CurrentUser?.ID
    End Sub

    Public Function GetComments() As List(Of Documents.Comment)
        Try
            ' The type and key come from the properties, so any MangelComment override applies
            ' here too.
            Dim tblComments = Documents.Comments.GetCommentsForUID(ds, AssignType, AssignKey, Nothing)
            ' When no table comes back, an empty list is returned rather than Nothing, so bindings
            ' always get a list.
            If tblComments Is Nothing Then
                Return New List(Of Documents.Comment)
            End If
            Dim comments = From row As DataRow In tblComments.AsEnumerable
                           Select Documents.Comment.FromDataRow(ds, row)

            Return comments.ToList
        Catch ex As Exception
            ' Errors are logged and swallowed, so the panel shows no comments instead of failing.
            LogHandler.LogError(Me.GetType(), $"Fehler beim Auslesen der Kommentare für AssignKey: {AssignKey}; AssignType: {AssignType}", ex)
            Return New List(Of Documents.Comment)
        End Try
    End Function

#End Region

    Private Sub OnAttachFile(param As Object)
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog
            ' ShowDialog returns a nullable Boolean, and Cancel or Nothing both count as False.
            If dlg.ShowDialog.GetValueOrDefault Then
                Dim sFilename = dlg.FileName
                ' The whole file is read into memory, and the draft holds its bytes, not just the
                ' path.
                Dim data As Byte() = IO.File.ReadAllBytes(sFilename)
                Dim ext = IO.Path.GetExtension(sFilename)
                Dim doc As New Documents.Document With {.Data = data, .SourceFile = sFilename, .Ext = ext}
                ' A comment holds one attachment, so picking another file replaces the earlier
                ' one.
                NewComment.Attachment = doc
            End If
        Catch ex As System.Exception
            LogHandler.LogError(Me.GetType(), $"Fehler beim Anhängen der Datei.", ex)
        End Try
    End Sub

    Private Function OnCanAttachFile(param As Object) As Boolean
        Return True
    End Function


    Private Function OnCanOpenAttachment(param As Object) As Boolean
        Return True
    End Function

    Private Function OnCanSendComment(param As Object) As Boolean
        Return True
    End Function

    Private m_CommandOpenAttachment As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnOpenAttachment, AddressOf OnCanOpenAttachment)
    Private Sub OnOpenAttachment(param As Object)
        Try
            Dim doc = DirectCast(param, Documents.Document)
            ' GetTempFileName creates a file and returns its path. The document's extension is
            ' appended so the shell can choose a program by file type.
            Dim strTempFile = $"{IO.Path.GetTempFileName}.{doc.Ext}"
            IO.File.WriteAllBytes(strTempFile, doc.Data)
            ' The written copy is opened with the program associated with its extension.
            Process.Start(strTempFile)
        Catch ex As System.Exception
            LogHandler.LogError(Me.GetType(), $"Fehler beim öffnen der Datei.", ex)
        End Try
    End Sub

    Private Sub OnSendComment(param As Object)
        Try
            ' Type and key are stamped only at send time, so the comment goes to the current,
            ' possibly overridden, target.
            NewComment.AssignType = AssignType
            NewComment.AssignKey = AssignKey
            Documents.Comments.SaveComment(ds, NewComment)
            ' The draft is only replaced after a successful save, so on an error the user's text
            ' and attachment are kept.
            NewComment = New Documents.Comment With {.UserID = m_UserID}
            ' Reloading after the save makes the list include the new comment as stored.
            Comments = GetComments()
        Catch ex As System.Exception
            LogHandler.LogError(Me.GetType(), $"Fehler beim Senden des Kommentars.", ex)
        End Try
    End Sub


#Region "PropertyChanged"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(propertyName As String)
        ' Each setter passes its own NameOf name, so a binding refreshes only that property.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
