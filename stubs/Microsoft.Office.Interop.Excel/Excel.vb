' Stand-in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel).
' This is NOT Excel and does not start or talk to Excel. It keeps workbooks in memory and offers
' only the members this library calls (ModFiles.vb). Workbook.SaveAs writes a plain text form of
' its own, not .xls or .xlsx, whatever the file name or format asked for, and Workbooks.Open reads
' only that form back; files made by real Excel cannot be opened with it.
'
' The text form (UTF-8): a first line "#ExcelStandInWorkbook 1"; then for each sheet a line
' "S<TAB>name" followed by one line "R<TAB>cell<TAB>cell..." per sheet row, from row 1 to the last
' used row. In names and cells a backslash is written \\, a tab \t, a CR \r and a LF \n. An empty
' field is an empty cell. Values are saved in their string form and read back as strings.
'
' Differences from Excel worth knowing: values are never converted (a string "007" stays "007",
' as with the "@" text format); NumberFormat, AutoFit and Visible have no effect; asking a
' workbook's sheets for index Count+1 adds a new sheet instead of failing.

Option Strict On
Option Explicit On

Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlAddIn = 18
        xlExcel5 = 39
        xlExcel8 = 56
        xlWorkbookDefault = 51
    End Enum

    ''' <summary>The application: its open workbooks, and the cells and selection of the active sheet.</summary>
    Public Class ApplicationClass
        Public ReadOnly Property Workbooks As Workbooks
        Public Property Visible As Boolean

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        ''' <summary>ModFiles reads file formats through the application: ExcelApp.XlFileFormat.xlExcel8.</summary>
        Public ReadOnly Property XlFileFormat As Global.Microsoft.Office.Interop.Excel.XlFileFormat
            Get
                Return Global.Microsoft.Office.Interop.Excel.XlFileFormat.xlWorkbookDefault
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                If Workbooks.Active Is Nothing Then Throw New InvalidOperationException("No workbook is open.")
                Return Workbooks.Active.ActiveSheet
            End Get
        End Property

        ''' <summary>All cells of the active sheet.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return ActiveSheet.Cells
            End Get
        End Property

        ''' <summary>The selected range of the active sheet.</summary>
        Public ReadOnly Property Selection As Object
            Get
                Return ActiveSheet.Selection
            End Get
        End Property

        Public Sub Quit()
            Workbooks.Close()
        End Sub
    End Class

    ''' <summary>The open workbooks; the last one added or opened is the active one.</summary>
    Public Class Workbooks

        Private ReadOnly App As ApplicationClass
        Private ReadOnly Books As New List(Of Workbook)
        Private Made As Integer

        Friend Sub New(app As ApplicationClass)
            Me.App = app
        End Sub

        ''' <summary>By 1-based index.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Dim i = Convert.ToInt32(Index)
                If i < 1 OrElse i > Books.Count Then Throw New IndexOutOfRangeException("Workbook index " & i & " is out of range.")
                Return Books(i - 1)
            End Get
        End Property

        ''' <summary>A new workbook with three empty sheets.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Made += 1
            Dim book As New Workbook(Me, "Book" & Made)
            For i = 1 To 3
                book.Worksheets.AddSheet()
            Next
            Books.Add(book)
            Return book
        End Function

        ''' <summary>Opens a file written by Workbook.SaveAs of this stand-in. The other arguments are ignored.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing) As Workbook
            Dim full = Path.GetFullPath(Filename)
            Dim lines = File.ReadAllLines(full, Encoding.UTF8)
            If lines.Length = 0 OrElse lines(0) <> Workbook.Signature Then
                Throw New InvalidDataException(full & " was not saved by the Excel stand-in; real Excel files cannot be read here.")
            End If
            Dim book As New Workbook(Me, Path.GetFileName(full))
            Dim sheet As Worksheet = Nothing
            Dim row = 0
            For n = 1 To lines.Length - 1
                Dim line = lines(n)
                If line.StartsWith("S" & vbTab) Then
                    sheet = book.Worksheets.AddSheet()
                    sheet.Name = Workbook.Unescape(line.Substring(2))
                    row = 0
                ElseIf (line = "R" OrElse line.StartsWith("R" & vbTab)) AndAlso sheet IsNot Nothing Then
                    row += 1
                    If line.Length > 2 Then
                        Dim fields = line.Substring(2).Split(ControlChars.Tab)
                        For c = 0 To fields.Length - 1
                            sheet.SetValue(row, c + 1, Workbook.Unescape(fields(c)))
                        Next
                    End If
                ElseIf line <> "" Then
                    Throw New InvalidDataException("Bad line " & (n + 1) & " in " & full)
                End If
            Next
            Books.Add(book)
            Return book
        End Function

        ''' <summary>Closes every open workbook without saving.</summary>
        Public Sub Close()
            For Each b In Books.ToArray()
                b.Close()
            Next
        End Sub

        Friend ReadOnly Property Active As Workbook
            Get
                If Books.Count = 0 Then Return Nothing
                Return Books(Books.Count - 1)
            End Get
        End Property

        Friend Sub Remove(book As Workbook)
            Books.Remove(book)
        End Sub
    End Class

    Public Class Workbook
        Friend Const Signature As String = "#ExcelStandInWorkbook 1"

        Private ReadOnly Owner As Workbooks
        Friend ActiveSheetField As Worksheet

        Public ReadOnly Property Worksheets As Sheets
        Public Property Name As String

        Friend Sub New(owner As Workbooks, name As String)
            Me.Owner = owner
            Me.Name = name
            Worksheets = New Sheets(Me)
        End Sub

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                If ActiveSheetField Is Nothing AndAlso Worksheets.Count > 0 Then ActiveSheetField = Worksheets(1)
                Return ActiveSheetField
            End Get
        End Property

        ''' <summary>Writes the workbook in the stand-in's text form, replacing any file of that name. FileFormat is ignored.</summary>
        Public Sub SaveAs(Filename As String, Optional FileFormat As Object = Nothing)
            Dim full = Path.GetFullPath(Filename)
            Dim sb As New StringBuilder()
            sb.Append(Signature).Append(vbLf)
            For Each sheet As Worksheet In Worksheets
                sb.Append("S" & vbTab).Append(Escape(sheet.Name)).Append(vbLf)
                For Each cells In sheet.RowsForSave()
                    sb.Append("R")
                    For Each v In cells
                        sb.Append(vbTab)
                        If v IsNot Nothing Then sb.Append(Escape(v.ToString()))
                    Next
                    sb.Append(vbLf)
                Next
            Next
            File.WriteAllText(full, sb.ToString(), New UTF8Encoding(False))
            Name = Path.GetFileName(full)
        End Sub

        ''' <summary>Closes the workbook without saving it.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing)
            Owner.Remove(Me)
        End Sub

        Friend Shared Function Escape(s As String) As String
            Return s.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        Friend Shared Function Unescape(s As String) As String
            If s.IndexOf("\"c) < 0 Then Return s
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < s.Length
                Dim ch = s(i)
                If ch = "\"c AndAlso i + 1 < s.Length Then
                    i += 1
                    Select Case s(i)
                        Case "t"c : sb.Append(vbTab)
                        Case "r"c : sb.Append(vbCr)
                        Case "n"c : sb.Append(vbLf)
                        Case Else : sb.Append(s(i))
                    End Select
                Else
                    sb.Append(ch)
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>A workbook's sheets.</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly Book As Workbook
        Private ReadOnly List As New List(Of Worksheet)

        Friend Sub New(book As Workbook)
            Me.Book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>By 1-based index or by sheet name. Index Count+1 adds a new sheet at the end.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    For Each s In List
                        If String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return s
                    Next
                    Throw New ArgumentException("No sheet named " & CStr(Index) & " in " & Book.Name)
                End If
                Dim i = Convert.ToInt32(Index)
                If i = List.Count + 1 Then Return AddSheet()
                If i < 1 OrElse i > List.Count Then Throw New IndexOutOfRangeException("Sheet index " & i & " is out of range.")
                Return List(i - 1)
            End Get
        End Property

        Friend Function AddSheet() As Worksheet
            Dim n = List.Count + 1
            While Contains("Sheet" & n, Nothing)
                n += 1
            End While
            Dim sheet As New Worksheet() With {.Name = "Sheet" & n}
            sheet.Book = Book
            List.Add(sheet)
            Return sheet
        End Function

        Friend Function Contains(name As String, except As Worksheet) As Boolean
            For Each s In List
                If s IsNot except AndAlso String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Public Const MaxRows As Integer = 1048576
        Public Const MaxColumns As Integer = 16384

        Friend Book As Workbook
        Private SheetName As String = "Sheet1"
        Private Selected As Range
        ' Non-empty cells, keyed by (row - 1) * MaxColumns + (column - 1).
        Private ReadOnly Data As New Dictionary(Of Long, Object)

        Public Sub New()
        End Sub

        ''' <summary>As in Excel: 1 to 31 characters, none of : \ / ? * [ ], unique within the workbook.</summary>
        Public Property Name As String
            Get
                Return SheetName
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) OrElse value.Length > 31 OrElse value.IndexOfAny(":\/?*[]".ToCharArray()) >= 0 Then
                    Throw New ArgumentException("Invalid sheet name: '" & value & "'")
                End If
                If Book IsNot Nothing AndAlso Book.Worksheets.Contains(value, Me) Then
                    Throw New ArgumentException("A sheet named '" & value & "' already exists.")
                End If
                SheetName = value
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeKind.Cells)
            End Get
        End Property

        ''' <summary>All rows of the sheet; Count is the full grid height, as in Excel.</summary>
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeKind.Rows)
            End Get
        End Property

        ''' <summary>All columns of the sheet; Count is the full grid width, as in Excel.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>An A1-style address such as "B2" or "A1:C3", or two corner addresses.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = CStr(Cell1)
                Dim b = If(Cell2 Is Nothing, a, CStr(Cell2))
                If a.Contains(":") Then
                    b = a.Substring(a.IndexOf(":"c) + 1)
                    a = a.Substring(0, a.IndexOf(":"c))
                End If
                Dim r1, c1, r2, c2 As Integer
                ParseAddress(a, r1, c1)
                ParseAddress(b, r2, c2)
                Return New Range(Me, Math.Min(r1, r2), Math.Min(c1, c2), Math.Abs(r2 - r1) + 1, Math.Abs(c2 - c1) + 1, RangeKind.Cells)
            End Get
        End Property

        Friend ReadOnly Property Selection As Range
            Get
                If Selected Is Nothing Then Selected = New Range(Me, 1, 1, 1, 1, RangeKind.Cells)
                Return Selected
            End Get
        End Property

        Friend Sub SelectRange(r As Range)
            Selected = r
            If Book IsNot Nothing Then Book.ActiveSheetField = Me
        End Sub

        ''' <summary>
        ''' Pastes the Windows Forms clipboard text at the selected cell (or at Destination): columns
        ''' split at tabs, rows at line breaks. Needs an STA thread, as the clipboard does.
        ''' </summary>
        Public Sub Paste(Optional Destination As Object = Nothing, Optional Link As Object = Nothing)
            Dim text = System.Windows.Forms.Clipboard.GetText()
            If String.IsNullOrEmpty(text) Then Throw New InvalidOperationException("The clipboard holds no text to paste.")
            Dim start = If(TypeOf Destination Is Range, DirectCast(Destination, Range), Selection)
            Dim lines = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
            Dim n = lines.Length
            If n > 1 AndAlso lines(n - 1) = "" Then n -= 1
            Dim widest = 1
            For r = 0 To n - 1
                Dim fields = lines(r).Split(ControlChars.Tab)
                widest = Math.Max(widest, fields.Length)
                For c = 0 To fields.Length - 1
                    SetValue(start.Row + r, start.Column + c, fields(c))
                Next
            Next
            SelectRange(New Range(Me, start.Row, start.Column, n, widest, RangeKind.Cells))
        End Sub

        Friend Function GetValue(row As Integer, col As Integer) As Object
            Dim v As Object = Nothing
            Data.TryGetValue(Key(row, col), v)
            Return v
        End Function

        ''' <summary>Nothing, DBNull and "" leave the cell empty, as in Excel.</summary>
        Friend Sub SetValue(row As Integer, col As Integer, value As Object)
            If row < 1 OrElse row > MaxRows OrElse col < 1 OrElse col > MaxColumns Then
                Throw New ArgumentOutOfRangeException("Cell (" & row & ", " & col & ") is outside the sheet.")
            End If
            If TypeOf value Is Range Then value = DirectCast(value, Range).Value
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                Data.Remove(Key(row, col))
            Else
                Data(Key(row, col)) = value
            End If
        End Sub

        Friend Sub ClearArea(row As Integer, col As Integer, rows As Integer, cols As Integer)
            For Each k In New List(Of Long)(Data.Keys)
                Dim r = CInt(k \ MaxColumns) + 1, c = CInt(k Mod MaxColumns) + 1
                If r >= row AndAlso r < row + rows AndAlso c >= col AndAlso c < col + cols Then Data.Remove(k)
            Next
        End Sub

        ''' <summary>Rows 1 to the last used row, each up to its last used cell.</summary>
        Friend Function RowsForSave() As List(Of Object())
            Dim widths As New Dictionary(Of Integer, Integer)
            Dim last = 0
            For Each k In Data.Keys
                Dim r = CInt(k \ MaxColumns) + 1, c = CInt(k Mod MaxColumns) + 1
                Dim w = 0
                widths.TryGetValue(r, w)
                widths(r) = Math.Max(w, c)
                last = Math.Max(last, r)
            Next
            Dim result As New List(Of Object())
            For r = 1 To last
                Dim w = 0
                widths.TryGetValue(r, w)
                Dim cells(w - 1) As Object
                For c = 1 To w
                    cells(c - 1) = GetValue(r, c)
                Next
                result.Add(cells)
            Next
            Return result
        End Function

        Private Shared Function Key(row As Integer, col As Integer) As Long
            Return CLng(row - 1) * MaxColumns + (col - 1)
        End Function

        Private Shared Sub ParseAddress(address As String, ByRef row As Integer, ByRef col As Integer)
            Dim s = address.Replace("$", "").Trim().ToUpperInvariant()
            Dim i = 0
            col = 0
            While i < s.Length AndAlso s(i) >= "A"c AndAlso s(i) <= "Z"c
                col = col * 26 + (AscW(s(i)) - AscW("A"c) + 1)
                i += 1
            End While
            If col = 0 OrElse i = s.Length OrElse Not Integer.TryParse(s.Substring(i), row) OrElse row < 1 Then
                Throw New ArgumentException("Bad cell address: " & address)
            End If
        End Sub
    End Class

    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    ''' <summary>A rectangle of cells on a sheet.</summary>
    Public Class Range
        Private ReadOnly Sheet As Worksheet
        Private ReadOnly Kind As RangeKind
        Private ReadOnly Height, Width As Integer

        ''' <summary>Kept, but has no effect: values are never converted.</summary>
        Public Property NumberFormat As Object

        Friend Sub New(sheet As Worksheet, row As Integer, col As Integer, rows As Integer, cols As Integer, kind As RangeKind)
            Me.Sheet = sheet
            Me.Row = row
            Me.Column = col
            Height = rows
            Width = cols
            Me.Kind = kind
        End Sub

        ''' <summary>First row of the range (1-based).</summary>
        Public ReadOnly Property Row As Integer
        ''' <summary>First column of the range (1-based).</summary>
        Public ReadOnly Property Column As Integer

        ''' <summary>
        ''' The cell at (RowIndex, ColumnIndex) counted from the range's top-left cell. Setting it sets
        ''' that cell's value, so Cells(r, c) = value works. With one index: the n-th row of Rows, the
        ''' n-th column of Columns, or the n-th cell (row by row) otherwise.
        ''' </summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return CellAt(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                CellAt(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Private Function CellAt(RowIndex As Object, ColumnIndex As Object) As Range
            Dim i = Convert.ToInt32(RowIndex)
            If ColumnIndex IsNot Nothing Then
                Return New Range(Sheet, Row + i - 1, Column + Convert.ToInt32(ColumnIndex) - 1, 1, 1, RangeKind.Cells)
            End If
            Select Case Kind
                Case RangeKind.Rows : Return New Range(Sheet, Row + i - 1, Column, 1, Width, RangeKind.Rows)
                Case RangeKind.Columns : Return New Range(Sheet, Row, Column + i - 1, Height, 1, RangeKind.Columns)
                Case Else : Return New Range(Sheet, Row + (i - 1) \ Width, Column + (i - 1) Mod Width, 1, 1, RangeKind.Cells)
            End Select
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Row, Column, Height, Width, RangeKind.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Row, Column, Height, Width, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Row, Column, Height, Width, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>Rows for Rows, columns for Columns, cells otherwise (overflows for a whole sheet, as in Excel).</summary>
        Public ReadOnly Property Count As Integer
            Get
                Select Case Kind
                    Case RangeKind.Rows : Return Height
                    Case RangeKind.Columns : Return Width
                    Case Else : Return CInt(CLng(Height) * Width)
                End Select
            End Get
        End Property

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Dim h = If(RowSize Is Nothing, Height, Convert.ToInt32(RowSize))
            Dim w = If(ColumnSize Is Nothing, Width, Convert.ToInt32(ColumnSize))
            Return New Range(Sheet, Row, Column, h, w, RangeKind.Cells)
        End Function

        ''' <summary>
        ''' One cell: its value (Nothing when empty). Several cells: a 1-based 2-D array. Setting a 2-D
        ''' array spreads it from the top-left cell (cells beyond the array get "#N/A"); any other
        ''' value goes into every cell.
        ''' </summary>
        Public Property Value As Object
            Get
                If Height = 1 AndAlso Width = 1 Then Return Sheet.GetValue(Row, Column)
                Dim arr = Array.CreateInstance(GetType(Object), New Integer() {Height, Width}, New Integer() {1, 1})
                For r = 1 To Height
                    For c = 1 To Width
                        arr.SetValue(Sheet.GetValue(Row + r - 1, Column + c - 1), r, c)
                    Next
                Next
                Return arr
            End Get
            Set(value As Object)
                Dim arr = TryCast(value, Array)
                If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                    Dim lo0 = arr.GetLowerBound(0), lo1 = arr.GetLowerBound(1)
                    For r = 0 To Height - 1
                        For c = 0 To Width - 1
                            If r < arr.GetLength(0) AndAlso c < arr.GetLength(1) Then
                                Sheet.SetValue(Row + r, Column + c, arr.GetValue(lo0 + r, lo1 + c))
                            Else
                                Sheet.SetValue(Row + r, Column + c, "#N/A")
                            End If
                        Next
                    Next
                ElseIf value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                    Sheet.ClearArea(Row, Column, Height, Width)
                Else
                    For r = 0 To Height - 1
                        For c = 0 To Width - 1
                            Sheet.SetValue(Row + r, Column + c, value)
                        Next
                    Next
                End If
            End Set
        End Property

        ''' <summary>Makes this range the sheet's selection (and the sheet the active one).</summary>
        Public Function [Select]() As Object
            Sheet.SelectRange(Me)
            Return True
        End Function

        ''' <summary>No effect.</summary>
        Public Function AutoFit() As Object
            Return True
        End Function
    End Class

End Namespace
