' Reads and writes a document's rows across the document tables, using TORTERIODataSource queries
' and InsertUpateManager inserts and updates, and prepares pictures before they are stored. For a
' new document InsertDocument runs first: it inserts the ixDoc row, reads back its id, and only
' then writes the T_DOC_EXT row, the content through UpdateDocumentDBData and the assignments, all
' keyed by that id. InsertDocument, UpdateDocument and SelectDocument share one metadata column
' set, written through SetExtParameters and read back in SelectDocument, with contract dates
' passed through ToDatum and FromDatum. Assignment queries choose their key column from the
' runtime type of the key in KeyCondition. The picture helpers work on byte arrays alone.
Imports System.Data.Common
Imports System.IO
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.Documents.DocumentHelper

''' <summary>
''' Database side of the documents: ixDoc (index row: key, name, folder, extension, category and
''' word), T_DOC_EXT (metadata), T_DOC_BIN (content stored in the database), T_DOC_ASSIGN
''' (documents assigned to further objects), T_DOC_CLIPBOARD (the user's document clipboard),
''' T_DOC_CAT / T_DOC_WORDTOCAT (categories and their words) and T_DOC_SCHLAGWORT (keywords).
''' Dates of the contract fields are kept as dd.MM.yyyy text, as FDoc writes them.
''' </summary>
Public Class FMDocuments

    ''' <summary>
    ''' Fixed pattern for the contract date text columns; ToDatum writes it and FromDatum parses
    ''' only text in exactly this shape.
    ''' </summary>
    Private Const DatumFormat As String = "dd.MM.yyyy"

    ''' <summary>
    ''' A missing date is stored as an empty string rather than NULL, e.g. Nothing gives "" and 3
    ''' March 2024 gives "03.03.2024".
    ''' </summary>
    Private Shared Function ToDatum(d As Date?) As String
        Return If(d.HasValue, d.Value.ToString(DatumFormat), "")
    End Function

    Private Shared Function FromDatum(value As Object) As Date?
        Dim d As Date
        ' Invariant culture keeps parsing independent of the server's regional settings; empty or
        ' differently formatted text fails the exact parse and yields Nothing.
        If Date.TryParseExact(value.ToString, DatumFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

#Region "Dokumente"

    ''' <summary>
    ''' Writes a new document (index, metadata, content when it has some, and its assignments) and
    ''' returns its id.
    ''' </summary>
    Public Shared Function InsertDocument(ds As TORTERIODataSource, doc As Document, uid As Integer, crdat As Date?) As Integer
        ' One timestamp serves both the ixDoc and the T_DOC_EXT row, so their CRDAT values match.
        Dim created As Date = If(crdat, Now)
        ' Only a file document with a target file keeps a folder in Path; every other document
        ' gets "", which SelectDocument later treats as having no folder.
        Dim folder As String = If(doc.DataType = DocumentDataType.File AndAlso Not String.IsNullOrEmpty(doc.DestFile), Path.GetDirectoryName(doc.DestFile), "")

        Dim ix As New InsertUpateManager(ds, "ixDoc")
        ' The key type is stored as the enum name; SelectDocument and SelectDocuments compare
        ' against that same text.
        ix.AddDataParameter("RKV", doc.KeyType.ToString)
        ix.AddDataParameter("RKVID", If(doc.Key, ""))
        ix.AddDataParameter("Name", If(doc.Name, ""))
        ' An empty Label falls back to Bezeichnung here, whereas UpdateDocument writes Label as it
        ' is.
        ix.AddDataParameter("Label", If(String.IsNullOrEmpty(doc.Label), If(doc.Bezeichnung, ""), doc.Label))
        ix.AddDataParameter("Tooltip", If(doc.Kurzinfo, ""))
        ix.AddDataParameter("Path", folder)
        ix.AddDataParameter("Ext", If(doc.Ext, ""))
        ix.AddDataParameter("Type", CInt(doc.DataType))
        ix.AddDataParameter("Categories", doc.Category)
        ix.AddDataParameter("Words", doc.Word)
        ix.AddDataParameter("ContextId", doc.ContextID)
        ix.AddDataParameter("UId", uid)
        ix.AddDataParameter("CRDAT", created)
        ix.PerformInsert()
        ' Reads the new id back as the highest ixDoc ID with this key and writes it to doc.Id,
        ' because UpdateDocumentDBData below reads doc.Id.
        Dim docId As Integer = CInt(ds.GetValue("SELECT MAX(ID) FROM ixDoc WHERE RKVID=@key", ds.GetNewParameter("@key", If(doc.Key, ""))))
        doc.Id = docId

        Dim ext As New InsertUpateManager(ds, "T_DOC_EXT")
        ext.AddDataParameter("DocID", docId)
        SetExtParameters(ext, doc)
        ext.AddDataParameter("CRUID", uid)
        ext.AddDataParameter("CRDAT", created)
        ext.PerformInsert()

        ' Content is written only when the document carries data; a document without data gets no
        ' T_DOC_BIN row here.
        If doc.Data IsNot Nothing Then UpdateDocumentDBData(ds, doc, uid)

        If doc.DocumentAssigns IsNot Nothing Then
            For Each assign In doc.DocumentAssigns
                ' Each assignment is pointed at the new id before insertion, which also changes
                ' the caller's DocumentAssign objects.
                assign.DocId = docId
                InsertDocumentAssign(ds, assign, uid)
            Next
        End If
        Return docId
    End Function

    ''' <summary>
    ''' Insert and update both use this method, so a T_DOC_EXT column added here reaches both paths.
    ''' </summary>
    Private Shared Sub SetExtParameters(im As InsertUpateManager, doc As Document)
        im.AddDataParameter("RKV_ID", If(doc.Key, ""))
        im.AddDataParameter("CategoryId", doc.Category)
        im.AddDataParameter("WID", doc.Word)
        im.AddDataParameter("Bezeichnung", If(doc.Bezeichnung, ""))
        im.AddDataParameter("Kurzinfo", If(doc.Kurzinfo, ""))
        im.AddDataParameter("AZ", If(doc.Aktenzeichnung, ""))
        im.AddDataParameter("Datum_Vertrag", ToDatum(doc.DatumVertrag))
        im.AddDataParameter("Datum_Beginn", ToDatum(doc.DatumBegin))
        im.AddDataParameter("Datum_Ende", ToDatum(doc.DatumEnde))
        im.AddDataParameter("Datum_Erinnerung", ToDatum(doc.DatumErinnerung))
        ' A company id of 0 is stored as -1, the same value SelectDocument uses when FirmenID is
        ' empty.
        im.AddDataParameter("FirmenID", If(doc.Firma = 0, -1, doc.Firma))
        im.AddDataParameter("Schlagwoerter", If(doc.Schlagwoerter, ""))
        im.AddDataParameter("Schlagwoerter2", If(doc.Schlagwoerter2, ""))
        ' The retention dates are passed as dates, unlike the contract dates above, which go
        ' through ToDatum as text.
        im.AddDataParameter("LaufzeitVon", doc.LaufzeitVon)
        im.AddDataParameter("LaufzeitBis", doc.LaufzeitBis)
        im.AddDataParameter("Sub_Key_Type", If(doc.Sub_Key_Type, ""))
        im.AddDataParameter("Sub_Key_Value", If(doc.Sub_Key_Value, ""))
    End Sub

    ''' <summary>
    ''' Writes the metadata of a stored document.
    ''' </summary>
    Public Shared Sub UpdateDocument(ds As TORTERIODataSource, doc As Document, uid As Integer)
        ' Updates only name, label, tooltip, category, word and user; key, path, extension and
        ' type keep the values from the insert.
        Dim ix As New InsertUpateManager(ds, "ixDoc")
        ix.AddDataParameter("Name", If(doc.Name, ""))
        ix.AddDataParameter("Label", If(doc.Label, ""))
        ix.AddDataParameter("Tooltip", If(doc.Kurzinfo, ""))
        ix.AddDataParameter("Categories", doc.Category)
        ix.AddDataParameter("Words", doc.Word)
        ix.AddDataParameter("UId", uid)
        ix.AddWhereParameter("ID", doc.Id)
        ix.PerformUpdate()

        ' The T_DOC_EXT update sets no CRUID or CRDAT, so the creation values stay as
        ' InsertDocument wrote them.
        Dim ext As New InsertUpateManager(ds, "T_DOC_EXT")
        SetExtParameters(ext, doc)
        ext.AddWhereParameter("DocID", doc.Id)
        ext.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Writes the content of the document (Data as it is, with its BinaryFormat) to T_DOC_BIN.
    ''' </summary>
    Public Shared Sub UpdateDocumentDBData(ds As TORTERIODataSource, doc As Document, uid As Integer)
        ' Decides between updating the existing content row and inserting a first one, so each
        ' document keeps at most one T_DOC_BIN row through this method.
        Dim exists = CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_BIN WHERE DocID=@id", ds.GetNewParameter("@id", doc.Id))) > 0
        Dim bin As New InsertUpateManager(ds, "T_DOC_BIN")
        bin.AddDataParameter("Data", doc.Data, DbType.Binary)
        bin.AddDataParameter("BinaryFormat", CInt(doc.BinaryFormat))
        bin.AddDataParameter("Thumbnail", doc.Thumbnail, DbType.Binary)
        ' A hash already on the document is kept; otherwise it is computed over the decompressed
        ' bytes, not over the stored Data, and with no data the hash is "".
        bin.AddDataParameter("MD5Hash", If(doc.MD5Hash, If(doc.Data Is Nothing, "", GetMD5Hash(doc.GetDecompressedData()))))
        bin.AddDataParameter("FileCreatedDate", doc.FileCreateDate)
        bin.AddDataParameter("FileChangedDate", doc.FileChangeDate)
        If exists Then
            bin.AddCHParameters(uid)
            bin.AddWhereParameter("DocID", doc.Id)
            bin.PerformUpdate()
        Else
            bin.AddDataParameter("DocID", doc.Id)
            bin.AddCRParameters(uid)
            bin.PerformInsert()
        End If
    End Sub

    ''' <summary>
    ''' The document with its metadata; withData also loads the content from T_DOC_BIN. DestFile
    ''' is the file of a file document, otherwise Name.Ext.
    ''' </summary>
    Public Shared Function SelectDocument(ds As TORTERIODataSource, docId As Integer, Optional withData As Boolean = True) As Document
        ' LEFT JOINs return the document even without a metadata, category or content row, leaving
        ' those columns DBNull; Data and Thumbnail are selected only when withData is set.
        Dim sql = "SELECT ix.ID, ix.RKV, ix.RKVID, ix.Name, ix.Label, ix.Path, ix.Ext, ix.Type, ix.ContextId, ext.CategoryId, ext.WID, ext.Bezeichnung, ext.Kurzinfo, ext.AZ," & vbNewLine &
                  " ext.Datum_Vertrag, ext.Datum_Beginn, ext.Datum_Ende, ext.Datum_Erinnerung, ext.FirmenID, ext.Schlagwoerter, ext.Schlagwoerter2, ext.LaufzeitVon, ext.LaufzeitBis," & vbNewLine &
                  " ext.Sub_Key_Type, ext.Sub_Key_Value, cat.ProvidedName, bin.BinaryFormat, bin.MD5Hash, bin.FileCreatedDate, bin.FileChangedDate" &
                  If(withData, ", bin.Data, bin.Thumbnail", "") & vbNewLine &
                  "FROM ixDoc ix LEFT JOIN T_DOC_EXT ext ON ext.DocID = ix.ID LEFT JOIN T_DOC_CAT cat ON cat.CategoryID = ext.CategoryId" & vbNewLine &
                  "LEFT JOIN T_DOC_BIN bin ON bin.DocID = ix.ID WHERE ix.ID=@id"
        Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@id", docId))
        ' An unknown id gives Nothing rather than an empty Document.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Dim r = dt.Rows(0)
        Dim doc As New Document With {
            .Id = CInt(r("ID")),
            .Key = r("RKVID").ToString,
            .Name = r("Name").ToString,
            .Label = r("Label").ToString,
            .Ext = r("Ext").ToString,
            .ContextID = FMCommon.CheckDBNull(r("ContextId"), 0),
            .Category = FMCommon.CheckDBNull(r("CategoryId"), 0),
            .Word = FMCommon.CheckDBNull(r("WID"), 0),
            .Bezeichnung = r("Bezeichnung").ToString,
            .Kurzinfo = r("Kurzinfo").ToString,
            .Aktenzeichnung = r("AZ").ToString,
            .DatumVertrag = FromDatum(r("Datum_Vertrag")),
            .DatumBegin = FromDatum(r("Datum_Beginn")),
            .DatumEnde = FromDatum(r("Datum_Ende")),
            .DatumErinnerung = FromDatum(r("Datum_Erinnerung")),
            .Firma = FMCommon.CheckDBNull(r("FirmenID"), -1),
            .Schlagwoerter = r("Schlagwoerter").ToString,
            .Schlagwoerter2 = r("Schlagwoerter2").ToString,
            .LaufzeitVon = FMCommon.CheckDBNull(Of Date?)(r("LaufzeitVon")),
            .LaufzeitBis = FMCommon.CheckDBNull(Of Date?)(r("LaufzeitBis")),
            .Sub_Key_Type = r("Sub_Key_Type").ToString,
            .Sub_Key_Value = r("Sub_Key_Value").ToString,
            .ProvidedName = r("ProvidedName").ToString,
            .BinaryFormat = CType(FMCommon.CheckDBNull(r("BinaryFormat"), 0), DocumentBinaryFormat),
            .MD5Hash = r("MD5Hash").ToString,
            .FileCreateDate = FMCommon.CheckDBNull(Of Date?)(r("FileCreatedDate")),
            .FileChangeDate = FMCommon.CheckDBNull(Of Date?)(r("FileChangedDate"))}
        Dim keyType As DocumentKeyType
        ' Case-insensitive parsing of the stored enum name; text that names no DocumentKeyType
        ' leaves KeyType at its default.
        If [Enum].TryParse(r("RKV").ToString, True, keyType) Then doc.KeyType = keyType
        doc.DataType = CType(FMCommon.CheckDBNull(r("Type"), 0), DocumentDataType)
        ' Recombines the folder from InsertDocument with the file name; an empty Path gives the
        ' bare file name.
        doc.DestFile = If(r("Path").ToString <> "", Path.Combine(r("Path").ToString, doc.FileName), doc.FileName)
        ' Data and Thumbnail are read only here, because without withData the query does not
        ' select those columns and reading them would throw.
        If withData Then
            doc.Data = FMCommon.CheckDBNull(r("Data"), CType(Nothing, Byte()))
            doc.Thumbnail = FMCommon.CheckDBNull(r("Thumbnail"), CType(Nothing, Byte()))
        End If
        Return doc
    End Function

    ''' <summary>
    ''' Deletes the rows of a document (its file is left alone).
    ''' </summary>
    Public Shared Sub DeleteDocument(ds As TORTERIODataSource, docId As Integer)
        ' The dependent tables are cleared before the ixDoc row, which goes last.
        For Each table In {"T_DOC_ASSIGN", "T_DOC_CLIPBOARD", "T_DOC_BIN", "T_DOC_EXT"}
            ds.ExcecuteNonQuery("DELETE FROM " & table & " WHERE DocID=@id", ds.GetNewParameter("@id", docId))
        Next
        ds.ExcecuteNonQuery("DELETE FROM ixDoc WHERE ID=@id", ds.GetNewParameter("@id", docId))
    End Sub

    ''' <summary>
    ''' The INNER JOIN leaves out documents without a T_DOC_EXT row; the id appears twice, as ID and
    ''' as DocID.
    ''' </summary>
    Private Const DocListSql As String = "SELECT ix.ID, ix.ID as DocID, ix.RKVID, ext.RKV_ID, ix.Name, ix.Label, ix.Ext, ix.Path, ix.Tooltip, ext.CategoryId, ext.WID, ext.Bezeichnung, ext.Kurzinfo, ext.AZ," & vbNewLine &
                                         " ext.Schlagwoerter, ext.Schlagwoerter2, ext.LaufzeitVon, ext.LaufzeitBis, ext.CRUID, ix.CRDAT" & vbNewLine &
                                         "FROM ixDoc ix INNER JOIN T_DOC_EXT ext ON ext.DocID = ix.ID" & vbNewLine

    ''' <summary>
    ''' Documents of a key in a category and word.
    ''' </summary>
    Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As DocumentKeyType, key As String, categoryId As Integer, wordId As Integer) As DataTable
        ' The key type is compared as its enum name, matching the text InsertDocument writes to
        ' ixDoc.RKV.
        Return ds.RunQuery(DocListSql & "WHERE ix.RKV=@keytype AND ext.RKV_ID=@key AND ext.CategoryId=@cat AND ext.WID=@wid ORDER BY ix.ID",
                           ds.GetNewParameter("@keytype", keyType.ToString), ds.GetNewParameter("@key", key), ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wordId))
    End Function

    ''' <summary>
    ''' Documents of a key in a category and word whose retention has not run out.
    ''' </summary>
    Public Shared Function GetAlleDokumente(ds As TORTERIODataSource, key As String, categoryId As Integer, wordId As Integer) As DataTable
        ' GETDATE uses the database server's clock; a document with no LaufzeitBis always counts
        ' as current.
        Return ds.RunQuery(DocListSql & "WHERE ext.RKV_ID=@key AND ext.CategoryId=@cat AND ext.WID=@wid AND (ext.LaufzeitBis IS NULL OR ext.LaufzeitBis > GETDATE()) ORDER BY ix.ID",
                           ds.GetNewParameter("@key", key), ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wordId))
    End Function

    ''' <summary>
    ''' The documents of a comma separated id list.
    ''' </summary>
    Public Shared Function GetAlleDokumenteByDocIDs(ds As TORTERIODataSource, docIds As String) As DataTable
        ' The comma-separated list is split in the database by dbo.spSplitString, whose PNR column
        ' holds each part, so the ids travel as one parameter.
        Return ds.RunQuery(DocListSql & "WHERE ix.ID IN (SELECT PNR FROM dbo.spSplitString(@ids, ',')) ORDER BY ix.ID", ds.GetNewParameter("@ids", docIds))
    End Function

    ''' <summary>
    ''' Number of documents of the key, together with the documents of the extra keys in the extra
    ''' categories and words.
    ''' </summary>
    Public Shared Function GetDocumentCount(ds As TORTERIODataSource, key As String, extraRkvIds As IEnumerable(Of String), extraCatIds As IEnumerable(Of Integer), extraWordIds As IEnumerable(Of Integer)) As Integer
        ' The extra condition goes inside the parentheses, so its OR widens only the key match.
        Dim sql = "SELECT COUNT(*) FROM T_DOC_EXT WHERE (T_DOC_EXT.RKV_ID=@key " & GetDocumentExtraSqlCondition("T_DOC_EXT", extraRkvIds, extraCatIds, extraWordIds) & ")"
        Return CInt(ds.GetValue(sql, ds.GetNewParameter("@key", key)))
    End Function

    ''' <summary>
    ''' " OR (...)" that adds the documents of further keys (in the given categories and words) to
    ''' a document filter on table; "" without further keys.
    ''' </summary>
    Public Shared Function GetDocumentExtraSqlCondition(table As String, rkvIds As IEnumerable(Of String), catIds As IEnumerable(Of Integer), wordIds As IEnumerable(Of Integer)) As String
        ' Without extra keys the result is "", so the calling query keeps only its own filter; the
        ' category and word filters are added only when their lists are non-empty.
        If rkvIds Is Nothing OrElse Not rkvIds.Any Then Return ""
        ' Quotes are doubled because the keys are written into the SQL text, e.g. keys A and B'C
        ' with category 3 give " OR (T.RKV_ID IN ('A','B''C') AND T.CategoryId IN (3))".
        Dim cond = $"{table}.RKV_ID IN ('{String.Join("','", rkvIds.Select(Function(k) k.Replace("'", "''")))}')"
        If catIds?.Any Then cond &= $" AND {table}.CategoryId IN ({String.Join(",", catIds)})"
        If wordIds?.Any Then cond &= $" AND {table}.WID IN ({String.Join(",", wordIds)})"
        Return " OR (" & cond & ")"
    End Function

    ''' <summary>
    ''' Documents of the given keys in a category and word as report universe (dox_ columns).
    ''' </summary>
    Public Shared Function GetDefualtDokumentUniverseData(ds As TORTERIODataSource, rkvIds As String, categoryId As Integer, wordId As Integer) As DataTable
        Dim sql = "SELECT ext.RKV_ID as dox_txt_rkv_id, ix.ID as dox_num_DocID, ix.Name as dox_txt_Name, ix.Ext as dox_txt_Ext, ext.Bezeichnung as dox_txt_Bezeichnung," & vbNewLine &
                  " ext.AZ as dox_txt_AZ, ext.Schlagwoerter as dox_txt_Schlagwoerter, ix.CRDAT as dox_dat_CRDAT" & vbNewLine &
                  "FROM ixDoc ix INNER JOIN T_DOC_EXT ext ON ext.DocID = ix.ID" & vbNewLine &
                  "WHERE ext.RKV_ID IN (SELECT PNR FROM dbo.spSplitString(@ids, ',')) AND ext.CategoryId=@cat AND ext.WID=@wid ORDER BY ext.RKV_ID, ix.ID"
        ' A Nothing key list is sent as "", so the IN list is built from an empty string.
        Return ds.RunQuery(sql, ds.GetNewParameter("@ids", If(rkvIds, "")), ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wordId))
    End Function

    ''' <summary>
    ''' The keyword definitions of a kind ("Schlagwort" or "Schlagwort2"), column Schlagwort.
    ''' </summary>
    Public Shared Function GetAlleSchlagwortdefinitionen(ds As TORTERIODataSource, typ As String) As DataTable
        ' Sorted by keyword text for display.
        Return ds.RunQuery("SELECT AutoID, Schlagwort FROM T_DOC_SCHLAGWORT WHERE Typ=@typ ORDER BY Schlagwort", ds.GetNewParameter("@typ", typ))
    End Function

#End Region

#Region "Kategorien"

    ''' <summary>
    ''' Creates the category when it does not exist.
    ''' </summary>
    Public Shared Sub CreateCategory(ds As TORTERIODataSource, categoryId As Integer, providedName As String, category As String, catDir As String)
        ' An existing category is left untouched, so a different name or folder passed here is not
        ' written.
        If CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_CAT WHERE CategoryID=@cat", ds.GetNewParameter("@cat", categoryId))) > 0 Then Return
        Dim im As New InsertUpateManager(ds, "T_DOC_CAT")
        im.AddDataParameter("CategoryID", categoryId)
        im.AddDataParameter("Category", category)
        im.AddDataParameter("CatDir", catDir)
        im.AddDataParameter("ProvidedName", providedName)
        im.PerformInsert()
    End Sub

    ''' <summary>
    ''' Creates the word of a category when it does not exist.
    ''' </summary>
    Public Shared Sub CreateWord(ds As TORTERIODataSource, categoryId As Integer, wordId As Integer, word As String)
        ' The same check-then-insert as CreateCategory, keyed on both category and word id.
        If CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_WORDTOCAT WHERE CategoryID=@cat AND WID=@wid", ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wordId))) > 0 Then Return
        Dim im As New InsertUpateManager(ds, "T_DOC_WORDTOCAT")
        im.AddDataParameter("CategoryID", categoryId)
        im.AddDataParameter("WID", wordId)
        im.AddDataParameter("Word", word)
        im.PerformInsert()
    End Sub

#End Region

#Region "Zuweisungen und Zwischenablage"

    ''' <summary>
    ''' A Nothing table gives an empty list, so callers can loop without a null check.
    ''' </summary>
    Private Shared Function ToAssigns(dt As DataTable) As IEnumerable(Of DocumentAssign)
        Dim result As New List(Of DocumentAssign)
        If dt Is Nothing Then Return result
        For Each r As DataRow In dt.Rows
            result.Add(New DocumentAssign With {
                .Id = CInt(r("ID")), .DocId = CInt(r("DocID")), .AssignType = CType(CInt(r("AssignType")), DocumentAssignType),
                .AssignKeyInt = FMCommon.CheckDBNull(Of Integer?)(r("AssignKeyInt")),
                .AssignKeyStr = FMCommon.CheckDBNull(Of String)(r("AssignKeyStr")),
                .AssignKeyUid = FMCommon.CheckDBNull(Of Guid?)(r("AssignKeyUid")),
                .CategoryId = FMCommon.CheckDBNull(Of Integer?)(r("CategoryID")),
                .WordId = FMCommon.CheckDBNull(Of Integer?)(r("WordID"))})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Condition on the key column that fits the key (Integer, String or Guid) plus its parameter.
    ''' </summary>
    Private Shared Function KeyCondition(ds As TORTERIODataSource, key As Object, params As List(Of DbParameter)) As String
        ' The parameter is always named @key; an Integer selects AssignKeyInt, a Guid
        ' AssignKeyUid, and anything else, including a String or Nothing, AssignKeyStr.
        params.Add(ds.GetNewParameter("@key", key))
        If TypeOf key Is Integer Then Return "AssignKeyInt=@key"
        If TypeOf key Is Guid Then Return "AssignKeyUid=@key"
        Return "AssignKeyStr=@key"
    End Function

    ''' <summary>
    ''' Assignments of one kind to one key; the key is given in the one of the three arguments
    ''' that fits its type.
    ''' </summary>
    Public Shared Function SelectDocumentAssigns(ds As TORTERIODataSource, assignType As DocumentAssignType, keyInt As Integer?, keyStr As String, keyUid As Guid?) As IEnumerable(Of DocumentAssign)
        ' When several keys are given, keyInt takes precedence over keyUid, which takes precedence
        ' over keyStr; e.g. keyInt 5 with keyStr "X" queries AssignKeyInt=5.
        Dim key As Object = If(keyInt.HasValue, CObj(keyInt.Value), If(keyUid.HasValue, CObj(keyUid.Value), keyStr))
        Dim params As New List(Of DbParameter) From {ds.GetNewParameter("@type", CInt(assignType))}
        Return ToAssigns(ds.RunQuery("SELECT * FROM T_DOC_ASSIGN WHERE AssignType=@type AND " & KeyCondition(ds, key, params) & " ORDER BY ID", params.ToArray))
    End Function

    ''' <summary>
    ''' The runtime type of key chooses the column through KeyCondition, so the integer 5 and the
    ''' string "5" query different columns.
    ''' </summary>
    Public Shared Function SelectDocumentAssignsWithCatId(ds As TORTERIODataSource, assignType As DocumentAssignType, key As Object, categoryId As Integer, wordId As Integer) As IEnumerable(Of DocumentAssign)
        Dim params As New List(Of DbParameter) From {ds.GetNewParameter("@type", CInt(assignType)), ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wordId)}
        Return ToAssigns(ds.RunQuery("SELECT * FROM T_DOC_ASSIGN WHERE AssignType=@type AND CategoryID=@cat AND WordID=@wid AND " & KeyCondition(ds, key, params) & " ORDER BY ID", params.ToArray))
    End Function

    ''' <summary>
    ''' Number of equal assignments (document, kind, key, category and word).
    ''' </summary>
    Public Shared Function ExistsDocumentAssign(ds As TORTERIODataSource, assign As DocumentAssign) As Integer
        ' ISNULL with -1 makes an empty category or word in the assignment match only rows whose
        ' column is also NULL (or -1).
        Dim params As New List(Of DbParameter) From {ds.GetNewParameter("@doc", assign.DocId), ds.GetNewParameter("@type", CInt(assign.AssignType)), ds.GetNewParameter("@cat", assign.CategoryId), ds.GetNewParameter("@wid", assign.WordId)}
        ' Returns a count, not a Boolean; a result above 0 means the same assignment already
        ' exists.
        Return CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_ASSIGN WHERE DocID=@doc AND AssignType=@type AND ISNULL(CategoryID,-1)=ISNULL(@cat,-1) AND ISNULL(WordID,-1)=ISNULL(@wid,-1) AND " &
                                KeyCondition(ds, assign.AssignKey, params), params.ToArray))
    End Function

    Public Shared Sub InsertDocumentAssign(ds As TORTERIODataSource, assign As DocumentAssign, uid As Integer)
        Dim im As New InsertUpateManager(ds, "T_DOC_ASSIGN")
        im.AddDataParameter("DocID", assign.DocId)
        im.AddDataParameter("AssignType", CInt(assign.AssignType))
        im.AddDataParameter("AssignKeyInt", assign.AssignKeyInt)
        im.AddDataParameter("AssignKeyStr", assign.AssignKeyStr)
        im.AddDataParameter("AssignKeyUid", assign.AssignKeyUid)
        im.AddDataParameter("CategoryID", assign.CategoryId)
        im.AddDataParameter("WordID", assign.WordId)
        im.AddDataParameter("CRUID", uid)
        im.AddDataParameter("CRDAT", Now)
        im.PerformInsert()
    End Sub

    ''' <summary>
    ''' Removes one assignment by its own ID, not by document.
    ''' </summary>
    Public Shared Sub DeleteDocumentAssign(ds As TORTERIODataSource, assignId As Integer)
        ds.ExcecuteNonQuery("DELETE FROM T_DOC_ASSIGN WHERE ID=@id", ds.GetNewParameter("@id", assignId))
    End Sub

    ''' <summary>
    ''' Counts per user, so the same document may be on several users' clipboards.
    ''' </summary>
    Public Shared Function ExistsDocumentInClipboard(ds As TORTERIODataSource, docId As Integer, uid As Integer) As Integer
        Return CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_CLIPBOARD WHERE DocID=@doc AND UID=@uid", ds.GetNewParameter("@doc", docId), ds.GetNewParameter("@uid", uid)))
    End Function

    ''' <summary>
    ''' Performs no duplicate check; ExistsDocumentInClipboard supplies the count for that.
    ''' </summary>
    Public Shared Sub InsertDocumentToClipboard(ds As TORTERIODataSource, docId As Integer, uid As Integer)
        Dim im As New InsertUpateManager(ds, "T_DOC_CLIPBOARD")
        im.AddDataParameter("DocID", docId)
        im.AddDataParameter("UID", uid)
        im.AddDataParameter("CRDAT", Now)
        im.PerformInsert()
    End Sub

#End Region

#Region "Bilder"

    ''' <summary>
    ''' Listed in lower case because IsPicture lowers the extension before comparing.
    ''' </summary>
    Private Shared ReadOnly PictureExtensions As String() = {".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tif", ".tiff", ".heic"}

    Public Shared Function IsPicture(fileName As String) As Boolean
        ' A Nothing or extensionless name has the extension "", which is not in the list, so the
        ' result is False.
        Return PictureExtensions.Contains(Path.GetExtension(If(fileName, "")).ToLower)
    End Function

    ''' <summary>
    ''' Turns a photo upright as its EXIF orientation (tag 0x0112) says; other data is returned as
    ''' it is.
    ''' </summary>
    Public Shared Function CorrectPictureOrientation(data As Byte()) As Byte()
        Return CorrectPictureOrientationAndResize(data, Nothing)
    End Function

    ''' <summary>
    ''' As CorrectPictureOrientation, and scales the picture down to fit into size.
    ''' </summary>
    Public Shared Function CorrectPictureOrientationAndResize(data As Byte(), size As Size?) As Byte()
        ' Nothing is passed through unchanged.
        If data Is Nothing Then Return Nothing
        Try
            ' Bytes that are not an image make FromStream throw ArgumentException, which the
            ' handler below answers with the original data.
            Using ms As New MemoryStream(data), img As Image = Image.FromStream(ms)
                Dim flip = RotateFlipType.RotateNoneFlipNone
                ' Only orientation values 3, 6 and 8 rotate (by 180, 90 and 270 degrees); any
                ' other value, including the mirrored ones, leaves the picture as it is.
                If img.PropertyIdList.Contains(&H112) Then
                    Select Case BitConverter.ToUInt16(img.GetPropertyItem(&H112).Value, 0)
                        Case 3 : flip = RotateFlipType.Rotate180FlipNone
                        Case 6 : flip = RotateFlipType.Rotate90FlipNone
                        Case 8 : flip = RotateFlipType.Rotate270FlipNone
                    End Select
                End If
                ' With no rotation and no size the original bytes return unchanged, so the image
                ' is not re-encoded.
                If flip = RotateFlipType.RotateNoneFlipNone AndAlso Not size.HasValue Then Return data
                img.RotateFlip(flip)
                ' The tag is removed after rotating so that a viewer does not turn the already
                ' upright picture a second time.
                If img.PropertyIdList.Contains(&H112) Then img.RemovePropertyItem(&H112)
                Dim scale = 1.0
                ' The scale never exceeds 1, so pictures are only shrunk: 4000×3000 into 800×800
                ' gives Min(0.2, 0.267) = 0.2 and thus 800×600.
                If size.HasValue Then scale = Math.Min(1.0, Math.Min(size.Value.Width / img.Width, size.Value.Height / img.Height))
                Using result As New MemoryStream
                    If scale < 1.0 Then
                        ' Math.Max keeps each side at least 1 pixel for very thin pictures.
                        Using scaled As New Bitmap(img, Math.Max(1, CInt(img.Width * scale)), Math.Max(1, CInt(img.Height * scale)))
                            ' Output is JPEG whenever the picture is rewritten, whatever the input
                            ' format was.
                            scaled.Save(result, Imaging.ImageFormat.Jpeg)
                        End Using
                    Else
                        img.Save(result, Imaging.ImageFormat.Jpeg)
                    End If
                    Return result.ToArray
                End Using
            End Using
        Catch ex As ArgumentException
            ' Only ArgumentException is caught; other exceptions reach the caller.
            Return data
        End Try
    End Function

#End Region

End Class
