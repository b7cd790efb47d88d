' Fills a Word template once for each row of a DataTable and joins the results into one document,
' using the Xceed DocX library. The public NewWordFromTemplate overloads create the target
' document on a path or a stream and pass it to the private overload. For each row, that overload
' applies the template and collects the {{...}} placeholders from the body, headers and footers.
' It groups placeholders that lie between subtable_start and subtable_end markers and hands them
' to ReplaceTextsRecursive. That method repeats subtable blocks once per child row, builds Word
' tables from DataRow() columns through GetTable, and writes values, images and hyperlinks into
' the paragraphs. The first row is rendered into the main document itself; each later row is
' rendered separately and appended, and the main document is saved once at the end.
Imports Xceed.Words.NET
Imports TORTERIO.XMLStructure
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace Report
''' <summary>
''' Every member is Shared and the class declares no fields, so data moves between the methods only
''' through parameters, mostly the DocX being built and the current DataRow.
''' </summary>
Public Class Word

    ''' <summary>
    ''' er erstellt ein Word-Dokument aus der Vorlage
    ''' </summary>
    Public Shared Sub NewWordFromTemplate(ds As TORTERIO.XMLStructure.TORTERIODataSource, templatePath As String, outPutPath As String, data As DataTable)
        ' A missing template ends the call quietly: nothing is thrown and no output is written.
        If IO.File.Exists(templatePath) Then
            ' The old output file is deleted before the row check, so a call with an empty or
            ' Nothing table still removes an existing file and writes no new one.
            If (IO.File.Exists(outPutPath)) Then
                IO.File.Delete(outPutPath)
            End If
            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                ' The Using block disposes the document only after the private overload has filled
                ' and saved it.
                Using mainDoc As DocX = DocX.Create(outPutPath, DocumentTypes.Document)
                    NewWordFromTemplate(ds, templatePath, mainDoc, data)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' er erstellt ein Word-Dokument aus einem Stream
    ''' </summary>
    Public Shared Sub NewWordFromTemplate(ds As TORTERIO.XMLStructure.TORTERIODataSource, templatePath As String, stream As IO.Stream, data As DataTable)
        ' Unlike the path overload, this one deletes nothing; the caller supplies and owns the
        ' stream, which receives the document when the private overload saves it.
        If IO.File.Exists(templatePath) Then
            If Not data Is Nothing AndAlso data.Rows.Count > 0 Then
                Using mainDoc As DocX = DocX.Create(stream, DocumentTypes.Document)
                    NewWordFromTemplate(ds, templatePath, mainDoc, data)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders every row of data into mainDoc, which must be freshly created, because the template
    ''' is applied onto it for the first row.
    ''' </summary>
    Private Shared Sub NewWordFromTemplate(ds As TORTERIO.XMLStructure.TORTERIODataSource, templatePath As String, mainDoc As DocX, data As DataTable)


        'er öffnet die Vorlage
        Dim firstDoc As Boolean = True
        ' Display names are cached across rows and reloaded only when the area number changes, so
        ' consecutive rows of the same area share one lookup.
        Dim columnDisplayNames As Dictionary(Of String, String) = Nothing
        ' Starts at -1, which matches the value a row gets when it has no area, so for such rows
        ' only the empty-cache check at the condition below forces the first load.
        Dim lastAreaNumber As Integer = -1

        'er durchläuft jeden Auftrag
        For Each row In data.Rows
            'Stream wo das einzelne Dokument gestaltet wird
            Using tDocStream As New IO.MemoryStream
                Dim tDoc As DocX = Nothing
                ' The first row renders straight into mainDoc; every later row gets its own
                ' in-memory document, which is appended and disposed at the end of the iteration.
                If firstDoc Then
                    tDoc = mainDoc
                Else
                    tDoc = DocX.Create(tDocStream, DocumentTypes.Document)
                End If

                If Not tDoc Is Nothing Then
                    ' Applying the template resets the document's content to the template, so each
                    ' row starts from unfilled placeholders.
                    tDoc.ApplyTemplate(templatePath)

                    Dim areaNumber As Integer = -1
                    ' The area is -1 when the column atv_num_Bereich is missing or holds DBNull.
                    If data.Columns.Contains("atv_num_Bereich") AndAlso Not IsDBNull(row("atv_num_Bereich")) Then areaNumber = row("atv_num_Bereich")
                    'wenn sich die Bereichsnummer ändert müssen wir die displaynames neu holen
                    If areaNumber <> lastAreaNumber OrElse columnDisplayNames Is Nothing OrElse columnDisplayNames.Count = 0 Then
                        ' Example: rows with areas 3, 3, 5 load names on the first row, reuse them
                        ' on the second and reload on the third; an empty result is reloaded for
                        ' every row.
                        columnDisplayNames = Word.GetColumnDisplayNames(ds, areaNumber, data.TableName)
                    End If
                    lastAreaNumber = areaNumber
                    ' A copy of the body paragraphs; header and footer paragraphs are appended
                    ' below, so one loop covers every part of the page.
                    Dim tParagraphs As New List(Of Paragraph)(tDoc.Paragraphs)

                    ' Matches the smallest {{...}} span without a closing brace inside, for
                    ' example "{{Name}}" in "Dear {{Name}},".
                    Dim reg As New Regex("\{\{([^\}]*)\}\}")
                    Dim allMatches As List(Of Match) = New List(Of Match)
                    ' Only the Value of each match is used later; each paragraph is tested by
                    ' text, so match positions in the document text do not matter.
                    Dim textMatches As MatchCollection = reg.Matches(tDoc.Text)
                    If textMatches?.Count > 0 Then allMatches.AddRange(textMatches.OfType(Of Match))
                    ' Each header and footer variant that exists adds its placeholders, read from
                    ' its XML text, and its paragraphs to the same lists as the body.
                    If Not tDoc.Footers?.First Is Nothing Then
                        Dim footerMatch As MatchCollection = reg.Matches(tDoc.Footers.First.Xml.Value)
                        If footerMatch?.Count > 0 Then allMatches.AddRange(footerMatch.OfType(Of Match))
                        tParagraphs.AddRange(tDoc.Footers.First.Paragraphs)
                    End If
                    If Not tDoc.Footers?.Even Is Nothing Then
                        Dim footerMatch As MatchCollection = reg.Matches(tDoc.Footers.Even.Xml.Value)
                        If footerMatch?.Count > 0 Then allMatches.AddRange(footerMatch.OfType(Of Match))
                        tParagraphs.AddRange(tDoc.Footers.Even.Paragraphs)
                    End If
                    If Not tDoc.Footers?.Odd Is Nothing Then
                        Dim footerMatch As MatchCollection = reg.Matches(tDoc.Footers.Odd.Xml.Value)
                        If footerMatch?.Count > 0 Then allMatches.AddRange(footerMatch.OfType(Of Match))
                        tParagraphs.AddRange(tDoc.Footers.Odd.Paragraphs)
                    End If
                    If Not tDoc.Headers?.First Is Nothing Then
                        Dim headerMatch As MatchCollection = reg.Matches(tDoc.Headers.First.Xml.Value)
                        If headerMatch?.Count > 0 Then allMatches.AddRange(headerMatch.OfType(Of Match))
                        tParagraphs.AddRange(tDoc.Headers.First.Paragraphs)
                    End If
                    If Not tDoc.Headers?.Even Is Nothing Then
                        Dim headerMatch As MatchCollection = reg.Matches(tDoc.Headers.Even.Xml.Value)
                        If headerMatch?.Count > 0 Then allMatches.AddRange(headerMatch.OfType(Of Match))
                        tParagraphs.AddRange(tDoc.Headers.Even.Paragraphs)
                    End If
                    If Not tDoc.Headers?.Odd Is Nothing Then
                        Dim headerMatch As MatchCollection = reg.Matches(tDoc.Headers.Odd.Xml.Value)
                        If headerMatch?.Count > 0 Then allMatches.AddRange(headerMatch.OfType(Of Match))
                        tParagraphs.AddRange(tDoc.Headers.Odd.Paragraphs)
                    End If


                    ' Without any placeholder, the row is appended unchanged and template pictures
                    ' are not replaced either, since that call sits inside this branch.
                    If allMatches?.Count > 0 Then
                        ' Keyed by placeholder text, so a placeholder that appears in several
                        ' top-level paragraphs is one element holding all of those paragraphs.
                        Dim dictElementsToReplace As Dictionary(Of String, FoundElement) = New Dictionary(Of String, FoundElement)
                        ' Holds the subtable_start elements still open; the top is the innermost
                        ' block, which makes nested subtables possible.
                        Dim tTableFoundElementStack As Stack(Of FoundElement) = New Stack(Of FoundElement)

                        For Each tParagraph As Paragraph In tParagraphs
                            ' While a block is open, every paragraph is added to each open block,
                            ' so an outer block also owns the paragraphs of the blocks nested in
                            ' it, including the paragraph holding the closing marker.
                            If tTableFoundElementStack.Count > 0 Then
                                For Each tTableFoundElement As FoundElement In tTableFoundElementStack
                                    tTableFoundElement.AddParagraph(tParagraph)
                                Next
                            End If

                            Dim foundElementMatchesForPara As List(Of Match) = New List(Of Match)
                            ' allMatches holds one entry per occurrence; this set keeps a
                            ' placeholder that occurs twice from being handled twice for the same
                            ' paragraph.
                            Dim foundElementTextForPara As HashSet(Of String) = New HashSet(Of String)
                            For Each match In allMatches
                                ' The containment test ignores case, so {{Name}} and {{name}} both
                                ' find the same paragraph text.
                                If match.Success AndAlso Not foundElementTextForPara.Contains(match.Value) AndAlso tParagraph.Text.ToLower.Contains(match.Value.ToLower) Then
                                    Dim foundElement As FoundElement = New FoundElement(match.Value, match, tParagraph)
                                    ' A start marker becomes a sub-element of the enclosing block
                                    ' or, if none is open, a top-level element; it is then pushed
                                    ' so later paragraphs attach to it.
                                    If foundElement.TextFound.ToLower.Contains("subtable_start") Then
                                        If tTableFoundElementStack.Count > 0 Then
                                            ' GUID keys let the same placeholder text occur many
                                            ' times among the sub-elements.
                                            tTableFoundElementStack.Peek.SubElements.Add(Guid.NewGuid.ToString, foundElement)
                                        Else
                                            If Not dictElementsToReplace.ContainsKey(match.Value) Then
                                                dictElementsToReplace.Add(match.Value, foundElement)
                                            Else
                                                dictElementsToReplace(match.Value).AddParagraph(tParagraph)
                                            End If
                                        End If
                                        tTableFoundElementStack.Push(foundElement)
                                    Else
                                        ' Inside a block, every placeholder, the end marker
                                        ' included, becomes a sub-element of the innermost block;
                                        ' the end marker then closes that block.
                                        If tTableFoundElementStack.Count > 0 Then
                                            tTableFoundElementStack.Peek.SubElements.Add(Guid.NewGuid.ToString, foundElement)
                                            If foundElement.TextFound.ToLower.Contains("subtable_end") Then
                                                tTableFoundElementStack.Pop()
                                            End If
                                        Else
                                            ' At top level, a repeated placeholder adds its
                                            ' paragraph to the element that already exists instead
                                            ' of creating a second entry.
                                            If Not dictElementsToReplace.ContainsKey(match.Value) Then
                                                dictElementsToReplace.Add(match.Value, foundElement)
                                            Else
                                                dictElementsToReplace(match.Value).AddParagraph(tParagraph)
                                            End If
                                        End If

                                    End If
                                    foundElementTextForPara.Add(match.Value)
                                End If
                            Next
                            For Each tFoundElementMatchForPara In foundElementMatchesForPara
                                allMatches.Remove(tFoundElementMatchForPara)
                            Next
                        Next

                        ' Template pictures are swapped before texts are replaced.
                        Word.ReplaceImageFromDesription(tDoc, reg, row)

                        If dictElementsToReplace.Count > 0 Then
                            ' True marks the top level, where paragraphs holding subtable markers
                            ' are removed after replacement.
                            Word.ReplaceTextsRecursive(dictElementsToReplace, ds, row, tDoc, columnDisplayNames, True)
                        End If
                    End If


                    ' Every row after the first starts after a section page break in the main
                    ' document; the temporary document is then disposed.
                    If Not firstDoc Then
                        mainDoc.InsertSectionPageBreak(False)
                        mainDoc.InsertDocument(tDoc, True)
                        tDoc.Dispose()
                        tDoc = Nothing
                    End If

                    firstDoc = False
                End If


            End Using
        Next
        ' Saving happens once, after all rows; with the stream overload this writes the finished
        ' document into the caller's stream.
        mainDoc.Save()
    End Sub

    ''' <summary>
    ''' After a paragraph has been copied, repoints an element and all its sub-elements from the
    ''' template paragraph to the copy, so later replacement edits the copy.
    ''' </summary>
    Private Shared Sub MatchParagraphReplace(match As FoundElement, oldParagraph As Paragraph, newParagraph As Paragraph)
        ' A direct reference match is swapped one for one.
        If match.Paragraph.Contains(oldParagraph) Then
            match.Paragraph.Remove(oldParagraph)
            match.Paragraph.Add(newParagraph)
        Else
            ' Otherwise, cell paragraphs with the same text as the template paragraph are matched;
            ' all of them are replaced by the single new paragraph.
            Dim nextParagraphs = From tPara In match.Paragraph
                                 Where tPara.Text = oldParagraph.Text And tPara.ParentContainer = ContainerType.Cell
                                 Select tPara
            ' The new paragraph is added only if at least one cell paragraph was removed, so
            ' elements unrelated to this paragraph stay unchanged.
            Dim changeColorUsed = False
            For Each nextPara In nextParagraphs.ToList
                match.Paragraph.Remove(nextPara)
                changeColorUsed = True
            Next
            If changeColorUsed Then
                match.Paragraph.Add(newParagraph)
            End If
        End If

        ' Recursion reaches every nesting level of the element tree.
        For Each subMatch In match.SubElements.Values
            MatchParagraphReplace(subMatch, oldParagraph, newParagraph)
        Next
    End Sub

    ''' <summary>
    ''' Replaces every element for one data row: a subtable block is first copied once per child row
    ''' and filled recursively, then each paragraph of the element gets its value, table, image or
    ''' hyperlink.
    ''' </summary>
    Private Shared Sub ReplaceTextsRecursive(matches As Dictionary(Of String, FoundElement), ds As TORTERIO.XMLStructure.TORTERIODataSource, row As DataRow, currentDocX As DocX, columnDisplayNames As Dictionary(Of String, String), removeSubTables As Boolean)
        'er durchläuft jeden textbaustein innerhalb des Worddokuments
        For Each match In matches.Values
            ' Elements with no paragraphs are skipped; an emptied subtable block ends up here with
            ' nothing left to edit.
            If match?.Paragraph?.Count > 0 Then
                If match.TextFound.ToLower.Contains("subtable_start") Then
                    ' For a block, ReplaceElement.Format names the column that holds the child
                    ' rows as a DataRow() array.
                    If row.Table.Columns.Contains(match.ReplaceElement.Format) Then
                        Dim tSubRows = row(match.ReplaceElement.Format)
                        ' A DBNull value, a value of another type or an empty array leads to the
                        ' empty-table branch below, which removes the template block.
                        If Not IsDBNull(tSubRows) AndAlso TypeOf tSubRows Is DataRow() AndAlso TryCast(tSubRows, DataRow()).Length > 0 Then
                            Dim tSubRowArr = TryCast(tSubRows, DataRow())
                            Dim newParagraphsList As New List(Of Paragraph)

                            ' Copies are inserted after the last paragraph of the block, and
                            ' oldParagraph then advances so each copy follows the one before.
                            Dim oldParagraph As Paragraph = match.Paragraph.Last

                            Dim newTable As Table = Nothing

                            ' One full copy of the block is made for each child row.
                            For i = 0 To tSubRowArr.Length - 1
                                ' Each repetition gets its own copies of the sub-elements, so
                                ' their paragraph references can be redirected to this
                                ' repetition's copies without touching the template.
                                Dim oldSubElements As New Dictionary(Of String, FoundElement)
                                For Each oldSubElement In match.SubElements.Values
                                    oldSubElements.Add(Guid.NewGuid.ToString, oldSubElement.Copy)
                                Next

                                For j = 0 To match.Paragraph.Count - 1
                                    Dim oldPara = match.Paragraph(j)

                                    ' Paragraphs inside table cells are not copied on their own;
                                    ' they come along when their table is copied below.
                                    If Not oldPara.ParentContainer = ContainerType.Cell Then
                                        'er kopiiert die Paragraphen und ruft recursiv die Funktion auf um die subtables zu füllen
                                        If Not newTable Is Nothing Then
                                            ' When the previous paragraph was followed by a table,
                                            ' the next copy goes after the copied table to keep
                                            ' the block's order.
                                            oldParagraph = newTable.InsertParagraphAfterSelf(oldPara)
                                            newTable = Nothing
                                        Else
                                            oldParagraph = oldParagraph.InsertParagraphAfterSelf(oldPara)
                                        End If
                                        ' Redirects this repetition's sub-elements from the
                                        ' template paragraph to its copy.
                                        For Each oldMatch In oldSubElements.Values
                                            MatchParagraphReplace(oldMatch, oldPara, oldParagraph)
                                        Next

                                        If Not oldPara.FollowingTable Is Nothing Then
                                            ' The following table is copied as a whole; cell
                                            ' paragraph x of the template table is paired with
                                            ' cell paragraph x of the copy.
                                            newTable = oldParagraph.InsertTableAfterSelf(oldPara.FollowingTable)

                                            For Each oldMatch In oldSubElements.Values
                                                For x = 0 To oldPara.FollowingTable.Paragraphs.Count - 1
                                                    MatchParagraphReplace(oldMatch, oldPara.FollowingTable.Paragraphs(x), newTable.Paragraphs(x))
                                                Next
                                            Next

                                        End If
                                    End If
                                    ' One paragraph per repetition is recorded; with three child
                                    ' rows the list holds three entries, which later replace the
                                    ' template paragraphs of this element.
                                    If j = 0 Then newParagraphsList.Add(oldParagraph)

                                Next
                                ' The child row fills this repetition's copies; False keeps nested
                                ' marker paragraphs instead of removing them.
                                ReplaceTextsRecursive(oldSubElements, ds, tSubRowArr(i), currentDocX, columnDisplayNames, False)
                            Next
                            'entfernung der Vorlage der Subtable
                            For Each paraToRemove In match.Paragraph
                                ' The template block and the tables following its paragraphs are
                                ' removed; a failure on one paragraph is caught so the rest are
                                ' still removed.
                                Try
                                    If Not paraToRemove.FollowingTable Is Nothing Then
                                        paraToRemove.FollowingTable.Remove()
                                    End If
                                    paraToRemove.Remove(False)
                                Catch ex As Exception
                                    Debug.Print("")
                                End Try
                            Next
                            match.Paragraph.Clear()
                            ' The element now points at the recorded copies, so the start
                            ' placeholder in each copy is replaced in the loop below, and at top
                            ' level those paragraphs are removed.
                            match.Paragraph.AddRange(newParagraphsList)


                        Else
                            'Leere Tabelle
                            For Each para In match.Paragraph
                                ' With no child rows, the block's paragraphs are removed; errors
                                ' are caught for each paragraph.
                                Try
                                    para.Remove(False)
                                Catch ex As Exception
                                    Debug.Print("")
                                End Try
                            Next
                            ' Emptied, so the replacement loop below does nothing for this
                            ' element.
                            match.Paragraph.Clear()

                        End If
                    End If
                End If


                For Each p In match.Paragraph
                    ' The value is computed for each paragraph from the current row; for a block
                    ' element this is the parent row, even in the copies.
                    Dim tRep As String = match.ReplaceElement.GetValue(ds, row)
                    ' A _tab_ placeholder draws a Word table from the child rows held in the
                    ' column named by ReplaceElement.ColName.
                    If match.TextFound.ToLower.Contains("_tab_".ToLower) Then
                        If row.Table.Columns.Contains(match.ReplaceElement.ColName) Then
                            Dim tSubRows = row(match.ReplaceElement.ColName)
                            If Not IsDBNull(tSubRows) AndAlso TypeOf tSubRows Is DataRow() AndAlso TryCast(tSubRows, DataRow()).Count > 0 Then
                                Dim tSubRowArr = TryCast(tSubRows, DataRow())
                                Dim tSubRow1 = tSubRowArr(0)
                                ' Clone copies the schema only; importing the child rows then
                                ' gives a table that can be filtered, sorted and extended without
                                ' changing the source rows.
                                Using dtSubTable = tSubRow1.Table.Clone
                                    dtSubTable.TableName = match.ReplaceElement.ColName
                                    For Each subRow As DataRow In tSubRowArr
                                        dtSubTable.ImportRow(subRow)
                                    Next
                                    dtSubTable.AcceptChanges()
                                    If dtSubTable?.Rows.Count > 0 Then

                                        Dim dictColumns As Dictionary(Of String, ReplaceElement) = Nothing
                                        Dim dictColumnsWithSum As Dictionary(Of String, ReplaceElement) = New Dictionary(Of String, ReplaceElement)

                                        Dim dictSortPriorityCol As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
                                        Dim sortPriorityCols As List(Of Integer) = New List(Of Integer)

                                        ' FormatRaw lists column specs separated by "|"; only the
                                        ' first spec per column name is kept, and a name's
                                        ' position among the keys becomes its column index in
                                        ' GetTable.
                                        If match.ReplaceElement.FormatRaw <> String.Empty Then
                                            dictColumns = New Dictionary(Of String, ReplaceElement)
                                            Dim tColumns As String() = match.ReplaceElement.FormatRaw.Split("|"c)

                                            For Each tColumn In tColumns
                                                Dim tReplElement = New ReplaceElement(tColumn)
                                                If Not dictColumns.ContainsKey(tReplElement.ColName) Then
                                                    dictColumns.Add(tReplElement.ColName, tReplElement)

                                                    ' Columns marked for summing get a total row below.
                                                    If tReplElement.HasSum Then dictColumnsWithSum.Add(tReplElement.ColName, tReplElement)
                                                    ' A column with a sort order is registered by its
                                                    ' priority; if two columns share a priority, the
                                                    ' first one keeps it.
                                                    If tReplElement.SortOrder <> 0 Then
                                                        If Not dictSortPriorityCol.ContainsKey(tReplElement.SortPriority) Then
                                                            dictSortPriorityCol.Add(tReplElement.SortPriority, tReplElement.ColName)
                                                            sortPriorityCols.Add(tReplElement.SortPriority)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If

                                        Dim dtSubTableFiltered As DataTable = dtSubTable.Clone
                                        ' TableFilter is a DataTable.Select expression; without
                                        ' one, every row is copied.
                                        If match.ReplaceElement.TableFilter <> String.Empty Then
                                            Dim copiedSubRows = dtSubTable.Select(match.ReplaceElement.TableFilter)
                                            For Each subRow As DataRow In copiedSubRows
                                                dtSubTableFiltered.ImportRow(subRow)
                                            Next
                                        Else
                                            For Each subRow As DataRow In dtSubTable.Rows
                                                dtSubTableFiltered.ImportRow(subRow)
                                            Next
                                        End If

                                        'sort
                                        If dictSortPriorityCol.Count > 0 Then
                                            ' Priorities sort ascending, so with A at priority 1
                                            ' ascending and B at priority 2 descending the sort
                                            ' string becomes "A,B desc".
                                            sortPriorityCols.Sort()
                                            Dim sorting = ""
                                            For Each priority In sortPriorityCols
                                                Dim colName As String = dictSortPriorityCol(priority)
                                                Dim tSortOrder As SortOrder = dictColumns(colName).SortOrder
                                                ' Columns with the format "version" sort by a padded
                                                ' helper column instead of their own text.
                                                If dictColumns(colName).Format?.ToString.ToLower = "version".ToLower Then
                                                    Word.AddVersionSortColumn(dtSubTableFiltered, colName)
                                                    sorting &= colName & "_Sort"
                                                Else
                                                    sorting &= colName
                                                End If
                                                If tSortOrder = SortOrder.Descending Then
                                                    sorting &= " desc" 'desc means descending
                                                End If
                                                sorting &= ","
                                            Next
                                            sorting = sorting.TrimEnd(","c)
                                            ' The DataView applies the sort, and ToTable
                                            ' materializes the rows in that order.
                                            Dim dv As New DataView(dtSubTableFiltered, String.Empty, sorting, DataViewRowState.CurrentRows)
                                            dtSubTableFiltered = dv.ToTable
                                        End If


                                        'sum
                                        If dictColumnsWithSum.Count > 0 Then
                                            ' The total row is added after sorting, so it always
                                            ' stays last; sum columns start at 0 and all other
                                            ' columns stay DBNull.
                                            Dim nRow As DataRow = dtSubTableFiltered.NewRow
                                            dtSubTableFiltered.Rows.Add(nRow)
                                            For Each replEl In dictColumnsWithSum.Values
                                                nRow(replEl.ColName) = 0
                                            Next
                                            ' The total row itself is part of Rows and is skipped
                                            ' by reference.
                                            For Each oldRow As DataRow In dtSubTableFiltered.Rows
                                                If oldRow Is nRow Then Continue For
                                                For Each replEl In dictColumnsWithSum.Values
                                                    Dim tValue = oldRow(replEl.ColName)
                                                    Dim decval As Decimal
                                                    ' Only values that parse as Decimal are added; for
                                                    ' "2", "", "x" and "4" the total is 6.
                                                    If Not IsDBNull(tValue) AndAlso tValue.ToString <> String.Empty AndAlso Decimal.TryParse(tValue, decval) Then
                                                        nRow(replEl.ColName) += decval
                                                    End If
                                                Next
                                            Next
                                        End If

                                        ' Table options read from the config, with defaults:
                                        ' repeat the header on each page, no header before each
                                        ' row, one table for all rows, and no splitting of line
                                        ' breaks.
                                        Dim repeatHeaderOnNextSite As Boolean = CBool(match.ReplaceElement.TableConfig.GetConfigValue("wiederholenkopfproseite", True))
                                        Dim repeatHeaderOnNextRow As Boolean = CBool(match.ReplaceElement.TableConfig.GetConfigValue("wiederholenkopfprozeile", False))
                                        Dim tabelleprozeile As Boolean = CBool(match.ReplaceElement.TableConfig.GetConfigValue("tabelleprozeile", False))
                                        Dim enterzuparagraph As Boolean = CBool(match.ReplaceElement.TableConfig.GetConfigValue("enterzuparagraph", False))

                                        'Tabelleprozeile
                                        Dim newTable As Table = Nothing
                                        If Not tabelleprozeile Then
                                            ' Default layout: one table for all rows, inserted
                                            ' directly after the placeholder paragraph.
                                            newTable = Word.GetTable(ds, currentDocX, dtSubTableFiltered, match.ReplaceElement.TableConfig, dictColumns, True, columnDisplayNames, repeatHeaderOnNextSite, repeatHeaderOnNextRow, enterzuparagraph)
                                            p.InsertTableAfterSelf(newTable)
                                        Else
                                            ' One table per row: each single-row table gets its
                                            ' own header and is inserted after the previous anchor
                                            ' paragraph.
                                            Dim newpara As Paragraph = p
                                            For Each newRow In dtSubTableFiltered.Rows
                                                Using dtSteTableFilteredSingleRow = dtSubTableFiltered.Clone
                                                    dtSteTableFilteredSingleRow.ImportRow(newRow)
                                                    newTable = Word.GetTable(ds, currentDocX, dtSteTableFilteredSingleRow, match.ReplaceElement.TableConfig, dictColumns, True, columnDisplayNames, repeatHeaderOnNextSite, repeatHeaderOnNextRow, enterzuparagraph)

                                                    newpara.InsertTableAfterSelf(newTable)
                                                    For Each newtablepara In newTable.Paragraphs
                                                        ' Keeps each table's paragraphs together with what
                                                        ' follows, so a small table is not split across
                                                        ' pages.
                                                        newtablepara.KeepWithNextParagraph()
                                                    Next
                                                    ' An empty paragraph after each table becomes the
                                                    ' anchor for the next one, so tables appear in row
                                                    ' order and do not touch.
                                                    newpara = newTable.InsertParagraphAfterSelf("")
                                                End Using
                                            Next
                                        End If

                                        dtSubTableFiltered.Dispose()
                                        dtSubTableFiltered = Nothing
                                    End If
                                End Using
                            Else
                                ' An empty or missing set of child rows shows TableDefaultText
                                ' instead of a table; if the column is missing altogether, the
                                ' placeholder gets the plain value below.
                                p.ReplaceText(match.TextFound, match.ReplaceElement.TableDefaultText)
                            End If
                        End If
                    End If

                    ' For an _img_ placeholder the value is an image file name; the placeholder
                    ' text is removed whether or not an image was added.
                    If match.TextFound.ToLower.Contains("_img_".ToLower) Then
                        If tRep <> String.Empty Then
                            Word.AddImageToParagraph(currentDocX, p, tRep)
                        End If
                        p.ReplaceText(match.TextFound, "")
                    Else
                        ' A value holding an HTML link adds a hyperlink: for <a
                        ' href="u">Label</a>, group 1 is u and group 2 is Label. Exactly one link
                        ' is required, and the placeholder text is removed in every case.
                        If tRep?.ToLower.Contains("href".ToLower) Then
                            Dim reg As New Regex("href=""(.*?)"">(.*?)<")
                            Dim match1 As MatchCollection = reg.Matches(tRep)
                            If match1?.Count = 1 Then
                                Dim tMatch = match1.OfType(Of Match).First
                                If tMatch.Groups.Count = 3 Then
                                    Word.AddHyperlinkgToParagraph(currentDocX, p, tMatch.Groups(2).Value, tMatch.Groups(1).Value)
                                End If
                            End If
                            p.ReplaceText(match.TextFound, "")
                        Else
                            ' At top level, a paragraph carrying a {{subtable_ marker is removed
                            ' after replacement, so marker lines leave no empty line behind.
                            If removeSubTables AndAlso match.TextFound.ToLower.StartsWith("{{subtable_") Then
                                p.ReplaceText(match.TextFound, tRep)
                                p.Remove(False)
                            Else

                                p.ReplaceText(match.TextFound, tRep)
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a text column named after the column plus "_Sort", where each part of the version is
    ''' left-padded to ten digits, so text order equals numeric order.
    ''' </summary>
    Private Shared Sub AddVersionSortColumn(dt As DataTable, columnName As String)
        If dt?.Rows.Count > 0 Then
            Dim sortcolumnName = columnName & "_Sort"
            dt.Columns.Add(sortcolumnName, GetType(String))
            For Each newRow In dt.Rows
                If Not IsDBNull(columnName) AndAlso Not newRow(columnName) Is Nothing AndAlso newRow(columnName).ToString <> String.Empty Then
                    ' Parts are split on comma, slash, dot, underscore and hyphen.
                    Dim tVersEle = Regex.Split(newRow(columnName).ToString, "[,\/._-]").ToList
                    Dim newval As String = String.Empty
                    For Each ele In tVersEle
                        ' For example, "1.10" becomes 0000000001.0000000010 and sorts after "1.9"
                        ' (0000000001.0000000009); a part longer than ten characters keeps only
                        ' its last ten.
                        newval &= Right("0000000000" & ele, 10) & "."
                    Next
                    newval = newval.Trim("."c)
                    ' Rows with an empty value keep DBNull in the sort column.
                    newRow(sortcolumnName) = newval
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a bordered DocX table for dt: it allocates the most rows it could need, fills header,
    ''' data, image and repeated header rows, and then removes the rows left unused.
    ''' </summary>
    Private Shared Function GetTable(ds As TORTERIODataSource, doc As DocX, dt As DataTable, tableConfig As TableConfig, Optional columns As Dictionary(Of String, ReplaceElement) = Nothing, Optional withHeader As Boolean = True, Optional columnDisplayNames As Dictionary(Of String, String) = Nothing, Optional repeatHeaderperSite As Boolean = True, Optional repeatHeaderperRow As Boolean = False, Optional enterZuParagraph As Boolean = False) As Table
        Dim tTable As Table = Nothing
        If Not doc Is Nothing AndAlso Not dt Is Nothing Then
            'er erstellt eine tabelle mit der grösse von dem dict
            Dim tHeaderRows As Integer = If(withHeader, 1, 0)
            Dim tRowabweichung As Integer = 0
            ' An empty data table still gets one blank data row.
            Dim tRows As Integer = dt.Rows.Count
            Dim tColums As Integer = dt.Columns.Count
            Dim tMaxImgRowColls As Integer = 0
            ' With a column selection, the table has one cell per selected column instead of one
            ' per data column.
            If Not columns Is Nothing Then tColums = columns.Count
            If tRows = 0 Then tRows = 1 'bei einer leeren Tabelle muss eine leere Zeile generiert werden
            Dim tImgRowColls As New List(Of String)
            For Each column As DataColumn In dt.Columns
                ' Columns starting with imgrow_ put their images in an extra full-width row under
                ' each data row.
                If column.ColumnName.StartsWith("imgrow_") Then tImgRowColls.Add(column.ColumnName)
            Next
            ' Only the presence of the column img_use_inline_tables matters, not its value; it
            ' selects the grid layout with captions.
            Dim tUseInlineTables As Boolean = dt.Columns.Contains("img_use_inline_tables")

            If tImgRowColls.Count > 0 Then
                tMaxImgRowColls = tRows
            End If
            ' Rows allocated: data rows, header, one image row per data row, the extra headers
            ' between rows, and one spare. Example: 3 rows with images and repeated headers give
            ' 3+1+3+2+1=10.
            tTable = doc.AddTable(tRows + tHeaderRows + tMaxImgRowColls + If(repeatHeaderperRow, tRows - 1, 0) + 1, tColums)
            Dim tBorder As New Border(Xceed.Words.NET.BorderStyle.Tcbs_single, BorderSize.one, 0, Drawing.Color.Black)


            tTable.SetBorder(TableBorderType.Top, tBorder)
            tTable.SetBorder(TableBorderType.Bottom, tBorder)
            tTable.SetBorder(TableBorderType.Left, tBorder)
            tTable.SetBorder(TableBorderType.Right, tBorder)

            ' Widths are set before content is added, so narrow-column formatting reaches every
            ' row already allocated.
            SetTableColumnWidths(tTable, dt, doc, columns, withHeader)

            'Tableheader setzen
            If withHeader Then
                Word.AddTableHeader(doc, dt, tTable, 0, tBorder, columns, columnDisplayNames)
                ' The header row repeats on each page only when repeatHeaderperSite is True.
                tTable.Rows(0).TableHeader = repeatHeaderperSite
            End If

            ' Counts the table rows in use (header included), so the unused rows can be trimmed at
            ' the end.
            Dim tmpStartfordata As Integer = If(withHeader, 1, 0)
            ' Image height and width in millimetres come from the config keys bildhoehe and
            ' bildbreite; 0 means GetPicture's default size.
            Dim tBildhoehenspalte As Integer = CInt(tableConfig.GetConfigValue("bildhoehe", 0))
            Dim tBildbreitespalte As Integer = CInt(tableConfig.GetConfigValue("bildbreite", 0))


            'er füllt die tabellen daten ein
            For i = 0 To dt.Rows.Count - 1
                tmpStartfordata += 1
                Dim tRow As DataRow = dt.Rows(i)
                For j = 0 To dt.Columns.Count - 1
                    Dim tColumn As DataColumn = dt.Columns(j)
                    If columns Is Nothing OrElse columns.ContainsKey(tColumn.ColumnName) Then
                        ' The raw column value is used unless the column has its own
                        ' ReplaceElement, whose formatted value replaces it below.
                        Dim tValue = ReplaceElement.GetValue(ds, tRow, tColumn.ColumnName, "")
                        Dim tColIndex As Integer = j
                        Dim tColCol As ReplaceElement = Nothing
                        If Not columns Is Nothing AndAlso columns.ContainsKey(dt.Columns(j).ColumnName) AndAlso Not columns(dt.Columns(j).ColumnName) Is Nothing Then
                            ' The cell index follows the order of the selection's keys, not the
                            ' data columns: with data [A,B,C] and selection [C,A], C goes to cell
                            ' 0, A to cell 1 and B is left out.
                            tColIndex = columns.Keys.ToList.IndexOf(dt.Columns(j).ColumnName)
                            tValue = columns(dt.Columns(j).ColumnName).GetValue(ds, tRow)
                            tColCol = columns(dt.Columns(j).ColumnName)
                        End If

                        ' tRowabweichung counts the image rows and repeated headers inserted so
                        ' far, so data row i lands below all of them.
                        Dim tCell As Cell = tTable.Rows(i + tHeaderRows + tRowabweichung).Cells(tColIndex)
                        tCell.SetBorder(TableCellBorderType.Top, tBorder)
                        tCell.SetBorder(TableCellBorderType.Bottom, tBorder)
                        tCell.SetBorder(TableCellBorderType.Left, tBorder)
                        tCell.SetBorder(TableCellBorderType.Right, tBorder)

                        ' A column whose name contains _img_ holds an image path; the image is
                        ' centered in its cell.
                        If tColumn.ColumnName.ToLower.Contains("_img_".ToLower) Then
                            If tValue <> String.Empty Then
                                AddImageToParagraph(doc, tCell.Paragraphs(0), tValue, tBildbreitespalte, tBildhoehenspalte, True)
                                tCell.VerticalAlignment = VerticalAlignment.Center
                                tCell.Paragraphs(0).Alignment = Alignment.center
                                tCell.Paragraphs(0).SetLineSpacing(LineSpacingType.After, 0)
                            End If
                        Else
                            If tValue?.ToLower.Contains("href".ToLower) Then
                                Dim reg As New Regex("href=""(.*?)"">(.*?)<")
                                Dim match1 As MatchCollection = reg.Matches(tValue)
                                If match1?.Count = 1 Then
                                    Dim tMatch = match1.OfType(Of Match).First
                                    If tMatch.Groups.Count = 3 Then
                                        Word.AddHyperlinkgToParagraph(doc, tCell.Paragraphs(0), tMatch.Groups(2).Value, tMatch.Groups(1).Value)
                                    End If
                                End If
                            Else
                                ' Splitting on both CR and LF with RemoveEmptyEntries drops blank
                                ' lines: "a", CRLF, CRLF, "b" gives the two paragraphs "a" and
                                ' "b".
                                If enterZuParagraph Then
                                    Dim tPara As Paragraph = Nothing
                                    For Each line In tValue.Split(vbNewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                                        If tPara Is Nothing Then
                                            tPara = tCell.Paragraphs(0).Append(line)
                                        Else
                                            tPara = tPara.InsertParagraphAfterSelf(line)
                                        End If
                                    Next
                                Else
                                    tCell.Paragraphs(0).Append(tValue)
                                    ' Centering from the column spec applies only when line breaks
                                    ' are not split into paragraphs.
                                    If Not tColCol Is Nothing AndAlso tColCol.AlignCenter Then
                                        tCell.Paragraphs(0).Alignment = Alignment.center
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' A column named color_X fills the cell of column X with the colour in its
                    ' value; X must be a data column and, when a selection is given, be part of
                    ' it.
                    If tColumn.ColumnName.ToLower.StartsWith("color_".ToLower) Then
                        Dim orgColName As String = tColumn.ColumnName.Substring("color_".Length)
                        If dt.Columns.Contains(orgColName) AndAlso (columns Is Nothing OrElse columns.ContainsKey(orgColName)) Then
                            Dim colIndex As Integer = dt.Columns.IndexOf(orgColName)

                            Dim tValue As String = ReplaceElement.GetValue(ds, tRow, tColumn.ColumnName, "")
                            If tValue <> String.Empty Then
                                If Not columns Is Nothing AndAlso columns.ContainsKey(orgColName) AndAlso Not columns(orgColName) Is Nothing Then
                                    colIndex = columns.Keys.ToList.IndexOf(orgColName)
                                End If

                                Dim tColor As Drawing.Color = Nothing
                                Try
                                    ' The colour is read as HTML notation, so "FF0000" becomes
                                    ' "#FF0000"; an unreadable value leaves the default Color and
                                    ' the cell unfilled.
                                    If Not tValue.StartsWith("#") Then tValue = "#" & tValue
                                    tColor = System.Drawing.ColorTranslator.FromHtml(tValue)
                                Catch ex As Exception
                                End Try

                                Dim tCell = tTable.Rows(i + tHeaderRows + tRowabweichung).Cells(colIndex)

                                If Not tColor = Nothing AndAlso Not tCell Is Nothing Then
                                    tCell.FillColor = tColor
                                End If
                            End If
                        End If
                    End If
                Next


                'wenn es eine bildspalte gibt, fügt es die bilder hinzu
                If tImgRowColls.Count > 0 Then
                    ' Both helpers may take one row for images and move the counters forward
                    ' through their ByRef parameters.
                    If tUseInlineTables Then
                        AddImagesToTableInCellWithTable(tmpStartfordata, tRowabweichung, tHeaderRows, i, tBildbreitespalte, tBildhoehenspalte, tImgRowColls, doc, tBorder, tTable, tRow)
                    Else
                        AddImagesToTableInCell(tmpStartfordata, tRowabweichung, tHeaderRows, i, tBildbreitespalte, tBildhoehenspalte, tImgRowColls, doc, tBorder, tTable, tRow)
                    End If
                End If

                ' Before every data row except the last, a header row is inserted; with 1 header
                ' row, no images and i = 0 it lands at index 2, directly after data row 0.
                If repeatHeaderperRow AndAlso i < dt.Rows.Count - 1 Then
                    tmpStartfordata += 1
                    tRowabweichung += 1
                    Word.AddTableHeader(doc, dt, tTable, i + tHeaderRows + tRowabweichung, tBorder, columns, columnDisplayNames)
                End If
            Next

            ' Unused rows are removed from the end backwards so the indices still to be removed
            ' stay valid; in the 10-row example, 9 rows are used and index 9 is removed.
            If tmpStartfordata < tTable.RowCount Then
                For i = tTable.RowCount - 1 To tmpStartfordata Step -1
                    tTable.RemoveRow(i)
                Next
            End If

            ' ColumnWidth autofit keeps the widths set by SetTableColumnWidths.
            tTable.AutoFit = AutoFit.ColumnWidth
        End If

        Return tTable
    End Function

    ''' <summary>
    ''' Sets column widths from the selection's Width in millimetres; a negative Width means the
    ''' column shares the remaining width equally with the other such columns.
    ''' </summary>
    Private Shared Sub SetTableColumnWidths(tTable As Table, dt As DataTable, doc As DocX, Optional columns As Dictionary(Of String, ReplaceElement) = Nothing, Optional withHeader As Boolean = True)
        ' Available width is the page width minus both margins.
        Dim maxWidth As Single = doc.PageWidth - doc.MarginLeft - doc.MarginRight
        Dim autoColumnList As List(Of Integer) = New List(Of Integer)
        Dim definedColumnList As SortedDictionary(Of Integer, Single) = New SortedDictionary(Of Integer, Single)
        Dim standardWidthArray As Integer
        'er geht alle spalten durch welche diese tabelle ausgibt und setzt die breite
        For i = 0 To dt.Columns.Count - 1
            If Not columns Is Nothing AndAlso columns.ContainsKey(dt.Columns(i).ColumnName) Then
                Dim width As Integer = columns(dt.Columns(i).ColumnName).Width
                Dim index As Integer = columns.Keys.ToList.IndexOf(dt.Columns(i).ColumnName)
                If width < 0 Then
                    'hier funktioniert autofit leider nicht
                    'de setzung der autobreite
                    autoColumnList.Add(index)
                Else
                    'ansonsten geben wir es vor
                    width = CInt(GetRealWidth(width))
                    ' Widths are stored in twips under the column's position among the selection's
                    ' keys.
                    definedColumnList.Add(index, width)
                End If
            End If
        Next

        'falls man breiten vorgegeben hat setzt man diese
        If autoColumnList.Count > 0 Then
            ' The other columns share the scaled available width minus the defined widths: 11000
            ' available with 2000 and 3000 defined gives 3000 for each of two auto columns.
            Dim autowidth As Double = (GetRealWidth(maxWidth / 2.8) - definedColumnList.Values.Sum) / autoColumnList.Count
            For Each column In autoColumnList
                ' The SortedDictionary applies widths in column order, whatever order they were
                ' added in.
                definedColumnList.Add(column, autowidth)
            Next
        End If

        ' 10 mm converts to about 567 twips; a column this narrow or narrower gets a rotated
        ' header.
        standardWidthArray = CInt(Math.Round(GetRealWidth(10), 0))

        'die werte setzten
        For Each column In definedColumnList
            ' A failing width is logged with the current column widths, and the remaining columns
            ' are still processed.
            Try
                tTable.SetColumnWidth(column.Key, column.Value)
            Catch ex As Exception
                Dim debugInfoColWidth As String = ""
                For Each colWidth In tTable.ColumnWidths
                    debugInfoColWidth &= colWidth.ToString & ";"
                Next
                LogHandler.LogError(GetType(Word), "Fehler beim setzten der Spaltenbreite." & vbNewLine & "Item: " & column.Key & ", " & column.Value.ToString & vbNewLine & "ColWidths:" & debugInfoColWidth, ex)
            End Try

            'table header alignment
            If withHeader AndAlso column.Value <= standardWidthArray Then
                ' Narrow columns get header text running bottom to top with a taller header row,
                ' and body cells centered with no space after.
                tTable.Rows(0).Cells(column.Key).TextDirection = TextDirection.btLr
                tTable.Rows(0).MinHeight = 100
                For row = 1 To tTable.RowCount - 1
                    If tTable.Rows(row).Cells.Count > column.Key Then
                        tTable.Rows(row).Cells(column.Key).Paragraphs(0).Alignment = Alignment.center
                    End If
                    If tTable.Rows(row).Cells.Count > column.Key Then
                        tTable.Rows(row).Cells(column.Key).Paragraphs(0).SetLineSpacing(LineSpacingType.After, 0)
                    End If
                Next
            End If

        Next

    End Sub

    ''' <summary>
    ''' Puts all images of one data row into a single merged cell of the row right under it; the
    ''' ByRef counters reserve that row and are rolled back when the row has no image.
    ''' </summary>
    Private Shared Sub AddImagesToTableInCell(ByRef tActualRowCount As Integer, ByRef tTableRowOffset As Integer, tTableRowStart As Integer, ByVal i As Integer, tImgWidthCol As Integer, tImgHeightCol As Integer, tImgRowColls As List(Of String), doc As DocX, tBorder As Border, tTable As Table, tRow As DataRow)
        tActualRowCount += 1
        tTableRowOffset += 1
        Dim tImgAdded As Boolean = False

        For Each tImgRowColl As String In tImgRowColls
            Dim tImgString As String = tRow(tImgRowColl).ToString
            If tImgString <> String.Empty Then
                Dim tRowRef As Row = tTable.Rows(i + tTableRowStart + tTableRowOffset)
                ' The row is merged into one full-width cell the first time; after that it has one
                ' cell and the merge is skipped.
                If tRowRef.Cells.Count > 1 Then tRowRef.MergeCells(0, tRowRef.Cells.Count - 1)
                Dim tCell As Cell = tRowRef.Cells(0)
                ' Each image is appended to the same paragraph, separated by spaces added by
                ' AddImageToParagraph.
                AddImageToParagraph(doc, tCell.Paragraphs(0), tImgString, tImgWidthCol, tImgHeightCol, True)

                tCell.SetBorder(TableCellBorderType.Top, tBorder)
                tCell.SetBorder(TableCellBorderType.Bottom, tBorder)
                tCell.SetBorder(TableCellBorderType.Left, tBorder)
                tCell.SetBorder(TableCellBorderType.Right, tBorder)

                tCell.Paragraphs(0).SetLineSpacing(LineSpacingType.Before, 1)
                tCell.Paragraphs(0).SetLineSpacing(LineSpacingType.After, 1)
                tImgAdded = True
            End If
        Next

        ' Without any image the reserved row stays empty and is removed by GetTable's trimming.
        If Not tImgAdded Then
            tActualRowCount -= 1
            tTableRowOffset -= 1
        End If
    End Sub

    ''' <summary>
    ''' Lays out a row's images as a grid inside the merged cell, each image above a caption taken
    ''' from the column named with imgrowbem_ in place of imgrow_.
    ''' </summary>
    Private Shared Sub AddImagesToTableInCellWithTable(ByRef tActualRowCount As Integer, ByRef tTableRowOffset As Integer, tTableRowStart As Integer, ByVal i As Integer, tImgWidthCol As Integer, tImgHeightCol As Integer, tImgRowColls As List(Of String), doc As DocX, tBorder As Border, tTable As Table, tRow As DataRow)
        tActualRowCount += 1
        tTableRowOffset += 1
        Dim tImgAdded As Boolean = False

        Dim tableWidth As Double = tTable.ColumnWidths.Sum
        Dim tImageList As New List(Of String)
        Dim tImageListDescr As New List(Of String)

        For Each tImgRowColl As String In tImgRowColls
            Dim tImgString As String = tRow(tImgRowColl).ToString
            If tImgString <> String.Empty Then
                tImageList.Add(tImgString)
                tImageListDescr.Add(tRow(tImgRowColl.Replace("imgrow_", "imgrowbem_")).ToString)
            End If
        Next

        If tImageList.Count > 0 Then
            tImgAdded = True

            Dim tWidth As Double = GetRealWidth(tImgWidthCol)
            ' Columns are as many image widths as fit into the table width, and inner rows are two
            ' per grid row. Example: 9000 twips wide with 50 mm images (about 2835 twips) gives 3
            ' columns, and 7 images need 3 grid rows, so 6 inner rows.
            Dim tCountColums As Integer = CInt(Math.Floor(tableWidth / tWidth))
            Dim tCountColumns As Integer = CInt(Math.Ceiling(tImageList.Count / tCountColums)) * 2

            Dim tRowRef As Row = tTable.Rows(i + tTableRowStart + tTableRowOffset)
            If tRowRef.Cells.Count > 1 Then tRowRef.MergeCells(0, tRowRef.Cells.Count - 1)
            ' The cell's default empty paragraph is removed so the inner table is the only
            ' content.
            tRowRef.Cells(0).RemoveParagraphAt(0)
            Dim tCell As Table = tRowRef.Cells(0).InsertTable(tCountColumns, tCountColums)
            tCell.SetTableCellMargin(TableCellMarginType.Bottom, 0)
            tCell.SetTableCellMargin(TableCellMarginType.Top, 0)
            tCell.SetTableCellMargin(TableCellMarginType.Left, 0)
            tCell.SetTableCellMargin(TableCellMarginType.Right, 30)

            For subrowcnt = 0 To tCountColumns - 1 Step 2
                For subcolscnt = 0 To tCountColums - 1
                    ' Image index for a grid position: grid row subrowcnt/2 times the column count
                    ' plus the column, so inner row 2, column 1 with 3 columns gives image 4.
                    Dim tImgColIndex = subrowcnt / 2 * tCountColums + subcolscnt

                    ' Cells past the last image stay empty.
                    If tImgColIndex < tImageList.Count Then
                        Dim col = tCell.Rows(subrowcnt).Cells(subcolscnt)
                        col.MarginTop = 3
                        tCell.SetColumnWidth(subcolscnt, tWidth)
                        Dim tImageString = tImageList(tImgColIndex)
                        AddImageToParagraph(doc, col.Paragraphs(0), tImageString, tImgWidthCol, tImgHeightCol, True)

                        ' The caption goes into the cell directly below its image, replacing that
                        ' cell's empty paragraph.
                        tCell.Rows(subrowcnt + 1).Cells(subcolscnt).RemoveParagraphAt(0)
                        tCell.Rows(subrowcnt + 1).Cells(subcolscnt).InsertParagraph(tImageListDescr(tImgColIndex))

                    End If
                Next
            Next

            Debug.Print("")
        End If

        If Not tImgAdded Then
            tActualRowCount -= 1
            tTableRowOffset -= 1
        End If
    End Sub

    ''' <summary>
    ''' Writes one bold, centered, grey header row at rowIndex, using the same column selection and
    ''' cell order as the data rows.
    ''' </summary>
    Private Shared Sub AddTableHeader(doc As DocX, dt As DataTable, docTable As Table, rowIndex As Integer, border As Border, Optional columns As Dictionary(Of String, ReplaceElement) = Nothing, Optional columnDisplayNames As Dictionary(Of String, String) = Nothing)
        If Not doc Is Nothing AndAlso Not dt Is Nothing AndAlso Not docTable Is Nothing Then
            'erstellt den header, falls gewüscht. Falls nicht wird der inhalt in Textzellen geprügelt
            For i = 0 To dt.Columns.Count - 1
                If columns Is Nothing OrElse columns.ContainsKey(dt.Columns(i).ColumnName) Then
                    Dim colIndex As Integer = i
                    Dim tHeader As String = dt.Columns(i).ColumnName

                    'Anzeigename der Spalten ermitteln
                    If columnDisplayNames?.ContainsKey(tHeader.ToLower) Then
                        tHeader = columnDisplayNames(tHeader.ToLower)
                    End If

                    ' An empty display name falls back to the column name.
                    If tHeader = String.Empty Then
                        tHeader = dt.Columns(i).ColumnName
                    End If
                    If columns?.ContainsKey(dt.Columns(i).ColumnName) Then
                        colIndex = columns.Keys.ToList.IndexOf(dt.Columns(i).ColumnName)
                    End If
                    Dim cell = docTable.Rows(rowIndex).Cells(colIndex)
                    cell.SetBorder(TableCellBorderType.Top, border)
                    cell.SetBorder(TableCellBorderType.Bottom, border)
                    cell.SetBorder(TableCellBorderType.Left, border)
                    cell.SetBorder(TableCellBorderType.Right, border)

                    cell.FillColor = Drawing.Color.LightGray

                    Dim p As Paragraph = cell.Paragraphs(0).Append(tHeader)
                    p.Bold()

                    p.Alignment = Alignment.center
                    p.SetLineSpacing(LineSpacingType.After, 0)
                    cell.VerticalAlignment = VerticalAlignment.Center

                End If
            Next
        End If
    End Sub

    Private Shared Function GetRealWidth(width As Double) As Double
        ' Converts millimetres to twips (1440 per inch, 25.4 mm per inch): 10 mm gives about
        ' 566.9.
        Return width / 25.4 * 1440
    End Function

    ''' <summary>
    ''' Maps lower-case REPORT_COLUMN_NAME to COLUMN_DISPLAY_NAME; for duplicate names the first row
    ''' wins, and no data gives an empty dictionary.
    ''' </summary>
    Public Shared Function GetColumnDisplayNames(ds As TORTERIO.XMLStructure.TORTERIODataSource, Optional atvBereich As Integer = 0, Optional dataSetName As String = Nothing) As Dictionary(Of String, String)
        Dim dictColumnDisplayNames As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim displayNames As DataTable = UniversHelper.GetUniverseColumnDisplayNames(ds, dataSetName)
        If Not displayNames Is Nothing AndAlso displayNames.Rows.Count > 0 Then
            For Each tNewRow In displayNames.Rows
                If Not dictColumnDisplayNames.ContainsKey(tNewRow("REPORT_COLUMN_NAME").ToString.ToLower) Then dictColumnDisplayNames.Add(tNewRow("REPORT_COLUMN_NAME").ToString.ToLower, tNewRow("COLUMN_DISPLAY_NAME"))
            Next
        End If
        Return dictColumnDisplayNames
    End Function

    ''' <summary>
    ''' Loads an image file and sizes it from millimetres; it returns Nothing for a Nothing
    ''' document, an empty name or a file that FMDocuments.IsPicture rejects.
    ''' </summary>
    Public Shared Function GetPicture(doc As DocX, fileName As String, Optional width As Integer = 0, Optional height As Integer = 0, Optional rotation As Integer = 0) As Xceed.Words.NET.Picture
        Dim ret As Xceed.Words.NET.Picture = Nothing
        If Not doc Is Nothing AndAlso fileName <> String.Empty Then
            ' Sizes are converted from mm to 96 dpi pixels; with both at 0, the width becomes 350
            ' mm, about 1323 pixels.
            If FMDocuments.IsPicture(fileName) Then
                'Wird so schon irgendwo anders gemacht, deshalb macht ers doch nur einmal
                'Add image to the document.
                Dim image As Xceed.Words.NET.Image = doc.AddImage(fileName)

                'Insert a picture into this document.
                ret = image.CreatePicture()

                'die standardbreite aufs bild
                If width = 0 AndAlso height = 0 Then width = 350
                'es rechnet die mm in 96dpi pixel um
                width = CInt(width / 25.4 * 96)
                height = CInt(height / 25.4 * 96)

                'berechnet das bild
                If width <= 0 OrElse height <= 0 Then
                    ' height2Width ends up as the shorter side divided by the longer side, for
                    ' either orientation.
                    Dim height2Width As Double = ret.Height / ret.Width
                    height2Width = If(ret.Width > ret.Height, height2Width, 1 / height2Width)
                    If width > 0 Then
                        ' Only width given: height keeps the aspect ratio, so an 800x600 image at
                        ' width 378 gets height 284.
                        ret.Height = CInt(ret.Height / ret.Width * width)
                        ret.Width = CInt(width)
                        'es kann auch height angegeben werden
                        If height < 0 AndAlso ret.Height > Math.Abs(height) Then
                            ' A negative height caps the height at its absolute value; when the
                            ' scaled image is taller, both sides are set again from that cap.
                            ret.Width = CInt(height2Width * Math.Abs(height))
                            ret.Height = CInt(Math.Abs(height))
                        End If
                    Else
                        ' Only height given: the width is derived from the image, and a negative
                        ' width caps it in the same way.
                        ret.Width = CInt(ret.Height / ret.Width * height)
                        ret.Height = CInt(height)
                        'es kann auch weite angegeben werden
                        If width < 0 AndAlso ret.Width > Math.Abs(width) Then
                            ret.Height = CInt(height2Width * Math.Abs(width))
                            ret.Width = CInt(Math.Abs(width))
                        End If
                    End If
                Else
                    ' Both sizes positive: the image gets exactly that size, and the aspect ratio
                    ' is not kept.
                    ret.Width = width
                    ret.Height = height
                End If

                If rotation <> 0 Then ret.Rotation = rotation
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Adds an image from a stream with the MIME type image/jpeg; sizes here are passed straight to
    ''' the library, and -1 in either one keeps the natural size.
    ''' </summary>
    Public Shared Function GetPicture(doc As DocX, fileStream As IO.Stream, Optional width As Integer = -1, Optional height As Integer = -1, Optional rotation As Integer = 0) As Xceed.Words.NET.Picture
        Dim ret As Xceed.Words.NET.Picture = Nothing
        If Not doc Is Nothing Then
            'Wird so schon irgendwo anders gemacht, deshalb macht ers doch nur einmal
            'Add image to the document.
            Dim image As Xceed.Words.NET.Image = doc.AddImage(fileStream, "image/jpeg")

            'Insert a picture into this document.
            If width > -1 AndAlso height > -1 Then
                ' The argument order follows the library's CreatePicture(height, width).
                ret = image.CreatePicture(height, width)
            Else
                ret = image.CreatePicture()
            End If
            If rotation <> 0 Then ret.Rotation = rotation
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the paragraph the picture was appended to, or Nothing when no picture or paragraph
    ''' is available.
    ''' </summary>
    Public Shared Function AddImageToParagraph(doc As DocX, para As Paragraph, fileStream As IO.Stream, Optional width As Integer = 0, Optional height As Integer = 0) As Paragraph
        Dim img = GetPicture(doc, fileStream, width, height)
        If Not img Is Nothing AndAlso Not para Is Nothing Then
            Return para.AppendPicture(img)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' addSpaces appends three spaces after the picture, which separates images appended one after
    ''' another in a table cell.
    ''' </summary>
    Public Shared Function AddImageToParagraph(doc As DocX, para As Paragraph, fileName As String, Optional width As Integer = 0, Optional height As Integer = 0, Optional addSpaces As Boolean = False) As Paragraph
        Dim ret As Paragraph = Nothing
        Dim img = GetPicture(doc, fileName, width, height)
        If Not img Is Nothing AndAlso Not para Is Nothing Then
            ret = para.AppendPicture(img)
            If Not ret Is Nothing AndAlso addSpaces Then
                ret.Append("   ")
            End If
        End If
        Return ret
    End Function

    Public Shared Function AddHyperlinkgToParagraph(doc As DocX, para As Paragraph, displayTxt As String, url As String) As Paragraph
        ' url must be an absolute URI, otherwise the Uri constructor throws before anything is
        ' added.
        Dim hyperlink = doc.AddHyperlink(displayTxt, New Uri(url))
        If Not hyperlink Is Nothing AndAlso Not para Is Nothing Then
            Dim ret = para.AppendHyperlink(hyperlink)
            If Not ret Is Nothing Then Return ret
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Swaps pictures placed in the template whose description holds an _img_ placeholder for the
    ''' image file named by the row's value.
    ''' </summary>
    Public Shared Sub ReplaceImageFromDesription(doc As DocX, reg As Regex, row As DataRow)
        'er ersetzt nur die Bilder welche im Word-Template selber stehen
        If doc.Pictures.Count > 0 Then
            Dim pictures = From tPic In doc.Pictures
                           Where tPic.Description <> String.Empty AndAlso tPic.Description.Contains("_img_")

            ' ToList takes a snapshot first, because the loop changes the package while the
            ' pictures are enumerated.
            For Each picture In pictures.ToList

                Dim matchImg As MatchCollection = reg.Matches(picture.Description)
                If matchImg.Count > 0 Then
                    ' The element has no paragraph; it only turns the placeholder into a value for
                    ' this row, read without a data source.
                    Dim reEle = New FoundElement(matchImg.Item(0).Value, matchImg.Item(0))
                    Dim tImageName = reEle.ReplaceElement.GetValue(Nothing, row)
                    If tImageName <> String.Empty Then
                        Dim img = doc.AddImage(tImageName)
                        ' The old relationship is removed and a new one is created with the same
                        ' Id toward the new media file, so the picture element, which refers to
                        ' its image by Id, shows the new image at the template's size and
                        ' position.
                        doc.PackagePart.DeleteRelationship(picture.Id)
                        doc.PackagePart.CreateRelationship(New Uri(String.Format("media/{0}", img.FileName), UriKind.Relative), IO.Packaging.TargetMode.Internal, "http://schemas.openxmlformats.org/officeDocument/2006/relationships/image", picture.Id)
                    End If
                End If
            Next
        End If
    End Sub

End Class
End Namespace
