' Stores text comments as documents tied to a record named by an assign type and a key string, and
' reads them back. DocumentAssign.GetKeyValueTyped turns the key into a typed value. Whether that
' value is Integer, String or Guid then decides which assign-key column is written or filtered.
' SaveComment writes a comment, and GetCommentCountForUID and GetCommentsForUID read comments for
' the same type/key pair. GetCommentAssignKeyForAuftrag picks that pair for an order.
Imports TORTERIO.XMLStructure
Imports System.Drawing
Imports System.Drawing.Imaging
Imports ImageMagick


''' <summary>
''' Pairs the key and assign type under which an order's comments are stored.
''' </summary>
Public Class CommentAssignResult
    Public Property Assignkey As String
    Public Property Assigntype As Documents.DocumentAssignType

    Public Sub New()
    End Sub
End Class
Namespace Documents
Public Module Comments

  ''' <summary>
  ''' A passed tDoc, for example one holding an attachment, is reused. Its Bezeichnung is
  ''' overwritten with the message, and it is marked as a text message. The function returns True
  ''' once InsertDocument returns.
  ''' </summary>
  Public Function SaveComment(ds As TORTERIODataSource, userId As Integer, assignType As DocumentAssignType, key As String, msg As String, Optional tDoc As Document = Nothing, Optional crdat As Date? = Nothing) As Boolean
    Dim tObj = DocumentAssign.GetKeyValueTyped(assignType, key)

    If tDoc Is Nothing Then
      tDoc = New Document
    End If

    tDoc.Bezeichnung = msg
    tDoc.KeyType = DocumentHelper.DocumentKeyType.TEXTMSG
    ' Formatting with "{0}" turns a Nothing SourceFile or Ext into an empty string and leaves
    ' other values unchanged.
    tDoc.SourceFile = String.Format("{0}", tDoc.SourceFile)
    tDoc.Ext = String.Format("{0}", tDoc.Ext)

    Dim assign As New DocumentAssign
    assign.AssignType = assignType

    ' A typed value of any type other than these three leaves every assign key unset.
    Select Case tObj.GetType()
      Case GetType(Integer)
        assign.AssignKeyInt = CType(tObj, Integer?)

      Case GetType(String)
        assign.AssignKeyStr = CStr(tObj)

      Case GetType(Guid)
        assign.AssignKeyUid = CType(tObj, Guid?)
    End Select

    ' The document gets exactly this one assign, which replaces any assigns it already had.
    tDoc.DocumentAssigns = {assign}

    FMDocuments.InsertDocument(ds, tDoc, userId, crdat)

    Return True
  End Function

  Public Function SaveComment(ds As TORTERIODataSource, comment As Comment) As Boolean
    ' The result of the inner call is ignored, since that overload always returns True.
    SaveComment(ds, comment.UserID, comment.AssignType, comment.AssignKey, comment.Message, comment.Attachment, comment.DatePosted)
    Return True
  End Function

  ''' <summary>
  ''' Resolves the user to a person number and returns that person's IMAGE bytes. It returns Nothing
  ''' when there is no person number, no extended data, or a DBNull image.
  ''' </summary>
  Public Function GetImageBytesFromUID(ds As TORTERIODataSource, userId As Integer) As Byte()
    Dim person_pnr = FMCommon.GetPNRbyUID(ds, userId)
    If Not person_pnr = String.Empty Then
      Dim personData = FMPerson.SelectPersonExtendedData(ds, person_pnr, "1")
      If Not IsNothing(personData) Then
        If Not IsDBNull(personData("IMAGE")) Then
          If Not IsNothing(personData("IMAGE")) Then
            Dim imageByte = CType(personData("IMAGE"), Byte())
            Return imageByte
          End If
        End If
      End If
    End If
    Return Nothing
  End Function


  ''' <summary>
  ''' Counts matching assign rows, not documents, using the same type dispatch as SaveComment.
  ''' </summary>
  Public Function GetCommentCountForUID(ds As TORTERIODataSource, assignType As DocumentAssignType, key As String) As Integer
    Dim tObj = DocumentAssign.GetKeyValueTyped(assignType, key)

    Dim documentAssigns As IEnumerable(Of DocumentAssign) = Nothing
    Select Case tObj.GetType()
      Case GetType(Integer)
        documentAssigns = FMDocuments.SelectDocumentAssigns(ds, assignType, CType(tObj, Integer?), Nothing, Nothing)
      Case GetType(String)
        documentAssigns = FMDocuments.SelectDocumentAssigns(ds, assignType, Nothing, CStr(tObj), Nothing)
      Case GetType(Guid)
        documentAssigns = FMDocuments.SelectDocumentAssigns(ds, assignType, Nothing, Nothing, CType(tObj, Guid?))
    End Select

    Dim count = documentAssigns.Count()
    Return count
  End Function


  ''' <summary>
  ''' Returns an empty table when the key has no typed value and Nothing when no assign matches.
  ''' Otherwise it returns a copy of the matching documents, newest first.
  ''' </summary>
  Public Function GetCommentsForUID(ds As TORTERIODataSource, assignType As DocumentAssignType, key As String, fromDate As Date?) As DataTable
    Dim tObj = DocumentAssign.GetKeyValueTyped(assignType, key)
    If tObj Is Nothing Then
      Return New DataTable
    End If

    Dim documentAssigns As IEnumerable(Of DocumentAssign) = Nothing
    ' TypeOf tests are used for the dispatch here; Nothing is already ruled out above.
    Select Case True
      Case TypeOf tObj Is Integer
        documentAssigns = FMDocuments.SelectDocumentAssigns(ds, assignType, CType(tObj, Integer?), Nothing, Nothing)
      Case TypeOf tObj Is String
        documentAssigns = FMDocuments.SelectDocumentAssigns(ds, assignType, Nothing, CStr(tObj), Nothing)
      Case TypeOf tObj Is Guid
        documentAssigns = FMDocuments.SelectDocumentAssigns(ds, assignType, Nothing, Nothing, CType(tObj, Guid?))
    End Select

    Dim strDocIds As String = ""
    If Not documentAssigns Is Nothing Then
      For Each tDocAssign In documentAssigns
        strDocIds &= tDocAssign.DocId.ToString() & ","
      Next
    End If
    ' For example, doc IDs 5 and 9 build "5,9," and trimming gives "5,9".
    strDocIds = strDocIds.TrimEnd(","c)
    If strDocIds <> String.Empty Then
      Dim dt As DataTable = FMDocuments.GetAlleDokumenteByDocIDs(ds, strDocIds)
      If fromDate.HasValue Then
        ' The loop runs backwards so that indices stay valid when Delete removes rows. Rows with a
        ' DBNull CRDAT are kept.
        For i = dt.Rows.Count - 1 To 0 Step -1
          Dim row As DataRow = dt.Rows(i)
          If Not IsDBNull(row("CRDAT")) Then
            Dim crdat As Date = CType(row("CRDAT"), Date)
            If crdat < fromDate Then
              row.Delete()
            End If
          End If
        Next

      End If

      ' Image and ImageMimeType are filled only for rows whose document has data; hasfile is set
      ' on every remaining row.
      dt.Columns.Add("HasUserPic", GetType(Boolean))
      dt.Columns.Add("ImageMimeType", GetType(String))
      dt.Columns.Add("hasfile", GetType(Boolean))
      dt.Columns.Add("Image", GetType(Byte()))
      For Each row As DataRow In dt.Rows
        ' Rows already marked Deleted are skipped, because reading their fields would throw.
        If row.RowState = DataRowState.Deleted Then Continue For
        Dim doc = DocumentHelper.GetDocumentWeb(CType(row("DocID"), Integer), ds, True)
        If Not IsNothing(doc) AndAlso Not IsNothing(doc.Data) Then
          row("Image") = doc.Data
          row("hasfile") = True
          row("ImageMimeType") = doc.MimeType
        Else
          row("hasfile") = False
        End If
      Next
      ' The view's default row-state filter hides deleted rows, so ToTable drops the date-filtered
      ' rows. Equal dates are ordered by the higher DocID first.
      dt.DefaultView.Sort = "CRDAT DESC, DocID DESC"
      Return dt.DefaultView.ToTable()
    Else
      Return Nothing
    End If

  End Function


  ''' <summary>
  ''' When the order has a defect UID, comments go to that UID as MangelComment. Otherwise they go
  ''' to the order number as ATVComment.
  ''' </summary>
  Public Function GetCommentAssignKeyForAuftrag(ds As TORTERIODataSource, auftragsnummer As String) As CommentAssignResult
    Dim auftrag_id As Integer = FMAuftragsverwaltung.GetAuftragIDFromAuftragsnummer(ds, auftragsnummer)
    Dim mangelUid As String = FMAuftragsverwaltung.GetMangelUidFromAuftrag(ds, auftrag_id)
    If mangelUid Is Nothing Then
      Return New CommentAssignResult With {.Assignkey = auftragsnummer, .Assigntype = DocumentAssignType.ATVComment}
    Else
      Return New CommentAssignResult With {.Assignkey = mangelUid, .Assigntype = DocumentAssignType.MangelComment}
    End If
  End Function

End Module
End Namespace
