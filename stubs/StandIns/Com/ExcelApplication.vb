' Stand-in for the COM class "Excel.Application" (Microsoft Excel automation), which can't be had
' without Windows and Excel. CreateObject("Excel.Application") makes this class through its ProgId;
' the members that the callers reach late-bound hand the work on to EPPlus: workbooks are
' ExcelPackages, worksheets and ranges are EPPlus sheets and cell ranges, SaveAs writes an .xlsx.
Imports System.IO
Imports System.Runtime.InteropServices
Imports OfficeOpenXml

Namespace ComStandIns

    <ProgId("Excel.Application")>
    Public Class ExcelApplication

        ''' <summary>
        ''' The value is only stored; nothing is ever shown, whatever it is set to.
        ''' </summary>
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As New XlWorkbooks

        ''' <summary>The sheets of the active (last opened) workbook.</summary>
        Public ReadOnly Property Worksheets As XlSheets
            Get
                Return Workbooks(Workbooks.Count).Worksheets
            End Get
        End Property

        Public Sub Quit()
            For Each wb In Workbooks.List
                wb.Package.Dispose()
            Next
            Workbooks.List.Clear()
        End Sub

    End Class

    Public Class XlWorkbooks

        Friend ReadOnly List As New List(Of XlWorkbook)

        Friend ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As XlWorkbook
            Get
                ' Only a 1-based number works here; Excel also takes a workbook's name.
                Return List(index - 1)
            End Get
        End Property

        ''' <summary>A new workbook with one empty sheet, as Excel makes it.</summary>
        Public Function Add() As XlWorkbook
            Dim p As New ExcelPackage
            p.Workbook.Worksheets.Add("Tabelle1")
            Return AddBook(p)
        End Function

        Public Function Open(Filename As String) As XlWorkbook
            Return AddBook(New ExcelPackage(New FileInfo(Filename)))
        End Function

        Private Function AddBook(p As ExcelPackage) As XlWorkbook
            Dim wb As New XlWorkbook(p)
            List.Add(wb)
            Return wb
        End Function

    End Class

    Public Class XlWorkbook

        Friend ReadOnly Package As ExcelPackage

        Friend Sub New(p As ExcelPackage)
            Package = p
        End Sub

        Public ReadOnly Property Worksheets As XlSheets
            Get
                Return New XlSheets(Package.Workbook)
            End Get
        End Property

        Public Sub SaveAs(FileName As String)
            Package.SaveAs(New FileInfo(FileName))
        End Sub

    End Class

    Public Class XlSheets

        Private ReadOnly m_Book As OfficeOpenXml.ExcelWorkbook

        Friend Sub New(book As OfficeOpenXml.ExcelWorkbook)
            m_Book = book
        End Sub

        ''' <summary>A sheet by its 1-based number or by its name.</summary>
        Default Public ReadOnly Property Item(index As Object) As XlWorksheet
            Get
                Return New XlWorksheet(m_Book.Worksheets(index))
            End Get
        End Property

    End Class

    Public Class XlWorksheet

        Friend ReadOnly Sheet As ExcelWorksheet

        Friend Sub New(ws As ExcelWorksheet)
            Sheet = ws
        End Sub

        Public Sub [Select]()
            Sheet.Select()
        End Sub

        ''' <summary>The range of an address ("A1", "A1:Z10") or between two cells or ranges.</summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As XlRange
            Dim a = ToRange(Cell1)
            If Cell2 Is Nothing Then Return a
            Dim b = ToRange(Cell2)
            Return New XlRange(Sheet, Math.Min(a.Row1, b.Row1), Math.Min(a.Col1, b.Col1), Math.Max(a.Row2, b.Row2), Math.Max(a.Col2, b.Col2))
        End Function

        ''' <summary>Whole columns: by number (1 = A) or by letters ("F:F", "A:Z").</summary>
        Public Function Columns(index As Object) As XlRange
            If TypeOf index Is String Then
                Dim parts = CStr(index).Split(":"c)
                Return New XlRange(Sheet, 1, New ExcelAddress(parts(0) & "1").Start.Column, ExcelPackage.MaxRows, New ExcelAddress(parts(parts.Length - 1) & "1").Start.Column)
            End If
            Return New XlRange(Sheet, 1, CInt(index), ExcelPackage.MaxRows, CInt(index))
        End Function

        Public ReadOnly Property Cells As XlRange
            Get
                Return New XlRange(Sheet, 1, 1, ExcelPackage.MaxRows, ExcelPackage.MaxColumns)
            End Get
        End Property

        ''' <summary>The cells that hold values; A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As XlRange
            Get
                Dim d = Sheet.Dimension
                If d Is Nothing Then Return New XlRange(Sheet, 1, 1, 1, 1)
                Return New XlRange(Sheet, d.Start.Row, d.Start.Column, d.End.Row, d.End.Column)
            End Get
        End Property

        Private Function ToRange(cell As Object) As XlRange
            If TypeOf cell Is XlRange Then Return cell
            Dim a As New ExcelAddress(CStr(cell))
            Return New XlRange(Sheet, a.Start.Row, a.Start.Column, a.End.Row, a.End.Column)
        End Function

    End Class

    Public Class XlRange

        Friend ReadOnly Sheet As ExcelWorksheet
        Friend ReadOnly Row1, Col1, Row2, Col2 As Integer

        Friend Sub New(ws As ExcelWorksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Sheet = ws
            Row1 = r1 : Col1 = c1 : Row2 = r2 : Col2 = c2
        End Sub

        Private ReadOnly Property Cells As ExcelRange
            Get
                Return Sheet.Cells(Row1, Col1, Row2, Col2)
            End Get
        End Property

        ''' <summary>A cell of this range by 1-based row and column; setting it writes its value.</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                ' With only RowIndex, this takes column 1 of that row, while Excel counts across
                ' the range and then down. So Item(3) of A1:B2 is A2 in Excel but A3 here.
                Dim r = Row1 + CInt(RowIndex) - 1, c = Col1 + If(ColumnIndex Is Nothing, 1, CInt(ColumnIndex)) - 1
                Return New XlRange(Sheet, r, c, r, c)
            End Get
            Set(value As Object)
                WriteCell(Row1 + CInt(RowIndex) - 1, Col1 + If(ColumnIndex Is Nothing, 1, CInt(ColumnIndex)) - 1, value)
            End Set
        End Property

        ''' <summary>One cell gives its value; more cells give a 1-based two-dimensional array.</summary>
        Public Property Value As Object
            Get
                Return ReadValues(False)
            End Get
            Set(value As Object)
                WriteValues(value)
            End Set
        End Property

        ''' <summary>As Value, but dates come as numbers, as Excel keeps them.</summary>
        Public Property Value2 As Object
            Get
                Return ReadValues(True)
            End Get
            Set(value As Object)
                WriteValues(value)
            End Set
        End Property

        Public WriteOnly Property NumberFormat As Object
            Set(value As Object)
                If IsWholeColumns Then
                    For c = Col1 To Col2
                        Sheet.Column(c).Style.Numberformat.Format = CStr(value)
                    Next
                Else
                    Cells.Style.Numberformat.Format = CStr(value)
                End If
            End Set
        End Property

        Public ReadOnly Property EntireColumn As XlRange
            Get
                Return New XlRange(Sheet, 1, Col1, ExcelPackage.MaxRows, Col2)
            End Get
        End Property

        Public ReadOnly Property Font As XlFont
            Get
                Return New XlFont(Me)
            End Get
        End Property

        ''' <summary>Fits the widths of the range's columns to the cells that hold values.</summary>
        Public Sub AutoFit()
            Dim d = Sheet.Dimension
            If d Is Nothing Then Return
            Sheet.Cells(d.Start.Row, Col1, d.End.Row, Math.Min(Col2, d.End.Column)).AutoFitColumns()
        End Sub

        Public Sub Autofilter()
            Cells.AutoFilter = True
        End Sub

        Public Sub [Select]()
            Sheet.Select(Cells.Address)
        End Sub

        Private ReadOnly Property IsWholeColumns As Boolean
            Get
                Return Row1 = 1 AndAlso Row2 = ExcelPackage.MaxRows
            End Get
        End Property

        Private Function ReadValues(datesAsNumbers As Boolean) As Object
            Dim read = Function(r As Integer, c As Integer) As Object
                           Dim v = Sheet.Cells(r, c).Value
                           If datesAsNumbers AndAlso TypeOf v Is Date Then Return CDate(v).ToOADate
                           Return v
                       End Function
            If Row1 = Row2 AndAlso Col1 = Col2 Then Return read(Row1, Col1)
            Dim arr = Array.CreateInstance(GetType(Object), {Row2 - Row1 + 1, Col2 - Col1 + 1}, {1, 1})
            For r = Row1 To Row2
                For c = Col1 To Col2
                    arr.SetValue(read(r, c), r - Row1 + 1, c - Col1 + 1)
                Next
            Next
            Return arr
        End Function

        Private Sub WriteValues(value As Object)
            Dim arr = TryCast(value, Array)
            If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                Dim lr = arr.GetLowerBound(0), lc = arr.GetLowerBound(1)
                ' Cells beyond a smaller array keep their old values, where Excel fills them with
                ' #N/A.
                For r = 0 To Math.Min(arr.GetLength(0), Row2 - Row1 + 1) - 1
                    For c = 0 To Math.Min(arr.GetLength(1), Col2 - Col1 + 1) - 1
                        WriteCell(Row1 + r, Col1 + c, arr.GetValue(lr + r, lc + c))
                    Next
                Next
            Else
                ' A one-dimensional array lands whole in each cell, where Excel spreads it across
                ' a row.
                For r = Row1 To Row2
                    For c = Col1 To Col2
                        WriteCell(r, c, value)
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Writes a value as Excel takes it in: a leading apostrophe keeps the rest as text, other
        ''' text that reads as a number becomes that number.
        ''' </summary>
        Private Sub WriteCell(r As Integer, c As Integer, value As Object)
            Dim s = TryCast(value, String)
            Dim d As Double
            If s IsNot Nothing AndAlso s.StartsWith("'") Then
                value = s.Substring(1)
            ElseIf s IsNot Nothing AndAlso Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, d) Then
                value = d
            End If
            If value Is Nothing AndAlso Sheet.Cells(r, c).Value Is Nothing Then Return
            Sheet.Cells(r, c).Value = value
        End Sub

        Public Class XlFont

            Private ReadOnly m_Range As XlRange

            Friend Sub New(range As XlRange)
                m_Range = range
            End Sub

            Public WriteOnly Property Bold As Boolean
                Set(value As Boolean)
                    m_Range.Cells.Style.Font.Bold = value
                End Set
            End Property

        End Class

    End Class

End Namespace
