' A Windows Forms dialog shows a signing link for one document as a QR code and as a clickable
' label, and can share that link by e-mail. The constructor looks up the signature request with
' the highest chuid for the document. If there is none, or it has no URL, it starts a new request
' and waits for it. The resulting URL is stored as LinkData in the label's first link, and both
' click handlers read it back from there. The layout is recomputed on every resize, which keeps
' the QR code, the link and the e-mail label stacked in the center.
Imports TORTERIO.BLL.Documents.Signing
Imports TORTERIO.XMLStructure

Public Class FDocSign
    Private m_ds As TORTERIODataSource
    Private m_DocID As Integer = -1
    Private m_IsDoc As Boolean = True
    Private m_SignState As Documents.Signing.SignState = SignState.None
    Private m_DocName As String = ""
    Public Sub New(ds As TORTERIODataSource, DocID As Integer, State As Documents.Signing.SignState)
        InitializeComponent()

        Me.m_ds = ds
        Me.m_DocID = DocID
        Me.m_SignState = State

        Dim url As String = ""
        Dim existingSignatureRequest = GetSignatureRequest(ds, DocID)

        ' An existing request is reused only if it already has a URL; otherwise a new request is
        ' created, which can block this constructor for up to 60 seconds.
        If existingSignatureRequest Is Nothing OrElse existingSignatureRequest.Url Is Nothing Then
            url = StartSignatureProcessELDATIA(ds, DocID)
        Else
            url = existingSignatureRequest.Url
        End If

        ' Dokumentennamen abrufen
        m_DocName = GetDocName(m_ds, m_DocID)

        ' Link-Text mit Dokumentennamen aktualisieren
        lblinkLabelUrl.Text = "Dokument unterschreiben: " & m_DocName

        ' With an empty URL, no QR code, link target, click handlers or centering are set up, so
        ' the label shows only its text.
        If Not String.IsNullOrEmpty(url) Then
            CreateQRCode(url)
            ' The link spans the whole label text and carries the URL as LinkData;
            ' linkLabelEmail_LinkClicked reads it back through Links(0).
            lblinkLabelUrl.Links.Add(0, lblinkLabelUrl.Text.Length, url)
            AddHandler lblinkLabelUrl.LinkClicked, AddressOf linkLabelUrl_LinkClicked
            AddHandler lblinkLabelEmail.LinkClicked, AddressOf linkLabelEmail_LinkClicked
            ' Resize-Event registrieren, um QR-Code zu zentrieren
            AddHandler Me.Resize, AddressOf FDocSign_Resize

            ' Initial den QR-Code zentrieren
            CenterQRCode()
        End If
    End Sub


    Private Sub CreateQRCode(QRText As String)
        ' Errors are shown rather than rethrown, so the dialog still opens without an image.
        Try
            Dim qrImage As Bitmap = TORTERIO.QRCode.QRCode.GetQRCode(QRText, 220.0R, Nothing)
            ' Zuweisung des Bitmap zur PictureBox
            qrPictureBox.Image = qrImage
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocSign), "Fehler beim Erstellen des QR-Codes.", ex)
        End Try
    End Sub

    Private Sub CenterQRCode()

        ' Zentrieren des QR-Codes in der Mitte des Formulars
        If qrPictureBox IsNot Nothing Then
            ' Zentriert in der horizontalen Richtung
            qrPictureBox.Left = (Me.ClientSize.Width - qrPictureBox.Width) \ 2

            ' Zentriert in der vertikalen Richtung
            Dim totalElementsHeight As Integer = qrPictureBox.Height
            ' For example, with a client height of 500 and a box height of 220, startY is 140 and
            ' the box is placed at Top 90.
            Dim startY As Integer = (Me.ClientSize.Height - totalElementsHeight) \ 2

            ' Ändere den Wert '-50', um den QR-Code höher oder tiefer zu positionieren
            Dim offset As Integer = 50 ' Anpassungswert
            ' If the form is too short, for example a height of 200, startY becomes -10 and startY
            ' minus offset is -60, so Top is clamped to 10.
            qrPictureBox.Top = Math.Max(startY - offset, 10) ' Verhindert, dass der QR-Code aus dem sichtbaren Bereich rutscht
        End If

        If lblinkLabelUrl IsNot Nothing Then
            lblinkLabelUrl.Left = (Me.ClientSize.Width - lblinkLabelUrl.Width) \ 2
            ' This depends on qrPictureBox being positioned first, so the order of the three
            ' blocks matters.
            lblinkLabelUrl.Top = qrPictureBox.Bottom + 10 ' Abstand zwischen QR-Code und LinkLabel
        End If

        If lblinkLabelEmail IsNot Nothing Then
            lblinkLabelEmail.Left = (Me.ClientSize.Width - lblinkLabelEmail.Width) \ 2
            lblinkLabelEmail.Top = lblinkLabelUrl.Bottom + 5
        End If
    End Sub
    Private Sub FDocSign_Resize(sender As Object, e As EventArgs)
        CenterQRCode()
    End Sub
    Private Sub linkLabelUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            If e.Link.LinkData IsNot Nothing Then
                Process.Start(e.Link.LinkData.ToString())
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocSign), "Fehler beim Öffnen des Links.", ex)
        End Try
    End Sub
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
    Private Sub linkLabelEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            ' The URL exists only if the constructor added a link; without one, nothing happens.
            If lblinkLabelUrl.Links.Count > 0 Then
                ' Betreffzeile
                Dim MailheaderSeh = "Dokument unterschrieben: " & m_DocName

                ' Link abrufen
                Dim link As String = lblinkLabelUrl.Links(0).LinkData.ToString()

                ' Nachrichteninhalt
                Dim MailBody As String = TORTERIO.Localization.ResourceManager.Instance.GetResource(LocalizationFDocSign.SignShareSheet__Mailbody, New String() {}) & ": " & link

                ' Generiert eine mailto-URI
                Process.Start("mailto:?subject=" & Uri.EscapeDataString(MailheaderSeh) & "&body=" & Uri.EscapeDataString(MailBody))
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocSign), "Fehler beim Erstellen der E-Mail.", ex)
        End Try
    End Sub

    Public Shared Function GetDocName(ds As TORTERIODataSource, docId As Integer) As String
        Try
            Dim strSQL = "SELECT Label FROM ixDoc WHERE ID = @docid"
            ' On an exception the error is shown and the function ends without a Return, so it
            ' yields Nothing.
            Dim result = CStr(ds.GetValue(strSQL, ds.GetNewParameter("@docid", docId)))
            Return result
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocSign), "Fehler beim Laden des Dokumentennamens.", ex)
        End Try
    End Function

    Public Shared Function GetSignatureRequest(ds As TORTERIODataSource, docId As Integer) As Documents.Signing.SignatureRequest
        Dim strSQL = "SELECT top 1 id from T_DOC_SIGN WHERE doc_id = @docid order by chuid desc"
        ' The parameter is named "docid" here, while the SQL text uses @docid.
        Dim requestId = ds.GetValue(strSQL, ds.GetNewParameter("docid", docId))
        Dim url As String
        If FMCommon.IsSomething(requestId) Then
            Dim res = Documents.Signing.SignatureRequest.FromRequestId(ds, CType(requestId, System.Guid))
            ' The request is loaded again after the state query, so the returned object is read
            ' afresh from the same id.
            Documents.Signing.FMSigning.QuerySignatureState(ds, res)
            res = Documents.Signing.SignatureRequest.FromRequestId(ds, CType(requestId, System.Guid))
            url = FMWebLayer.GetWebConfigProperty(ds, "Documents_Signing_URL", Nothing)
            If res.Url IsNot Nothing Then
                ' The trims prevent a doubled slash at the join; for example, a root of "R/" and a
                ' path of "/p" become "R/p".
                res.Url = String.Format("{0}/{1}", url.TrimEnd("/"c), res.Url.TrimStart("/"c))
            End If
            Return res
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns "" when signing is disabled, when the root URL is missing, or when creation does not
    ''' finish within 60 seconds; on an exception it shows the error and returns Nothing.
    ''' </summary>
    Public Shared Function StartSignatureProcessELDATIA(ds As TORTERIODataSource, docId As Integer) As String
        Try
            ' Prüfen, ob das Signieren aktiviert ist
            If FMWebLayer.GetWebConfigBoolean(ds, "Documents_Signing_EnableSigning", False) Then
                Dim ReceipentPNR As String
                Dim rootUrl As String = FMWebLayer.GetWebConfigProperty(ds, "Documents_Signing_URL", Nothing)
                If String.IsNullOrEmpty(rootUrl) Then
                    LogHandler.ShowError(GetType(FDocSign), "Fehler: Signatur-URL konnte nicht geladen werden.", Nothing)
                    Return ""
                End If

                ' Signieren durch immer PNR des Ändernden User als Empfänger Speichern
                ReceipentPNR = FMWebLayer.GetWebConfigProperty(ds, "Documents_Signing_FixedSigningRecipient", Nothing)
                ' In VB, comparing a string with = treats Nothing as empty, so a missing setting
                ' also falls back to the current user's PNR.
                If ReceipentPNR = String.Empty Then ReceipentPNR = PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.PNR

                ' Nicht-blockierende Ausführung der Signaturprozess-Erstellung
                Dim signTask = Task.Run(Async Function() As Task(Of Guid)
                                            Return Await FMSigning.CreateSignatureRequest(ds, docId, ReceipentPNR, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                        End Function)

                ' Warte auf die Ausführung der Aufgabe (maximal 60 Sekunden)
                If signTask.Wait(60000) Then
                    ' Nachdem die Signaturanfrage erfolgreich erstellt wurde, die URL abrufen
                    Dim SignUrl As DataRow = FMSigning.GetSignatureRequestRow(ds, signTask.Result)

                    ' A stored relative URL is joined to the root in the same way as in
                    ' GetSignatureRequest.
                    If SignUrl("url") IsNot DBNull.Value Then
                        Return String.Format("{0}/{1}", rootUrl.TrimEnd("/"c), SignUrl("url").ToString().TrimStart("/"c))
                    Else
                        'sonst direkt auf die Signatur-Anmeldeseite verlinken
                        Return rootUrl & "registered-device/signature-folder/" & signTask.Result.ToString
                    End If
                End If
            End If
            Return ""
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocSign), "Fehler beim Starten des Signaturprozesses.", ex)
        End Try
    End Function
End Class
