' Reads and writes the position-template catalogues and builds the nested order dataset used for
' ATV reports. GetAtvUniverse loads top-level orders, positions and sub-orders, hangs each child
' group on its parent order row as a DataRow array, and can export each row's attached documents
' to temp files through ATVUniverseWordImages. FlattenAtvTable then merges that dataset into one
' table sorted by each row's ID path, so it expects the dataset GetAtvUniverse returns. The
' template functions query ATV_Pos_Template and its catalogue table, and their updates go through
' InsertUpateManager keyed by template and catalogue UIDs.
Imports TORTERIO.XMLStructure
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports TORTERIO.Utilites
Imports TORTERIO.Wpf.Common.Classes
Imports TORTERIO.Controls
Imports TORTERIO.ControlLibrary
Imports TORTERIO.Constants
Imports TORTERIO.BLL.Documents

Partial Public Class FMAuftragsverwaltung

    ''' <summary>
    ''' Returns one row per report dataset column, keyed by datasource, datatype and column name
    ''' joined with underscores.
    ''' </summary>
    Public Shared Function GetWordColumnDisplayNames(ByVal ds As TORTERIODataSource, Optional atvBereich As Integer = 0, Optional ByVal dataSetName As String = Nothing) As DataTable
        Dim sql As String = ""

        sql += "select (rset.datasource_name + '_' + rset.datatype + '_' + rset.column_name) REPORT_COLUMN_NAME," & vbCrLf
        ' The display name prefers the area-specific assignment, then the ATV_Columns entry, then
        ' the dataset's own display_name; with the default atvBereich of 0, only assignments
        ' stored under area 0 match.
        sql += "isnull(isnull(asg.Displayname,cols.DisplayName),rset.display_name) as COLUMN_DISPLAY_NAME" & vbCrLf
        sql += ",rset.* " & vbCrLf
        sql += "from T_REPORT_DATASET_COLUMNS as rset" & vbCrLf
        sql += "left join ATV_Columns cols on (rset.datasource_name + '_' + rset.datatype + '_' + rset.column_name) = cols.ReportColumnName" & vbCrLf
        ' atvBereich is an Integer, so concatenating it into the SQL text can only produce a
        ' number.
        sql += "left join ATV_Bereich_Assign asg on  convert(nvarchar(100),cols.ID) = asg.AssignedKey and asg.TypeName = 'Column' and asg.AssignedKeyType='ID' and asg.BereichId = " & atvBereich & vbCrLf
        sql += "where 1 = 1 " & vbCrLf
        sql += "order by (rset.datasource_name + '_' + rset.datatype + '_' + rset.column_name)" & vbCrLf

        Return ds.RunQuery(sql)

    End Function

    ''' <summary>
    ''' For each row, exports the documents attached to it into tempFolder and stores them in the
    ''' row's atv_tab_Images column as an array of rows with the columns IMG_txt_NAME (document
    ''' label) and imgrow_1 (full file path).
    ''' </summary>
    Private Shared Sub ATVUniverseWordImages(ByVal ds As TORTERIODataSource, ByVal rows As DataRow(), ByVal tempFolder As String)
        'Neue Tabelle erzeugen
        Dim imgTable As New DataTable

        imgTable.Columns.Add("IMG_txt_NAME")
        imgTable.Columns.Add("imgrow_1")

        Dim imgrows As New List(Of DataRow)
        Dim docs As DataTable = Nothing
        For Each row As DataRow In rows
            ' Rows may come from the order, position or sub-order table, so the column is added to
            ' whichever table each row belongs to.
            If Not row.Table.Columns.Contains("atv_tab_Images") Then
                row.Table.Columns.Add("atv_tab_Images", GetType(DataRow()))
            End If
            docs = Nothing
            ' Position rows look up documents by their numeric ID and the last argument 3, order
            ' rows by their order number and the last argument 1.
            If CType(row("atv_wahr_IsPos"), Boolean) Then
                'Aus Positionstabelle - Postionsdokumente

                If Not IsDBNull(row("atv_num_ID")) Then
                    docs = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.RKV, CType(row("atv_num_ID"), String), 2001, 3)
                End If
            Else
                'Auftragsdokumente
                If Not IsDBNull(row("atv_txt_Auftragsnummer")) Then
                    docs = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.RKV, CType(row("atv_txt_Auftragsnummer"), String), 2001, 1)

                End If
            End If

            ' The list is reused for every row; ToArray below copies it, so clearing it does not
            ' empty arrays already stored.
            imgrows.Clear()
            ' A row with no documents keeps DBNull in atv_tab_Images rather than an empty array.
            If docs IsNot Nothing AndAlso docs.Rows.Count > 0 Then
                For i As Integer = 0 To docs.Rows.Count - 1
                    Dim dr As DataRow = docs.Rows(i)
                    Dim doc As TORTERIO.BLL.Documents.Document = TORTERIO.BLL.Documents.DocumentHelper.LoadDocument(CType(dr("ID"), Integer), ds)
                    Dim data As Byte() = Nothing
                    If doc.Data IsNot Nothing Then
                        data = doc.GetDecompressedData()

                        Dim newRow As DataRow = imgTable.NewRow()
                        imgrows.Add(newRow)

                        ' A fresh GUID name keeps documents with the same label from overwriting
                        ' each other; the extension comes from the EXT column so IsPicture can
                        ' judge the file by it.
                        Dim fn As String = Path.Combine(tempFolder, Guid.NewGuid().ToString() & "." & dr("EXT"))

                        ' Picture data has its orientation corrected before it is written, so the
                        ' file on disk already shows the picture upright.
                        If FMDocuments.IsPicture(fn) Then
                            data = FMDocuments.CorrectPictureOrientation(data)
                        End If

                        File.WriteAllBytes(fn, data)

                        newRow("imgrow_1") = fn
                        newRow("IMG_txt_NAME") = docs.Rows(i)("Label")

                        imgTable.Rows.Add(newRow)
                    End If

                Next
                ' Documents whose Data is Nothing are skipped, so the array can be shorter than
                ' docs.Rows.Count.
                row("atv_tab_Images") = imgrows.ToArray()
            End If
        Next


    End Sub


    ''' <summary>
    ''' Builds the set "Aufträge", "Positionen" and "Subaufträge"; each order row gets atv_tab_Pos
    ''' and atv_tab_SubAuftrag holding its children. If no orders are found, the returned set has no
    ''' tables.
    ''' </summary>
    Public Shared Function GetAtvUniverse(ByVal ds As TORTERIODataSource, ByVal auftragIds As String, ByVal includeWordImages As Boolean) As DataSet

        Dim tmpFOlder As String = Path.Combine(TORTERIO.Utilites.Info.TempFolder, "RKVView_ATV_Report")
        ' Emptying the shared temp folder first removes image files from earlier calls, so paths
        ' returned by an earlier call may no longer exist.
        UniversHelper.CleanTempFolder(tmpFOlder)

        Dim rv As New DataSet("ATV")

        ' The two Boolean arguments select which level of the hierarchy GetAtvUniverseData
        ' returns: here the top-level orders, below positions and sub-orders.
        Dim auftr As DataTable = GetAtvUniverseData(ds, auftragIds, False, False)
        Dim orderLookup As Dictionary(Of Integer, DataRow)


        If auftr IsNot Nothing AndAlso auftr.Rows.Count > 0 Then
            If includeWordImages Then
                ATVUniverseWordImages(ds, auftr.Select(), tmpFOlder)
            End If

            ' Maps order ID to its row so child groups can find their parent; on a duplicate ID
            ' the first row is kept.
            orderLookup = New Dictionary(Of Integer, DataRow)
            auftr.Columns.Add("atv_tab_SubAuftrag", GetType(DataRow()))
            auftr.Columns.Add("atv_tab_Pos", GetType(DataRow()))

            rv.Tables.Add(auftr)

            'Aufträge einfügen
            For Each row In auftr.Rows
                ' The row field is an Object and is converted to the Integer key implicitly.
                If Not orderLookup.ContainsKey(row("atv_num_ID")) Then
                    orderLookup.Add(row("atv_num_ID"), row)
                End If
            Next


            ' Both child tables are grouped by scanning for changes in atv_num_ParentID, so their
            ' rows must arrive with each parent's children next to each other; a parent that
            ' appears in two separate runs keeps only the last run.
            Dim pos As DataTable = GetAtvUniverseData(ds, auftragIds, True, True)
            Dim subAuftr As DataTable = GetAtvUniverseData(ds, auftragIds, True, False)

            If pos IsNot Nothing AndAlso pos.Rows.Count > 0 Then
                '  Positionen
                Dim curParent = pos.Rows(0)("atv_num_ParentID")

                Dim newPositions As New List(Of DataRow)
                ' Positionen anhängen

                pos.TableName = "Positionen"
                rv.Tables.Add(pos)
                ' Example: parent IDs 10, 10, 12 give order 10 its first two positions when the
                ' third row changes the parent; order 12 gets the last row after the loop.
                For Each row In pos.Rows
                    Dim newParent = row("atv_num_ParentID")
                    If newParent <> curParent Then
                        ' Throws KeyNotFoundException if a position's parent is not among the
                        ' loaded top-level orders.
                        Dim pRow = orderLookup(curParent)

                        '14.05.2024 hier Word Images von Positionen einfügen
                        If includeWordImages Then
                            ATVUniverseWordImages(ds, newPositions.ToArray(), tmpFOlder)
                        End If

                        pRow("atv_tab_Pos") = newPositions.ToArray()
                        curParent = newParent
                        newPositions = New List(Of DataRow)

                    End If
                    newPositions.Add(row)
                Next

                ' The final group never meets a parent change inside the loop, so it is stored
                ' here.
                Dim lastRow = orderLookup(curParent)
                If includeWordImages Then
                    ATVUniverseWordImages(ds, newPositions.ToArray(), tmpFOlder)
                End If
                lastRow("atv_tab_Pos") = newPositions.ToArray()
            End If


            If subAuftr IsNot Nothing AndAlso subAuftr.Rows.Count > 0 Then

                Dim curParent = subAuftr.Rows(0)("atv_num_ParentID")
                Dim newSubAuftr As New List(Of DataRow)

                subAuftr.TableName = "Subaufträge"
                rv.Tables.Add(subAuftr)

                ' Same run-based grouping as for positions, filling atv_tab_SubAuftrag on the
                ' parent order.
                For Each row In subAuftr.Rows
                    Dim newParent = row("atv_num_ParentID")
                    If newParent <> curParent Then
                        Dim pRow = orderLookup(curParent)
                        ATVUniverseWordImages(ds, newSubAuftr.ToArray(), tmpFOlder)
                        pRow("atv_tab_SubAuftrag") = newSubAuftr.ToArray()

                        curParent = newParent
                        newSubAuftr = New List(Of DataRow)

                    End If
                    newSubAuftr.Add(row)
                Next

                ' Stores the final sub-order group, which the loop never closes.
                Dim lastRow = orderLookup(curParent)
                ATVUniverseWordImages(ds, newSubAuftr.ToArray(), tmpFOlder)
                lastRow("atv_tab_SubAuftrag") = newSubAuftr.ToArray()

            End If

            auftr.TableName = "Aufträge"
            ' Accepting changes leaves the filled array columns unmarked as modified.
            auftr.AcceptChanges()
        End If

        Return rv

    End Function


    ''' <summary>
    ''' Moves all positions and sub-orders into the order table, gives every row a path ID
    ''' (COMP_ID), a type (COMP_TYP) and a depth (COMP_DEPTH), and reorders the rows by that path.
    ''' </summary>
    Public Shared Sub FlattenAtvTable(ByVal dsAtv As DataSet)
        Dim auftr As DataTable = dsAtv.Tables("Aufträge")
        Dim pos As DataTable = dsAtv.Tables("Positionen")
        Dim subAuftr As DataTable = dsAtv.Tables("Subaufträge")

        ' Every table gets the new columns, so ImportRow below carries them into the order table
        ' by name.
        For Each tab As DataTable In dsAtv.Tables
            tab.Columns.Add("COMP_ID", GetType(String))
            tab.Columns.Add("COMP_TYP", GetType(String))
            tab.Columns.Add("COMP_DEPTH", GetType(String))
        Next

        Dim lookup As New Dictionary(Of Integer, DataRow)

        If pos IsNot Nothing Then
            ' Looping backwards keeps the indexes of rows not yet visited valid while rows are
            ' removed.
            For i As Integer = pos.Rows.Count - 1 To 0 Step -1
                Dim row As DataRow = pos.Rows(i)
                auftr.ImportRow(row)
                pos.Rows.Remove(row)
            Next
            pos.AcceptChanges()
        End If

        If subAuftr IsNot Nothing Then
            For i As Integer = subAuftr.Rows.Count - 1 To 0 Step -1
                Dim row As DataRow = subAuftr.Rows(i)
                auftr.ImportRow(row)
                subAuftr.Rows.Remove(row)
            Next
            subAuftr.AcceptChanges()
        End If


        ' Add throws on a duplicate atv_num_id, so IDs must be unique across orders, positions and
        ' sub-orders.
        For Each row As DataRow In auftr.Rows
            lookup.Add(row("atv_num_id"), row)
        Next

        ' The sorted dictionary orders rows by their path string; each ID is unique, so each path
        ' is unique too.
        Dim sortLookup As New SortedDictionary(Of String, Object())


        For Each row As DataRow In auftr.Rows
            Dim rowId As Integer = row("atv_num_id")
            Dim isPos As Boolean = row("atv_wahr_IsPos")
            Dim parentId As Integer = If(IsDBNull(row("atv_num_ParentId")), 0, row("atv_num_ParentId"))

            Dim compId As String = rowId.ToString()
            ' P marks a position, S a row with a parent (a sub-order) and H a top-level order.
            Dim typ As String = If(isPos, "P", If(parentId > 0, "S", "H"))
            Dim level As Integer = 0

            ' Walks up the parents, adding one ID per level; every ancestor must be in the table
            ' or the lookup throws. Example: position 30 under sub-order 20 under order 10 gets
            ' "10/20/30", depth 2, type P.
            While parentId > 0
                Dim parentRow As DataRow = lookup(parentId)
                Dim parentRowId As Integer = parentRow("atv_num_id")
                Dim parentIsPos As Boolean = parentRow("atv_wahr_IsPos")
                parentId = If(IsDBNull(parentRow("atv_num_ParentId")), 0, parentRow("atv_num_ParentId"))
                level += 1

                compId = parentRowId.ToString() & "/" & compId
            End While
            row("COMP_ID") = compId
            row("COMP_TYP") = typ
            row("COMP_DEPTH") = level

            ' ItemArray copies the values so the rows can be re-added after the table is cleared.
            sortLookup.Add(compId, row.ItemArray)
        Next

        ' Rows are re-added in path order, so a parent comes before its children; the order is by
        ' string, not by number, so "10/100" comes before "10/20".
        auftr.Rows.Clear()
        For Each x In sortLookup.Values
            auftr.Rows.Add(x)
        Next

        auftr.AcceptChanges()
        auftr.TableName = "Gesamtaufträge"

    End Sub

    Public Shared Function SelectTemplatePosKatalog(ByVal ds As TORTERIODataSource, ByVal katalogName As String) As DataTable
        ' The WHERE clause is added only when a name is given; the tabs only format the SQL text.
        Dim sql As String = String.Format("Select * from ATV_Pos_Template_Katalog " & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "{0} " & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "order by name", If(String.IsNullOrEmpty(katalogName), "", "where name = @katname"))


        ' The parameter is always supplied, with an empty string when no name is given, so the
        ' same call works for both query forms.
        Dim tab = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@katname", If(katalogName, ""))})
        Return tab
    End Function

    Public Shared Function SelectTemplatePosKatalog(ByVal ds As TORTERIODataSource) As DataTable
        ' Without a name, all catalogues are returned ordered by name.
        Return SelectTemplatePosKatalog(ds, Nothing)

    End Function


    Public Shared Function SelectTemplatePos(ByVal ds As TORTERIODataSource, ByVal katalogId As Guid) As DataTable
        Dim sql As String = "Select *," & vbCrLf
        ' Each of the three number segments is left-padded to six characters so text sorting
        ' follows numeric order: "2" becomes "000002" and sorts before "10" as "000010". right()
        ' keeps only the last six characters.
        sql += "right('000000' + [POS_NR_EB0],6) + '.' + right('000000' + [POS_NR_EB1],6) + '.' + right('000000' + [POS_NR_EB2],6) PosNrSort, " & vbCrLf
        sql += "[POS_NR_EB0] + '.' + [POS_NR_EB1] + '.' + [POS_NR_EB2] as PosNr" & vbCrLf
        sql += "from ATV_Pos_Template where katalog_uid=@katalogid" & vbCrLf
        sql += "order by PosNrSort" & vbCrLf

        Dim tab = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@katalogid", katalogId)})
        Return tab

    End Function


    ''' <summary>
    ''' Returns all templates of a catalogue, with the ones this user assigned most recently first,
    ''' then a separator row, then the rest in position number order.
    ''' </summary>
    Public Shared Function SelectTemplatePosLastAtTop(ByVal ds As TORTERIODataSource, ByVal katalogId As Guid, ByVal lastCount As Integer, ByVal userID As Integer) As DataTable
        Dim sql As String = "Select tmpl.*," & vbCrLf
        sql += "right('000000' + isnull(tmpl.[POS_NR_EB0],''),6) + '.' + right('000000' + isnull(tmpl.[POS_NR_EB1],''),6) + '.' + right('000000' + isnull(tmpl.[POS_NR_EB2],''),6) + '.' + right('000000' + isnull(tmpl.[POS_NR_EB3],''),6) + '.' + right('000000' + isnull(tmpl.[POS_NR_EB4],''),6)  PosNrSort, " & vbCrLf
        sql += "tmpl.[POS_NR_EB0] + '.' + tmpl.[POS_NR_EB1] + '.' + tmpl.[POS_NR_EB2] as PosNr, ISNULL(tp.[ROW_NUMBER],999999) as SORT from ATV_Pos_Template tmpl" & vbCrLf
        sql += "left join (" & vbCrLf
        ' Ranks up to lastCount templates by the highest position ID assigned to them, so
        ' ROW_NUMBER 1 is the most recently used.
        sql += vbTab & "select top " & lastCount & " asg.TEMPLATE_POS_UID,max(pos.id) max_pos_id, ROW_NUMBER() over(order by max(pos.id) desc) [ROW_NUMBER] from ATV_Pos_Template_Assign asg" & vbCrLf
        sql += vbTab & "inner join ATV_Auftrag pos on asg.POS_ID = pos.ID" & vbCrLf
        sql += vbTab & "inner join (select * from ATV_Pos_Template where KATALOG_UID = @katalogid) tmpl on asg.TEMPLATE_POS_UID = tmpl.TEMPLATE_POS_UID" & vbCrLf
        ' Only positions whose CRUID equals userID count, so the ranking is per user.
        sql += " where pos.CRUID = " & userID & vbCrLf
        sql += vbTab & "group by asg.TEMPLATE_POS_UID" & vbCrLf
        sql += vbTab & "order by max(pos.id) desc" & vbCrLf
        sql += ") tp on tmpl.TEMPLATE_POS_UID = tp.TEMPLATE_POS_UID" & vbCrLf

        sql += "where tmpl.katalog_uid=@katalogid" & vbCrLf

        sql += "union all" & vbCrLf

        ' The all-NULL row gets SORT lastCount + 1. With lastCount 5, recent templates sort 1 to
        ' 5, this row 6, and unranked templates 999999. Its number of NULLs must equal the columns
        ' of tmpl.* plus PosNrSort and PosNr for the UNION ALL to work.
        sql += "select NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL," & lastCount + 1 & vbCrLf
        ' Within the same SORT value, rows follow the five-segment padded position number.
        sql += "order by SORT, PosNrSort " & vbCrLf

        Dim tab = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@katalogid", katalogId)})
        Return tab

    End Function

    ''' <summary>
    ''' Links a position to the template it was created from; SelectTemplatePosLastAtTop ranks
    ''' recent templates from these links.
    ''' </summary>
    Public Shared Sub InsertTemplatePosAssign(ByVal ds As TORTERIODataSource, ByVal posId As Integer, ByVal templatePosId As Guid)

        Dim insMng As New InsertUpateManager(ds, "ATV_Pos_Template_Assign")
        insMng.AddDataParameter("POS_ID", posId)
        insMng.AddDataParameter("TEMPLATE_POS_UID", templatePosId)
        insMng.PerformInsert()

    End Sub


    ''' <summary>
    ''' Combines template rows with one extra row per catalogue, told apart by IsKatalog and
    ''' IsElement, for building a tree.
    ''' </summary>
    Public Shared Function GetTreeViewItems(ByVal ds As TORTERIODataSource) As DataTable
        Dim sql As String = "select kat.[NAME_KURZ],kat.[NAME]," & vbCrLf
        sql += "right('00000' + isnull(postempl.[POS_NR_EB0],''),5) + '/' + right('00000' + isnull(postempl.[POS_NR_EB1],''),5) + '/' + right('00000' + isnull(postempl.[POS_NR_EB2],''),5) + '/' +right('00000' + isnull(postempl.[POS_NR_EB3],''),5) + '/' + right('00000' + isnull(postempl.[POS_NR_EB4],''),5) posnrsort," & vbCrLf
        sql += " *, convert(bit,0) as IsKatalog, convert(bit,1) as IsElement, convert(bit,0) as isRoot, kost.ID as Kostenstelle, isnull(kat.[NAME_KURZ],'') + ' ' + ISNULL(kat.[NAME],'') as SortColumn  from [dbo].[ATV_Pos_Template] as postempl" & vbCrLf
        sql += "inner join [dbo].[ATV_Pos_Template_Katalog] kat on postempl.katalog_uid = kat.katalog_uid" & vbCrLf
        sql += "left join T_KOSTEN kost on postempl.Kosten_ID = kost.ID" & vbCrLf
        sql += "union all " & vbCrLf
        ' The catalogue row fills the columns by position to match postempl.*, kat.* and kost.*,
        ' uses the catalogue short name as POS_NR_GES and the name as TEXT1, and gets an all-zero
        ' posnrsort.
        sql += "Select kat.NAME_KURZ, kat.NAME, '00000/00000/00000/00000/00000', NULL,kat.KATALOG_UID, '0', NULL, NULL, NULL, NULL, kat.NAME_KURZ as POS_NR_GES, kat.NAME as TEXT1, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, kat.KATALOG_UID, kat.NAME, kat.NAME_KURZ, kat.NUMMER, null, null, null, null, null, null, null, null, null, convert(bit,1) as IsKatalog, convert(bit,0) as IsElement, convert(bit,0) as isRoot, null as Kostenstelle, isnull(kat.[NAME_KURZ],'') + ' ' + ISNULL(kat.[NAME],'') as SortColumn from dbo.ATV_Pos_Template_Katalog as kat" & vbCrLf
        sql += "order by" & vbCrLf
        ' Sorting by catalogue short name and UID first keeps each catalogue's rows together.
        sql += "kat.[NAME_KURZ], kat.KATALOG_UID,POS_NR_GES" & vbCrLf
        Dim tab As DataTable = ds.RunQuery(sql)
        Return tab

    End Function

    ''' <summary>
    ''' Returns the distinct rows of the effort type table.
    ''' </summary>
    Public Shared Function GetAufwandTypID(ByVal ds As TORTERIODataSource) As DataTable
        Dim sql As String
        sql = "select distinct * from ATV_Aufwand_Typ"
        Dim tab As DataTable = ds.RunQuery(sql)
        Return tab

    End Function

    ''' <summary>
    ''' Returns the unit IDs and names.
    ''' </summary>
    Public Shared Function GetAufwandEinheitID(ByVal ds As TORTERIODataSource) As DataTable
        Dim sql As String
        sql = "select ID, Einheit from ATV_Einheit"
        Dim tab As DataTable = ds.RunQuery(sql)
        Return tab

    End Function

    ''' <summary>
    ''' Saves a template row's text, total number and effort values, and sets all five number
    ''' segments to empty strings.
    ''' </summary>
    Public Shared Sub UpdatePosTemplate(ByVal ds As TORTERIODataSource, ByVal dr As DataRow)
        Dim i As Integer = 0
        Dim form() As String = dr("POS_NR_GES").ToString.Split(New Char() {"-"c})
        Dim insMng As New InsertUpateManager(ds, "ATV_Pos_Template")
        insMng.AddDataParameter("TEXT1", dr("TEXT1").ToString)
        insMng.AddDataParameter("POS_NR_GES", dr("POS_NR_GES").ToString)
        ' Clears POS_NR_EB0 through POS_NR_EB4; UpdateTreeViewItem is what writes them again.
        While i <= 4
            insMng.AddDataParameter(String.Format("POS_NR_EB{0}", i), String.Empty)
            i += 1
        End While
        insMng.AddDataParameter("aufwand_typid", dr("aufwand_typid"))
        insMng.AddDataParameter("AUFWAND_WERT", dr("AUFWAND_WERT"))
        insMng.AddDataParameter("AUFWAND_EINHEITID", dr("AUFWAND_EINHEITID"))
        insMng.AddDataParameter("Aufwand_Tarif", dr("Aufwand_Tarif"))
        insMng.AddDataParameter("AUFWAND_KOSTEN", dr("AUFWAND_KOSTEN"))
        insMng.AddDataParameter("AUFWAND_WERT_VORGABE", dr("AUFWAND_WERT_VORGABE"))
        ' Kosten_ID is taken from the Kostenstelle column, which GetTreeViewItems aliases from
        ' T_KOSTEN.ID.
        insMng.AddDataParameter("Kosten_ID", dr("Kostenstelle"))

        ' The update matches on both template and catalogue UID.
        insMng.AddWhereParameter("TEMPLATE_POS_UID", dr("TEMPLATE_POS_UID"))
        insMng.AddWhereParameter("KATALOG_UID", dr("KATALOG_UID"))
        insMng.PerformUpdate()

    End Sub

    ''' <summary>
    ''' Updates a catalogue's name and short name from a row that holds them in TEXT1 and
    ''' POS_NR_GES. Returns "" after updating, or Nothing when no catalogue has that short name.
    ''' </summary>
    Public Shared Function UpdatePosKatalog(ByVal ds As TORTERIODataSource, ByVal dr As DataRow) As String
        Dim sql As String = "Select * from ATV_Pos_Template_Katalog where NAME_KURZ = @namekurz"
        Dim tab As DataTable = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@namekurz", dr("POS_NR_GES").ToString())})
        ' The lookup is by the new short name, but the update targets the row's KATALOG_UID.
        If Not tab Is Nothing AndAlso tab.Rows.Count > 0 Then
            Dim insMng As New InsertUpateManager(ds, "ATV_POS_TEMPLATE_Katalog")
            insMng.AddDataParameter("NAME", dr("TEXT1"))
            insMng.AddDataParameter("NAME_KURZ", dr("POS_NR_GES"))

            insMng.AddWhereParameter("KATALOG_UID", dr("KATALOG_UID"))
            insMng.PerformUpdate()
            Return ""
        Else
            ' When the short name is not found, nothing is written.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes a template's five number segments and its total number.
    ''' </summary>
    Public Shared Sub UpdateTreeViewItem(ByVal ds As TORTERIODataSource, ByVal tvrow As DataRowView)

        Dim insMng As New InsertUpateManager(ds, "ATV_Pos_Template")
        insMng.AddDataParameter("POS_NR_EB0", tvrow("POS_NR_EB0").ToString)
        insMng.AddDataParameter("POS_NR_EB1", tvrow("POS_NR_EB1").ToString)
        insMng.AddDataParameter("POS_NR_EB2", tvrow("POS_NR_EB2").ToString)
        insMng.AddDataParameter("POS_NR_EB3", tvrow("POS_NR_EB3").ToString)
        insMng.AddDataParameter("POS_NR_EB4", tvrow("POS_NR_EB4").ToString)
        ' Dots become dashes, so "1.2.3" is stored as "1-2-3".
        insMng.AddDataParameter("POS_NR_GES", tvrow("POS_NR_GES").ToString.Replace(".", "-"))

        insMng.AddWhereParameter("KATALOG_UID", tvrow("KATALOG_UID"))
        insMng.AddWhereParameter("TEMPLATE_POS_UID", tvrow("TEMPLATE_POS_UID"))
        insMng.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Creates a catalogue from a row holding its UID, name (TEXT1) and short name (POS_NR_GES),
    ''' with an empty NUMMER. Returns "" on success or an error message text.
    ''' </summary>
    Public Shared Function InsertTreeItemKatalog(ByVal ds As TORTERIODataSource, ByVal tvrow As DataRow) As String
        Dim sql As String = "Select * from ATV_Pos_Template_Katalog where NAME_KURZ = @namekurz"
        Dim tab As DataTable = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@namekurz", tvrow("POS_NR_GES").ToString())})
        ' A short name that already exists is rejected and nothing is inserted.
        If Not tab Is Nothing AndAlso tab.Rows.Count > 0 Then
            Return "Katalogkürzel ist bereits vorhanden!"
        Else
            Dim insMng As New InsertUpateManager(ds, "ATV_Pos_Template_Katalog")
            insMng.AddDataParameter("KATALOG_UID", tvrow("KATALOG_UID"))
            insMng.AddDataParameter("NAME", tvrow("TEXT1"))
            insMng.AddDataParameter("NAME_KURZ", tvrow("POS_NR_GES"))
            insMng.AddDataParameter("NUMMER", "")
            insMng.PerformInsert()
            Return ""
        End If
    End Function

End Class
