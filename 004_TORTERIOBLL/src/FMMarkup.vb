' Keeps the markup symbols in RKV.T_MARKUP_SYMBOLS, one row per palette and block name with a PNG
' preview image. AllPaletteItemsToDb scans every .dwf file below the symbol folder and loads each
' one as a drawing. PaletteItemsToDb then draws each group instance whose block definition has
' content into a 128x128 bitmap and marks the matching row of a working table as new or changed.
' InsertUpdateMarkupSymbols finally writes only the marked rows. The palette name is the name of
' the folder that holds the dwf file.
Imports System.Data.SqlClient
Imports PMRuntime.Security
Imports System.Drawing
Imports PMRuntime
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports System.Drawing.Drawing2D
Imports TORTERIO.BeldeTo
Imports System.IO
Imports TORTERIO.XMLStructure.XMLDocument
Public Class FMMarkup
    'Symbole
    Public Shared ReadOnly Property SymbolsRootPath As String
        Get
            ' The configured path is used when it is set and exists; otherwise the Symbolpalettes
            ' folder under the application's template path is used.
            Dim symbolsPath As String = PropertyService.Get(Of String)("RKVView.Markup.PaletsTemplatePath", "")
            If symbolsPath = String.Empty OrElse Not IO.Directory.Exists(symbolsPath) Then
                symbolsPath = IO.Path.Combine(PlugInLib.PlugInManager.AppDataTemplatePath, "Symbolpalettes")
            End If
            Return symbolsPath
        End Get
    End Property
    Public Shared Function GetMarkupSymbols(ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sql = "select * from [RKV].[T_MARKUP_SYMBOLS]" & vbCrLf
        Return ds.RunQuery(sql)
    End Function
    ''' <summary>
    ''' Leaving out the image column keeps the working table small; it is only needed to match
    ''' palette and block names.
    ''' </summary>
    Public Shared Function GetMarkupSymbolsWithoutImageData(ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sql = "select [ID],[PALETTE],[BLOCKNAME] from [RKV].[T_MARKUP_SYMBOLS]" & vbCrLf
        Return ds.RunQuery(sql)
    End Function
    Public Shared Sub InsertUpdateMarkupSymbols(ds As XMLStructure.TORTERIODataSource, markupSymbols As DataTable)
        ' A null or empty table writes nothing, because a null row count compares as not true.
        If markupSymbols?.Rows.Count > 0 Then
            For Each row In markupSymbols.Rows
                ' Rows whose flags are both DBNull or False are skipped, and IS_NEW takes
                ' precedence over IS_CHANGED.
                If (Not IsDBNull(row("IS_NEW")) AndAlso row("IS_NEW") = True) OrElse
                (Not IsDBNull(row("IS_CHANGED")) AndAlso row("IS_CHANGED") = True) Then
                    Dim insertOrUpdateMgr As New InsertUpateManager(ds, "RKV.T_MARKUP_SYMBOLS")
                    insertOrUpdateMgr.AddDataParameter("IMAGE_DATA", row("IMAGE_DATA"))
                    If Not IsDBNull(row("IS_NEW")) AndAlso row("IS_NEW") = True Then
                        insertOrUpdateMgr.AddDataParameter("PALETTE", row("PALETTE").ToString)
                        insertOrUpdateMgr.AddDataParameter("BLOCKNAME", row("BLOCKNAME").ToString)
                        insertOrUpdateMgr.PerformInsert()
                    Else
                        ' An update matches on palette and block name and replaces only
                        ' IMAGE_DATA.
                        insertOrUpdateMgr.AddWhereParameter("PALETTE", row("PALETTE").ToString)
                        insertOrUpdateMgr.AddWhereParameter("BLOCKNAME", row("BLOCKNAME").ToString)
                        insertOrUpdateMgr.PerformUpdate()
                    End If
                End If
            Next
        End If
    End Sub
    Public Shared Sub AllPaletteItemsToDb(ds As XMLStructure.TORTERIODataSource)
        If IO.Directory.Exists(SymbolsRootPath) Then
            ' Subfolders are searched too, and sorting fixes the processing order. When two files
            ' in the same folder define the same block name, the later file finds the row written
            ' by the earlier one and overwrites its image.
            Dim dwfFiles = Directory.GetFiles(SymbolsRootPath, "*.dwf", SearchOption.AllDirectories)
            Array.Sort(dwfFiles)
            For Each item In dwfFiles
                'Alle Markup-Symbole aus den DWF-Dateien im Ordner der Markup-Symbolpaletten ausspielen
                Dim doc As XMLDoc = XMLDoc.LoadFromXmlAsTemplate(item)
                Dim fileName As String = IO.Path.GetFileName(item)
                Dim subFolderPath As String = item.Substring(SymbolsRootPath.Length, item.Length - fileName.Length - SymbolsRootPath.Length - 1).TrimStart("\"c)
                ' The palette is the immediate parent folder, so root\A\B\x.dwf goes to palette B.
                PaletteItemsToDb(ds, doc, IO.Path.GetFileName(IO.Path.GetDirectoryName(item)))
            Next
        End If
    End Sub

    Private Shared Sub PaletteItemsToDb(ds As XMLStructure.TORTERIODataSource, doc As XMLDoc, markupFolder As String)
        Dim iw As Integer = 128 '128 / 192/ 100 'This is the picturesize in the array of the grid control
        Dim ih As Integer = 128 '128 / 192/ 100 'This is the picturesize in the array of the grid control
        ' The brush manager set up here is released in the Finally block, even when drawing fails.
        doc.GraphDoc.InitAfterDeserialize()
        Try
            doc.GraphDoc.InitBrushManager()
            Using dt As DataTable = GetMarkupSymbolsWithoutImageData(ds)
                ' These columns exist only in the in-memory table and mark what
                ' InsertUpdateMarkupSymbols has to write.
                dt.Columns.Add("IMAGE_DATA", GetType(Byte()))
                dt.Columns.Add("IS_NEW", GetType(Boolean)).DefaultValue = False
                dt.Columns.Add("IS_CHANGED", GetType(Boolean)).DefaultValue = False


                For Each ig As ISHGGroupInstance In doc.GraphDoc.GraphObjects.OfType(Of ISHGGroupInstance)()
                    If TypeOf ig Is ISHGGroupInstance Then
                        ' Instances whose block has no definition, or whose definition is empty,
                        ' produce no image.
                        If doc.GraphDoc.GeomGroupDefinitions.ContainsKey(ig.BlockName) Then
                            Dim gt As ISHGGroupDefinition = CType(doc.GraphDoc.GeomGroupDefinitions.Item(ig.BlockName), ISHGGroupDefinition)
                            If gt.GraphObjects.Count > 0 Then
                                ' The viewport is fitted to the block definition's extents, so
                                ' each symbol fills the image regardless of its drawing size.
                                doc.GraphDoc.SetViewPortCAD(gt.Extents(0), gt.Extents(1))
                                ' A 4-pixel margin leaves a drawing area of 124.
                                Dim ih_Print As Integer = ih - 4
                                Dim iw_Print As Integer = iw - 4
                                ' Die Ansicht Breitnormiert
                                If doc.GraphDoc.ViewPortCAD.Width > doc.GraphDoc.ViewPortCAD.Heigth Then
                                    iw_Print = doc.GraphDoc.ViewPortCAD.Heigth / doc.GraphDoc.ViewPortCAD.Width * CDbl(iw_Print)
                                Else
                                    ih_Print = doc.GraphDoc.ViewPortCAD.Width / doc.GraphDoc.ViewPortCAD.Heigth * CDbl(ih_Print)
                                End If
                                doc.GraphDoc.SetViewPortScreen(New Point(1, 1), New PointF(ih_Print, iw_Print))
                                Using bmp As New Bitmap(iw, ih)
                                    ' The scale is saved, the symbol is drawn at scale 1 at the
                                    ' origin, and the saved scale is restored afterwards.
                                    Dim sx As Double = ig.ScaleX
                                    Dim sy As Double = ig.ScaleY
                                    Using g As Graphics = Graphics.FromImage(bmp)
                                        ' The document's Graph is pointed at the bitmap, so
                                        ' drawing goes into the image instead of a screen.
                                        doc.GraphDoc.Graph = g
                                        ig.X = 0
                                        ig.Y = 0
                                        ig.ScaleX = 1
                                        ig.ScaleY = 1
                                        ig.Draw(g)
                                    End Using
                                    ig.ScaleX = sx
                                    ig.ScaleY = sy
                                    ' An existing row for this palette and block name is updated;
                                    ' otherwise a new row is added and flagged IS_NEW.
                                    Dim row As DataRow = dt.Rows.Cast(Of Object)().Where(Function(tRow) ((tRow("PALETTE") = markupFolder) And (tRow("BLOCKNAME") = ig.BlockName))).Select(Function(tRow) tRow).FirstOrDefault()
                                    If row Is Nothing Then
                                        row = dt.NewRow()
                                        row("IS_NEW") = True
                                        row("PALETTE") = markupFolder
                                        row("BLOCKNAME") = ig.BlockName
                                        dt.Rows.Add(row)
                                    Else
                                        row("IS_CHANGED") = True
                                    End If
                                    ' The bitmap is stored as PNG bytes.
                                    Using ms As New MemoryStream
                                        bmp.Save(ms, Imaging.ImageFormat.Png)
                                        row("IMAGE_DATA") = ms.ToArray
                                    End Using
                                End Using
                            End If
                        End If
                    End If
                Next
                ' The database is written once per file, after all instances have been drawn.
                InsertUpdateMarkupSymbols(ds, dt)
            End Using
        Catch ex As Exception
            ' The error is wrapped with the palette folder name, and the original exception is
            ' kept as the inner exception.
            Throw New Exception($"Fehler beim Importieren der Symbolpaletten von der Zeichnung {markupFolder}", ex)
        Finally
            doc.GraphDoc.DestryBrushManager()
        End Try

    End Sub
End Class
