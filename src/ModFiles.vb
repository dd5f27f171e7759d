''' <summary>
''' Moves tabular data between DataTable, DataView and DataSet objects and outside storage: several
''' tab- or marker-delimited text layouts, CSV, JSON strings, and Excel workbooks written or read
''' through OLE DB providers or Excel interop. The text writers and readers come in pairs that must
''' agree on layout and escapes. The pairs are ConvertDataTableToString with ConvertTextToDataTable,
''' the _New, _Old and _WithoutTab writers with their matching readers, and
''' ConvertDataTableToSimpleString with ConvertStringToDataTableWithoutTypes; each of these writers
''' marks a CRLF inside a cell as "$$". SaveUnicodeTextFile and OpenUnicodeTextFile handle the disk
''' side of those pairs. The markers sTab, sNewLine and SepTableName are shared by the one-line text
''' layout, and RowsCopied reports progress from ExportDatatableToExcelNew.
''' </summary>
Public Module ModFiles
    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"

    ''' <summary>
    ''' The one-line text layout uses these markers in place of tab and CRLF, so cell text must not
    ''' already contain "~~" or "&gt;&gt;", or it is split there when read back.
    ''' </summary>
    Const sTab = "~~"
    Const sNewLine = ">>"
    ''' <summary>
    ''' Separates the table name from the body in ConvertDataTableToString_WithoutTab output; the
    ''' reader takes a name only when splitting on it yields exactly two parts.
    ''' </summary>
    Const SepTableName = "<<Table Name>>"
    Public Const Tp_Images = "Images"
    Public Const Tp_Sounds = "Sounds"
    Public Const Tp_Vidoes = "Vidoes"

    ''' <summary>
    ''' Raised by ExportDatatableToExcelNew once per data row, with the zero-based row index, before
    ''' that row is added to the paste text. The Integer index is narrowed to Short, so a table with
    ''' more than 32767 rows overflows there and the export returns False.
    ''' </summary>
    Public Event RowsCopied(RowIndex As Short)

    Private ArrOfDoubleNull() As String = {""}

    ''' <summary>
    ''' Serialises every table as a name mapped to an array of rows, each row being its ItemArray in
    ''' column order; column names are not written. A table "T" with rows (1,"a") and (2,"b")
    ''' becomes {"T":[[1,"a"],[2,"b"]]}.
    ''' </summary>
    Public Function DataSetToJSON(ByVal ds As DataSet) As String
        Dim mDictionary As New Dictionary(Of String, Object)
        Dim Tbl As DataTable
        For Each Tbl In ds.Tables
            ' With zero rows the upper bound is -1, which VB turns into an empty array, so that
            ' table serialises as [].
            Dim mArrayInfos(Tbl.Rows.Count - 1) As Object
            For I As Integer = 0 To Tbl.Rows.Count - 1
                mArrayInfos(I) = Tbl.Rows(I).ItemArray
            Next

            mDictionary.Add(Tbl.TableName, mArrayInfos)
        Next
        Dim Ser As New System.Web.Script.Serialization.JavaScriptSerializer

        Return Ser.Serialize(mDictionary)

    End Function

    ''' <summary>
    ''' Same layout as DataSetToJSON but for one table: {"TableName":[[row 0 values],[row 1
    ''' values],...]}.
    ''' </summary>
    Public Function DataTableToJSON(ByVal dt As DataTable) As String
        Dim mDictionary As New Dictionary(Of String, Object)

        Dim mArrayInfos(dt.Rows.Count - 1) As Object
        For I As Integer = 0 To dt.Rows.Count - 1
            mArrayInfos(I) = dt.Rows(I).ItemArray
        Next

        mDictionary.Add(dt.TableName, mArrayInfos)
        Dim Ser As New System.Web.Script.Serialization.JavaScriptSerializer

        Return Ser.Serialize(mDictionary)

    End Function

    ''' <summary>
    ''' Reports an image's pixel size through ImageSize and returns True when both sides are at most
    ''' 4000 pixels: 4000×3000 gives True and 4001×10 gives False. DelayCreation postpones decoding,
    ''' so only the frame's size information is needed. Any exception, such as a missing or
    ''' non-image file, returns True, with ImageSize holding whatever had been written before the
    ''' failure.
    ''' </summary>
    Public Function CheckFileDim(filename As String, ByRef ImageSize As Drawing.Size) As Boolean
        Try

            Dim f As New System.IO.FileInfo(filename)

            Dim info As System.Windows.Media.Imaging.BitmapFrame = System.Windows.Media.Imaging.BitmapFrame.Create(New Uri(filename), System.Windows.Media.Imaging.BitmapCreateOptions.DelayCreation, System.Windows.Media.Imaging.BitmapCacheOption.None)
            ImageSize.Width = info.PixelWidth
            ImageSize.Height = info.PixelHeight

            Return (ImageSize.Width <= 4000) And (ImageSize.Height <= 4000)
        Catch ex As Exception
            Return True
        End Try
    End Function
    Public Function CheckFileDim(FI As System.IO.FileInfo, ByRef ImageSize As Drawing.Size) As Boolean
        Try
            Dim f1 As String = "file:///" + FI.FullName.Replace(" ", "%20")
            f1 = f1.Replace("\", "/")

            Dim info As System.Windows.Media.Imaging.BitmapFrame = System.Windows.Media.Imaging.BitmapFrame.Create(New Uri(f1), System.Windows.Media.Imaging.BitmapCreateOptions.DelayCreation, System.Windows.Media.Imaging.BitmapCacheOption.None)
            ImageSize.Width = info.PixelWidth
            ImageSize.Height = info.PixelHeight

            Return (ImageSize.Width <= 4000) And (ImageSize.Height <= 4000)
        Catch ex As Exception
            ex = ex
            Return True
        End Try
    End Function

    ''' <summary>
    ''' "hh" is the 12-hour clock and no AM/PM part is written, so 01:05 and 13:05 give the same
    ''' text; the month abbreviation follows the current culture.
    ''' </summary>
    Public Function ConvertDateToString(MyDate As Date) As String
        Return Format(MyDate, "MMM-dd-yyyy hh:mm:ss")
    End Function

    ''' <summary>
    ''' Produces tab-separated text with a header line of the underlying table's column names, then
    ''' one CRLF-prefixed line per DataView row. The view's filter and sort therefore decide which
    ''' rows appear and in what order. No trailing newline is added.
    ''' </summary>
    Public Function ConvertDataViewToString(DV As DataView) As String
        Dim Str As String = ""
        Dim StrLine As String = ""
        Dim StrHead As String = ""
        Dim indCol, indRow As Short

        For indCol = 0 To DV.Table.Columns.Count - 1
            StrHead &= DV.Table.Columns(indCol).ColumnName
            If indCol < DV.Table.Columns.Count - 1 Then
                StrHead &= Chr(9)
            End If
        Next
        Str = StrHead
        ' indRow is a Short, so a view with more than 32767 rows overflows the counter.
        For indRow = 0 To DV.Count - 1
            StrLine = ""
            Str &= vbCrLf
            For indCol = 0 To DV.Table.Columns.Count - 1
                Dim s As String
                ' Non-null Date cells go through ConvertDateToString; DBNull dates fall to the
                ' Else branch and become empty text.
                If DV.Table.Columns(indCol).DataType Is GetType(Date) And Not IsDBNull(DV(indRow)(indCol)) Then
                    s = ConvertDateToString(DV(indRow)(indCol))
                Else
                    s = DV(indRow)(indCol).ToString
                    ' Replacing CRLF and tab keeps every row on one line with its cells under the
                    ' right header. Only the CRLF pair is replaced; a lone CR or LF is kept.
                    s = s.Replace(vbCrLf, "<CR>")
                    s = s.Replace(vbTab, "<Tab>")
                End If
                StrLine &= s
                If indCol < DV.Table.Columns.Count - 1 Then
                    StrLine &= Chr(9)
                End If
            Next
            Str &= StrLine
        Next

        Return Str

    End Function
    ''' <summary>
    ''' Any failure, such as a bad address or a network error, returns "", which the caller cannot
    ''' tell apart from an empty response body.
    ''' </summary>
    Friend Function Get_String_From_Url(URL_address As String) As String
        Try
            Using client As New System.Net.WebClient
                Return client.DownloadString(URL_address)
            End Using

        Catch ex As Exception
            ex = ex
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the TABLE_NAME of the first row in the OLE DB table schema, or "" when the file is
    ''' missing, has no tables, or cannot be opened. The Jet 4.0 provider is used unless the name
    ''' contains ".xlsx" anywhere (case-insensitive), in which case ACE 12.0 is used. HDR=YES tells
    ''' the provider the first sheet row holds column names.
    ''' </summary>
    Function GetTablesNamesFromExcelFile(Filename As String) As String
        If FileExist(Filename) = False Then Return ""
        Dim ConStr As String

        Try
            ConStr = ""
            Select Case Filename.ToLower.Contains(".xlsx")
                Case False
                    ConStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties=""Excel 8.0;HDR=YES\"""

                Case True
                    ConStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0 Xml; CharacterSet=UNICODE ;HDR=YES\"""
            End Select
            ConStr = String.Format(ConStr, Filename)

            Using Conn1 As New OleDb.OleDbConnection(ConStr)
                Conn1.Open()

                ' The restriction array limits the schema to TABLE_TYPE "TABLE"; when nothing
                ' matches, dt.Rows(0) throws and the Catch returns "".
                Dim dt As DataTable = Conn1.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                Dim TN As String = dt.Rows(0)("TABLE_NAME")
                Conn1.Close()

                Return TN
            End Using
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Writes the DataView into a fresh workbook. Any existing file is deleted, a table named after
    ''' the DataTable (with "$" removed) is created with every column as TEXT, and each view row is
    ''' inserted with a parameterised INSERT. Values are passed as their ToString text, so DBNull
    ''' becomes "" and numbers become text. IndexCol must name an existing column, or reading its
    ''' ColumnName throws and the call returns False. Any failure closes the connection and returns
    ''' False, and rows already inserted stay in the file.
    ''' </summary>
    Public Function SaveNewExcelFileOle(Filename As String, dv As DataView, IndexCol As String) As Boolean

        Dim StrHeads As String = ""
        Dim StrLine As String = ""
        Dim Conn As New OleDb.OleDbConnection
        Try
            Dim ConStr As String = ""
            ' Deleting first means the CREATE TABLE below does not meet an earlier sheet of the
            ' same name in that file.
            If My.Computer.FileSystem.FileExists(Filename) = True Then
                My.Computer.FileSystem.DeleteFile(Filename)
            End If


            Select Case Filename.ToLower.Contains(".xlsx")
                Case False
                    ConStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties=""Excel 8.0;CharacterSet=UNICODE;HDR=YES\"""

                Case True
                    ConStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0 Xml;CharacterSet=UNICODE;HDR=YES\"""

            End Select
            ConStr = String.Format(ConStr, Filename)


            Conn = New OleDb.OleDbConnection(ConStr)
            Conn.Open()

            '-----
            StrHeads = ""

            For indCol As Short = 0 To dv.Table.Columns.Count - 1
                StrHeads &= dv.Table.Columns(indCol).ColumnName.Trim & " TEXT"
                If indCol < dv.Table.Columns.Count - 1 Then
                    StrHeads &= ", "
                End If
            Next
            ' For columns "Id" and "Name" in table "Sheet1$" this gives: create table [Sheet1] (Id
            ' TEXT, Name TEXT);
            StrLine = String.Format("create table [{0}] ({1});", dv.Table.TableName.Replace("$", ""), StrHeads)
            Dim Cmd1 As New OleDb.OleDbCommand(StrLine, Conn)
            Cmd1.ExecuteNonQuery()
            '---- 


            Dim StrIns As String = ""
            Dim StrValues As String = ""
            Dim StrWhere As String = ""
            Dim StrIndex As String = ""
            ' Rows are read through the view, so the sheet follows the DataView's sort and filter,
            ' not the table's row order.
            For ind1 As Integer = 0 To dv.Count - 1
                StrIns = ""
                StrValues = ""
                StrWhere = ""
                StrIndex = ""
                Dim Values As New List(Of String)

                For Col1 As Short = 0 To dv.Table.Columns.Count - 1
                    StrIns &= dv.Table.Columns(Col1).ColumnName.Trim
                    ' OLE DB matches "?" placeholders by position, so Values is filled in the same
                    ' column order as the column list and the placeholders.
                    StrValues &= "?"
                    Values.Add(dv(ind1)(Col1).ToString)
                    StrWhere &= dv.Table.Columns(Col1).ColumnName.Trim & "='" & dv(ind1)(Col1).ToString & "'"
                    If Col1 < dv.Table.Columns.Count - 1 Then
                        StrIns &= ", "
                        StrValues &= ", "
                        StrWhere &= ", "
                    End If
                Next
                ' IndexCol is looked up here, so a name that is not a column fails at this point.
                StrIndex = dv.Table.Columns(IndexCol).ColumnName.Trim & "='" & dv(ind1)(IndexCol).ToString & "'"

                StrLine = String.Format("insert into [{0}]({1}) values ({2})", dv.Table.TableName, StrIns, StrValues)
                Cmd1 = New OleDb.OleDbCommand(StrLine, Conn)
                For Each Value As String In Values
                    ' Each value is bound as a string parameter, so every cell lands in the sheet
                    ' as text whatever the source column type.
                    Cmd1.Parameters.AddWithValue("?", Value)
                Next
                Cmd1.ExecuteNonQuery()
            Next


            Conn.Close()

            Return True
        Catch ex As Exception
            ex = ex
            ' Close has its own Try so that an error while closing cannot leave the Catch; the
            ' result is still False.
            Try

                Conn.Close()
            Catch ex1 As Exception
                ex1 = ex1
            End Try
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds a table to the workbook at Filename without deleting the file first. A table named
    ''' Dt.TableName is created with char(255) columns, and every row of Dt is inserted with string
    ''' parameters. Any error returns False, and rows inserted before the error stay written.
    ''' </summary>
    Public Function SaveExistExcelFileOle(Filename As String, Dt As DataTable) As Boolean

        Dim StrHeads As String = ""
        Dim StrLine As String = ""
        Dim Conn As New OleDb.OleDbConnection
        Try
            Dim ConStr As String = ""

            Select Case Filename.ToLower.Contains(".xlsx")
                Case False
                    ConStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties=""Excel 8.0;HDR=YES\"""

                Case True
                    ConStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0 Xml;HDR=YES\"""

            End Select
            ConStr = String.Format(ConStr, Filename)


            Conn = New OleDb.OleDbConnection(ConStr)
            Conn.Open()

            '-----
            StrHeads = ""

            ' Every column is declared char(255), whatever its DataType.
            For indCol As Short = 0 To Dt.Columns.Count - 1
                StrHeads &= Dt.Columns(indCol).ColumnName.Trim & " char(255)"
                If indCol < Dt.Columns.Count - 1 Then
                    StrHeads &= ", "
                End If
            Next
            StrLine = String.Format("create table {0} ({1});", Dt.TableName, StrHeads)
            Dim Cmd1 As New OleDb.OleDbCommand(StrLine, Conn)
            Cmd1.ExecuteNonQuery()
            '---- 


            Dim StrIns As String = ""
            Dim StrValues As String = ""
            Dim StrWhere As String = ""
            For ind1 As Integer = 0 To Dt.Rows.Count - 1
                Dim R As DataRow = Dt.Rows(ind1)
                StrIns = ""
                StrValues = ""
                StrWhere = ""
                Dim Values As New List(Of String)

                For Col1 As Short = 0 To Dt.Columns.Count - 1
                    StrIns &= Dt.Columns(Col1).ColumnName.Trim
                    StrValues &= "?"
                    ' R(Col1) reads the current row version; on a row in the Deleted state it
                    ' throws, and the Catch returns False.
                    Values.Add(R(Col1).ToString)
                    StrWhere &= Dt.Columns(Col1).ColumnName.Trim & "='" & R(Col1).ToString & "'"
                    If Col1 < Dt.Columns.Count - 1 Then
                        StrIns &= ", "
                        StrValues &= ", "
                        StrWhere &= ", "
                    End If
                Next

                ' For table "Data" with columns A and B this gives: insert into [Data](A, B)
                ' values (?, ?).
                StrLine = String.Format("insert into [{0}]({1}) values ({2})", Dt.TableName, StrIns, StrValues)
                Cmd1 = New OleDb.OleDbCommand(StrLine, Conn)
                For Each Value As String In Values
                    Cmd1.Parameters.AddWithValue("?", Value)
                Next
                Cmd1.ExecuteNonQuery()
            Next


            Conn.Close()

            Return True
        Catch ex As Exception
            ex = ex
            Conn.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads a whole sheet into a new DataTable through an OleDbDataAdapter, with HDR=YES so the
    ''' first sheet row supplies column names. Returns Nothing when the file does not exist; other
    ''' failures, such as an unknown sheet name, are not caught and reach the caller. The returned
    ''' table's TableName keeps the "$" suffix.
    ''' </summary>
    Public Function OpenExcelFileOle(Filename As String, TableName As String) As DataTable
        If FileExist(Filename) = False Then Return Nothing

        Dim ConStr As String = ""

        Select Case Filename.ToLower.Contains(".xlsx")
            Case False
                ConStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties=""Excel 8.0;HDR=YES"""

            Case True
                ConStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0 Xml; CharacterSet=UNICODE ;HDR=YES\"""
        End Select
        ConStr = String.Format(ConStr, Filename)


        Dim Conn As New OleDb.OleDbConnection(ConStr)


        ' A plain sheet name "Sheet1" becomes "Sheet1$"; a name that already contains "$" anywhere
        ' is used as given.
        If TableName.Contains("$") = False Then TableName &= "$"
        Dim DA = New OleDb.OleDbDataAdapter("Select * from [" & TableName & "]", Conn)
        Dim DT As New DataTable
        ' Fill opens and closes the connection itself, so no explicit Open or Close is needed
        ' here.
        DA.Fill(DT)
        DT.TableName = TableName
        Return DT

    End Function
    ''' <summary>
    ''' Shows the save dialog rooted at InitialDirectory with one filter built from the extension in
    ''' Filter, so "xlsx" gives "xlsx Files (*.xlsx)|*.xlsx". The chosen path is returned only when
    ''' it contains InitialDirectory. Otherwise the user hears a beep, sees a critical message
    ''' naming DirName, and gets "". Cancelling also returns "".
    ''' </summary>
    Public Function GetFilenameForSaveAs(FileName As String, Filter As String, InitialDirectory As String, SaveFileDialog1 As SaveFileDialog, DirName As String) As String
        With SaveFileDialog1
            .InitialDirectory = InitialDirectory
            .Filter = Filter & " Files (*." & Filter & ")|*." & Filter
            If .ShowDialog = DialogResult.OK Then
                ' This is a case-sensitive substring test: a path passes whenever the
                ' InitialDirectory text appears anywhere in it, and a difference only in letter
                ' case makes it fail.
                If .FileName.Contains(.InitialDirectory) = False Then
                    Beep()
                    MsgBox("אתה מחוייב לשמור בספריה" & Chr(13) & Chr(10) & "Main Path \ " & DirName, MsgBoxStyle.Critical)
                    Return ""
                Else
                    Return .FileName
                End If
            Else
                Return ""

            End If

        End With

    End Function
    ''' <summary>
    ''' Lets the user pick a file, starting in FileName's folder with FileName pre-selected, then
    ''' copies the pick into that folder through CopyFileToSelectDir. A pick outside the folder
    ''' (same substring test as GetFilenameForSaveAs) first shows Msg with Yes/No/Cancel, and any
    ''' answer but Yes returns "". On success only the file name is returned, without its folder;
    ''' Cancel returns "". FileName must be a valid path, because FileInfo is built from it before
    ''' the dialog opens.
    ''' </summary>
    Public Function SelectFileName(FileName As String, Filter As String, InitialDirectory As String, OpenFileDialog1 As OpenFileDialog, Msg As String) As String
        Dim FI As New System.IO.FileInfo(FileName)

        With OpenFileDialog1
            .InitialDirectory = FI.DirectoryName
            .FileName = FI.Name
            .Filter = Filter & " Files (*." & Filter & ")|*." & Filter
            ' Replaces the short name set just above with the full path as the dialog's initial
            ' selection.
            .FileName = FileName
            If .ShowDialog = DialogResult.OK Then
                If .FileName.Contains(.InitialDirectory) = False Then
                    If MsgBox(Msg, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.MsgBoxRtlReading) <> vbYes Then Return ""
                End If
                ' The copy goes into InitialDirectory, the folder that was set before the dialog
                ' opened.
                CopyFileToSelectDir(.FileName, .InitialDirectory)
                FI = New System.IO.FileInfo(.FileName)
                Return FI.Name
            Else
                Return ""

            End If

        End With

    End Function
    ''' <summary>
    ''' Starts Excel through interop and writes each DataSet table to its own worksheet named after
    ''' the table. Row 1 holds the headers, data starts on row 2, and every value is written as
    ''' text. The workbook is saved in the Excel 5 format and Excel is quit. Table k goes to
    ''' worksheet k+1, which must already exist in the new workbook. Nothing here catches
    ''' exceptions, so any failure reaches the caller.
    ''' </summary>
    Public Function ExportDatasetToExcel(filename As String, DS1 As DataSet) As Boolean
        Dim ExcelApp As New Microsoft.Office.Interop.Excel.ApplicationClass
        Dim NewBook As Microsoft.Office.Interop.Excel.Workbook = ExcelApp.Workbooks.Add
        Dim ExcelSheet As Microsoft.Office.Interop.Excel.Worksheet


        Dim Tbl As DataTable

        Dim iCount = NewBook.Worksheets.Count
        For indexT As Int16 = 0 To DS1.Tables.Count - 1

            ' Excel collections start at 1, hence 1 + indexT.
            ExcelSheet = NewBook.Worksheets(1 + indexT)
            ExcelSheet.Name = DS1.Tables(indexT).TableName

            Tbl = DS1.Tables(indexT)
            Dim r As Integer, Value1 As String
            For c = 0 To Tbl.Columns.Count - 1
                With ExcelSheet
                    Value1 = Tbl.Columns(c).ColumnName
                    .Cells(1, c + 1).Value = Value1
                End With
            Next c

            For r = 0 To Tbl.Rows.Count - 1
                For c = 0 To Tbl.Columns.Count - 1
                    With ExcelSheet
                        Value1 = Tbl.Rows(r)(c).ToString
                        ' Row 1 holds the headers, so data row r goes to sheet row r + 2, and
                        ' column c goes to sheet column c + 1.
                        .Cells(2 + r, c + 1).Value = Value1
                    End With
                Next c

            Next r

        Next

        ' The file format comes from xlExcel5, not from the extension in filename.
        NewBook.SaveAs(filename, Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel5)

        ExcelSheet = Nothing
        NewBook = Nothing
        ExcelApp.Quit()
        ExcelApp = Nothing

        Return True

    End Function
    ''' <summary>
    ''' Writes the table cell by cell into the new workbook's active sheet through ExcelApp.Cells,
    ''' with header names in row 1 and data rows below. Cell values are passed as objects, not
    ''' converted to text. The file is deleted before saving in the Excel 8 format, and then the
    ''' workbooks are closed. Errors are shown in a message box and return False.
    ''' </summary>
    Public Function ExportDatatableToExcel(filename As String, dt1 As DataTable) As Boolean
        Dim ExcelApp As New Microsoft.Office.Interop.Excel.ApplicationClass
        Dim ExcelSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim NewBook As Microsoft.Office.Interop.Excel.Workbook
        Try
            NewBook = ExcelApp.Workbooks.Add
            ExcelSheet = NewBook.ActiveSheet

            Dim oTable As DataTable = dt1
            Dim oColumn As DataColumn
            Dim oRow As DataRow
            Dim iColCount As Integer = 0
            Dim iRowCount As Integer = 0

            ' Place Data Column Name in Cells 
            iColCount = 0
            iRowCount = 0

            For Each oColumn In oTable.Columns
                iColCount += 1
                ' ExcelApp.Cells addresses the active sheet, which is ExcelSheet here because
                ' nothing else is activated.
                ExcelApp.Cells(1, iColCount) = oColumn.ColumnName
            Next

            For Each oRow In oTable.Rows
                iRowCount += 1
                ' Write data in Cells.....
                iColCount = 0
                For Each oColumn In oTable.Columns
                    iColCount += 1
                    ' Sheet row iRowCount + 1 keeps data below the header row; the value is looked
                    ' up by column name.
                    ExcelApp.Cells(iRowCount + 1, iColCount) = oRow(oColumn.ColumnName)
                Next
            Next

            ExcelSheet.Columns.AutoFit()
            Try
                ' The probe opens the path for writing and closes it again. Its outcome is
                ' discarded, and the delete and save below run either way. OpenWrite creates the
                ' file when it is missing.
                Dim TestStream As System.IO.FileStream = System.IO.File.OpenWrite(filename)
                TestStream.Close()
            Catch ex As Exception

            End Try
            ' Deleting the file first means SaveAs finds no existing file at that path.
            If System.IO.File.Exists(filename) Then System.IO.File.Delete(filename)

            NewBook.SaveAs(filename, ExcelApp.XlFileFormat.xlExcel8)
            NewBook.Close()
            ExcelApp.Workbooks.Close()
            Return True
        Catch e As Exception
            MsgBox(e.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pastes the whole table in one operation. It builds tab-separated text with a header line and
    ''' CRLF between rows, sets every cell's number format to text, puts the text on the clipboard,
    ''' pastes it at A1, then autofits, names the sheet after the table and saves. RowsCopied fires
    ''' for each row while the text is built. With ShowExcelSheet the saved file is opened and Excel
    ''' is made visible; otherwise the workbooks are closed. Any error shows its message and returns
    ''' False.
    ''' </summary>
    Public Function ExportDatatableToExcelNew(filename As String, dt1 As DataTable, Optional ShowExcelSheet As Boolean = True) As Boolean

        Dim ExcelApp As New Microsoft.Office.Interop.Excel.ApplicationClass
        Try
            Dim NewBook As Microsoft.Office.Interop.Excel.Workbook = ExcelApp.Workbooks.Add
            Dim ExcelSheet As Microsoft.Office.Interop.Excel.Worksheet = NewBook.ActiveSheet

            Dim iColCount As Integer = 0
            Dim iRowCount As Integer = 0
            Dim StrTable As String = "", StrLine As String = ""
            '-----
            For iColCount = 0 To dt1.Columns.Count - 1
                If iColCount > 0 Then
                    StrLine &= Chr(9)
                End If
                StrLine &= dt1.Columns(iColCount).ColumnName
            Next
            StrTable = StrLine

            For iRowCount = 0 To dt1.Rows.Count - 1
                ' Raised before the row's text is built, so a handler sees indexes 0 to Rows.Count
                ' - 1.
                RaiseEvent RowsCopied(iRowCount)
                StrLine = ""
                For iColCount = 0 To dt1.Columns.Count - 1
                    If iColCount > 0 Then
                        StrLine &= Chr(9)
                    End If
                    ' Tab and line breaks are the separators Excel splits the paste on, so a cell
                    ' holding a tab or CRLF spreads over extra columns or rows.
                    StrLine &= dt1.Rows(iRowCount)(iColCount).ToString
                Next

                StrTable &= vbCrLf & StrLine
            Next

            ExcelApp.Cells.Select()
            ' "@" is Excel's text number format. Applied to all cells before pasting, it keeps
            ' entries such as codes with leading zeros from being read as numbers.
            ExcelApp.Selection.NumberFormat = "@"
            ExcelApp.Cells(1, 1).select()
            ' Clipboard.SetText needs an STA thread; on any other thread it throws, and the Catch
            ' returns False.
            Clipboard.SetText(StrTable)
            ExcelSheet.Paste()
            ' Afterwards the clipboard holds a single space, so whatever it held before this call
            ' is gone.
            Clipboard.SetText(" ")
            ExcelSheet.Columns.AutoFit()
            ' TableName becomes the sheet name; a name Excel refuses raises an exception that the
            ' Catch turns into False.
            ExcelSheet.Name = dt1.TableName


            Try
                Dim TestStream As System.IO.FileStream = System.IO.File.OpenWrite(filename)
                TestStream.Close()
            Catch ex As Exception

            End Try

            If System.IO.File.Exists(filename) Then System.IO.File.Delete(filename)

            ' The format passed to SaveAs decides the file type written under filename.
            NewBook.SaveAs(filename, Microsoft.Office.Interop.Excel.XlFileFormat.xlAddIn)


            ' Only the hidden path closes the workbooks; the visible path leaves the running Excel
            ' with the user.
            If ShowExcelSheet = True Then
                ExcelApp.Workbooks.Open(filename)
                ExcelApp.Visible = True
            Else
                ExcelApp.Workbooks.Close()
            End If

            Return True
        Catch e As Exception
            MsgBox(e.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the table with a single range assignment. convertDataTableToDataArray gives a header
    ''' row plus the data rows as strings, and the range starting at A1 is resized to exactly that
    ''' shape before taking the array. The file is saved in the Excel 5 format and Excel is quit.
    ''' There is no error handling, so failures reach the caller.
    ''' </summary>
    Public Function SaveAsDatatableToExcel(filename As String, DT As DataTable) As Boolean
        Dim ExcelApp As New Microsoft.Office.Interop.Excel.ApplicationClass
        Dim NewBook As Microsoft.Office.Interop.Excel.Workbook = ExcelApp.Workbooks.Add
        Dim ExcelSheet As Microsoft.Office.Interop.Excel.Worksheet = NewBook.Worksheets(1)

        ExcelSheet.Name = DT.TableName

        Dim DataArr(,) As String = convertDataTableToDataArray(DT)
        ' For 3 rows and 2 columns the range is A1 resized to 4 rows by 2 columns, i.e. A1:B4,
        ' matching DataArr's bounds (0..3, 0..1).
        ExcelSheet.Range("A1").Resize(DT.Rows.Count + 1, DT.Columns.Count).Value = DataArr

        NewBook.SaveAs(filename, Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel5)

        ExcelSheet = Nothing
        NewBook = Nothing
        ExcelApp.Quit()
        ExcelApp = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Deletes any existing file, then writes through SaveAsDatatableToExcel; the result is True
    ''' unless something throws.
    ''' </summary>
    Public Function SaveDatatableToExcel(filename As String, DT As DataTable) As Boolean
        Dim FI As New IO.FileInfo(filename)
        ' FileInfo.Delete does nothing when the file does not exist, so a new path needs no
        ' existence check.
        FI.Delete()
        SaveAsDatatableToExcel(filename, DT)
        Return True

    End Function
    ''' <summary>
    ''' Opens the workbook in Excel and reads one sheet (SheetName, or the first sheet when
    ''' SheetName is "") into a DataTable named after the sheet, with every value as a string. Row 1
    ''' gives column names up to the first empty header cell. Data rows start at row 2 and stop at
    ''' the first row whose column A is empty. A blank Filename returns an empty table, and a
    ''' failure while opening shows a message and returns the table as far as it was built.
    ''' </summary>
    Public Function ImportFromExcel(Filename As String, Optional ByVal SheetName As String = "") As DataTable
        Dim ExcelApp As New Microsoft.Office.Interop.Excel.ApplicationClass
        Dim NewBook As Microsoft.Office.Interop.Excel.Workbook
        Dim ExcelSheet As Microsoft.Office.Interop.Excel.Worksheet = New Microsoft.Office.Interop.Excel.Worksheet

        Dim r, c As Integer

        Dim Dt As New DataTable

        ' Excel has already been started by this point, even for a blank name.
        If Filename.Trim = "" Then
            Return Dt
        End If
        Try

            ExcelApp.Workbooks.Open(Filename, , , Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel5)

            ' The instance was created just above with no workbooks, so Workbooks(1) is the file
            ' just opened.
            NewBook = ExcelApp.Workbooks(1)
            If SheetName <> "" Then
                ExcelSheet = NewBook.Worksheets.Item(SheetName)
            Else
                ExcelSheet = NewBook.Worksheets(1)
            End If

            Dt.TableName = ExcelSheet.Name
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & "Filename: " & Filename)
            Return Dt
        End Try


        For c = 1 To ExcelSheet.Columns.Count

            Dim Head As String
            ' A numeric header cell is turned into its string form by the implicit conversion to
            ' String.
            Head = ExcelSheet.Cells(1, c).Value
            If Head Is Nothing Then Exit For

            ' Header names must be unique; a repeat throws DuplicateNameException, which nothing
            ' here catches.
            Dt.Columns.Add(Head)


        Next c

        ' Rows.Count is the height of the whole sheet grid, so in practice the loop ends at the
        ' empty column-A test, not at this bound.
        Dim Rows_Count As Integer = ExcelSheet.Rows.Count
        Dim Columns_Count As Integer = Dt.Columns.Count
        For r = 2 To Rows_Count

            ' A blank cell in column A ends the import, so rows below the first such gap are not
            ' read even if other columns hold data.
            If ExcelSheet.Cells(r, 1).value Is Nothing Then Exit For

            Dt.Rows.Add(Dt.NewRow)

            For c = 1 To Columns_Count
                Dim StrText As String


                Try
                    ' An empty cell has no value, so ToString throws and the cell is stored as
                    ' "****".
                    StrText = ExcelSheet.Cells(r, c).value.ToString
                Catch ex As Exception
                    StrText = "****"
                End Try

                ' Sheet row 2 maps to DataTable row 0.
                Dt.Rows(r - 2)(c - 1) = StrText
            Next c


        Next r

        ExcelSheet = Nothing
        NewBook = Nothing
        ExcelApp.Workbooks.Close()
        ExcelApp = Nothing

        Return Dt
    End Function
    ''' <summary>
    ''' Calls Swap for each of the first FieldsCount columns of the two rows. When a DataRow item is
    ''' passed ByRef, VB copies its value in and writes it back after the call, so whatever Swap
    ''' assigns to its parameters ends up in the rows. FieldsCount must not exceed either row's
    ''' column count.
    ''' </summary>
    Public Sub SwapDataTableRows(ByRef Dr1 As DataRow, ByRef Dr2 As DataRow, FieldsCount As Short)
        For Col As Short = 0 To FieldsCount - 1

            Swap(Dr1(Col), Dr2(Col))
        Next

    End Sub

    ''' <summary>
    ''' Builds a (Rows.Count + 1) by Columns.Count string array for one range assignment. Row 0
    ''' holds the column names with CRLF turned into a space, and array row r + 1 holds table row r
    ''' as text.
    ''' </summary>
    Public Function convertDataTableToDataArray(DT As DataTable) As String(,)
        ' VB array bounds are inclusive, so 2 rows and 3 columns give Dim DataArr(2, 2), which is
        ' 3 by 3 cells.
        Dim DataArr(DT.Rows.Count, DT.Columns.Count - 1) As String

        For col As Integer = 0 To DT.Columns.Count - 1
            DataArr(0, col) = DT.Columns(col).ColumnName.Replace(vbCrLf, " ")
        Next
        For row As Integer = 0 To DT.Rows.Count - 1
            For col As Integer = 0 To DT.Columns.Count - 1
                DataArr(row + 1, col) = DT.Rows(row)(col).ToString
            Next
        Next

        Return DataArr
    End Function

    ''' <summary>
    ''' Renames an existing file so that spaces in its name, not in its folder, become underscores,
    ''' and returns the new full path; a missing file returns FileName unchanged. C:\a b\c d.txt
    ''' gives C:\a b\c_d.txt. If the rename fails, for example because the target name is taken, a
    ''' message is shown and the new path is still returned.
    ''' </summary>
    Function ReplaceSpaceWith_(FileName As String) As String
        Dim FI As New System.IO.FileInfo(FileName)
        If FI.Exists = False Then Return FileName

        Dim NewFileName As String = FileName
        Dim DirName As String = FI.DirectoryName
        Dim MainName As String = FI.Name
        Try
            If MainName.Contains(" ") = True Then
                NewFileName = IO.Path.Combine(DirName, MainName.Replace(" ", "_"))
                ' RenameFile takes only the new name, not a path, so the file stays in its folder.
                My.Computer.FileSystem.RenameFile(FileName, MainName.Replace(" ", "_"))
            End If
        Catch ex As Exception
            MsgBox("ReplaceSpaceWith_ " & vbCrLf & ex.Message)
        End Try
        Return NewFileName

    End Function
    Function ConvertStringToDataTableWithoutTypes(AllText As String) As DataTable
        If AllText.ToString = "" Then Return Nothing
        Dim Dt As New DataTable
        Dim SplitText = Split(AllText, vbCrLf)
        If SplitText.Length = 1 Then Return Nothing

        Dim Heads As String() = Split(SplitText(0), vbTab)

        Dim columnInd As Short
        Dim Rowind As Short

        ' A header equal to the one just before it gets "A" appended. Only neighbours are
        ' compared, so headers "A", "A", "A" give "A", "AA" and then "A" again, which Columns.Add
        ' rejects as a duplicate.
        For columnInd = 0 To UBound(Heads)

            If columnInd > 0 Then
                If Heads(columnInd) = Heads(columnInd - 1) Then
                    Heads(columnInd) &= "A"
                End If
            End If

            Dt.Columns.Add(Heads(columnInd), Type.GetType("System.String"))
        Next

        For Rowind = 1 To SplitText.Length - 1
            Dim SplitLine As String() = Split(SplitText(Rowind), vbTab)
            ' A line with a different cell count is skipped, not treated as the end, so later
            ' valid lines are still read.
            If SplitLine.Length <> Heads.Length Then
                Continue For
            End If
            Dim DR As DataRow
            DR = Dt.NewRow

            For columnInd = 0 To Heads.Length - 1
                If SplitLine(columnInd) = "^^" Then
                    SplitLine(columnInd) = ""
                End If
                SplitLine(columnInd) = SplitLine(columnInd).Replace("$$", vbCrLf)
                DR(columnInd) = SplitLine(columnInd)
            Next
            Dt.Rows.Add(DR)
        Next

        Return Dt
    End Function
    ''' <summary>
    ''' Parses comma-separated text after first turning every tab into a comma, so both act as
    ''' separators; quotes get no special treatment. The column count is that of the widest data
    ''' line, and shorter lines are padded with "". The header line must have at least that many
    ''' cells, or heads(columnInd) throws. Header "id,name" with lines "1,x" and "2" gives rows (1,
    ''' x) and (2, ""). Empty or single-line text returns Nothing.
    ''' </summary>
    Function ConvertStringToDataTable_Csv(AllText As String) As DataTable
        AllText = AllText.ToString
        If AllText = "" Then Return Nothing


        Dim Dt As New DataTable

        AllText = AllText.Replace(vbTab, ",")

        Dim SplitText = Split(AllText, vbCrLf)
        If SplitText.Length = 1 Then Return Nothing

        Dim Sep As String = ","
        Dim heads() As String = Split(SplitText(0), Sep)
        Dim SplitLine() As String
        Dim columnInd As Short
        Dim Rowind As Short
        Dim MaxCountColumns As Short = 0

        ' This first pass only measures: MaxCountColumns becomes the largest cell count over the
        ' data lines.
        For Rowind = 1 To SplitText.Length - 1
            SplitLine = Split(SplitText(Rowind), Sep)
            If SplitLine.Length > MaxCountColumns Then
                MaxCountColumns = SplitLine.Length
            End If
        Next

        For columnInd = 0 To MaxCountColumns - 1

            ' Columns.Add() gives a default name, which the header text then replaces.
            Dt.Columns.Add()
            ' A repeated header gets its index appended, so "a,a" gives "a" and "a1"; a blank
            ' header at index n becomes n spaces.
            If heads(columnInd) <> "" Then
                If Dt.Columns.Contains(heads(columnInd)) Then
                    heads(columnInd) &= columnInd.ToString

                End If
                Dt.Columns(columnInd).ColumnName = heads(columnInd)
            Else
                Dt.Columns(columnInd).ColumnName = StrDup(columnInd, " ")
            End If

        Next

        ' The empty line left by a trailing CRLF also becomes a row, with every cell "".
        For Rowind = 1 To SplitText.Length - 1
            SplitLine = Split(SplitText(Rowind), Sep)
            Dim DR As DataRow
            DR = Dt.NewRow

            For columnInd = 0 To MaxCountColumns - 1
                ' A line with fewer cells throws IndexOutOfRangeException here, and the Catch
                ' stores "" instead.
                Try
                    DR(columnInd) = SplitLine(columnInd)
                Catch ex As Exception
                    DR(columnInd) = ""
                End Try

            Next
            Dt.Rows.Add(DR)
        Next

        Return Dt
    End Function
    Function ConvertStringToDataTable_Old(AllText As String) As DataTable
        If AllText.ToString = "" Then Return Nothing
        Dim Dt As New DataTable
        Dim SplitText = Split(AllText, vbCrLf)
        If SplitText.Length = 1 Then Return Nothing

        Dim Heads As String() = Split(SplitText(0), vbTab)
        ' The Length = 1 test above guarantees that a second line exists here.
        Dim TypesLines As String() = Split(SplitText(1), vbTab)

        Dim columnInd As Short
        Dim Rowind As Short

        For columnInd = 0 To UBound(Heads)

            If columnInd > 0 Then
                If Heads(columnInd) = Heads(columnInd - 1) Then
                    Heads(columnInd) &= "A"
                End If
            End If


            Dim t As Type = Type.GetType("System.String")

            Try
                ' An index past the end of TypesLines throws and is caught here; an unknown name
                ' makes GetType return Nothing, which is handled just below.
                t = Type.GetType("System." & TypesLines(columnInd))
            Catch ex As Exception
                t = Type.GetType("System.String")
            End Try
            If t Is Nothing Then t = Type.GetType("System.String")

            Dt.Columns.Add(Heads(columnInd), t)
        Next

        For Rowind = 2 To UBound(SplitText)
            Dim SplitLine As String() = Split(SplitText(Rowind), vbTab)
            If UBound(SplitLine) < UBound(Heads) Then
                Exit For
            End If
            Dim DR As DataRow
            DR = Dt.NewRow

            For columnInd = 0 To Heads.Length - 1
                Dim ColTypeName As String = Dt.Columns(columnInd).DataType.ToString
                ' A cell that is empty once its "^" characters are removed gets False in a Boolean
                ' column, 0 in an Int16 column and "" in a String column; in other columns it stays
                ' DBNull. Date columns are parsed in "dmy" order.
                If SplitLine(columnInd).Replace("^", "") = "" Then
                    Select Case ColTypeName
                        Case "System.Boolean"
                            SplitLine(columnInd) = "False"
                            DR(columnInd) = CType(SplitLine(columnInd), Boolean)
                        Case "System.Int16"
                            SplitLine(columnInd) = "0"
                            DR(columnInd) = 0
                    End Select
                Else

                    If Dt.Columns(columnInd).DataType Is GetType(DateTime) Then
                        DR(columnInd) = ConvertStrToDate(SplitLine(columnInd), "dmy")
                    Else


                        If SplitLine(columnInd) = "^^" Then
                            SplitLine(columnInd) = ""
                        End If
                        SplitLine(columnInd) = SplitLine(columnInd).Replace("$$", vbCrLf)
                        DR(columnInd) = SplitLine(columnInd)
                    End If
                End If
                ' Writing the text back lets the column convert it again: in a String column a
                ' DBNull becomes "", and other non-null values are stored again from their string
                ' form.
                If ColTypeName = "System.String" Or Not IsDBNull(DR(columnInd)) Then DR(columnInd) = DR(columnInd).ToString
            Next
            Dt.Rows.Add(DR)
        Next

        Return Dt
    End Function

    ''' <summary>
    ''' Downloads Source to Dest with My.Computer.Network.DownloadFile, using no user name or
    ''' password, an optional progress dialog, a timeout of 600000 ms (ten minutes), and overwriting
    ''' of an existing Dest. With UICancelOption.DoNothing, cancelling the dialog raises no
    ''' exception, so the method then returns True. Other failures show the message and Source and
    ''' return False.
    ''' </summary>
    Public Function DownloadFile_To(Source As String, Dest As String, Optional ShowProcess As Boolean = True) As Boolean
        Try

            My.Computer.Network.DownloadFile( _
                    Source, _
                    Dest, _
                    "", _
                    "", _
                    ShowProcess, _
                    600000, _
                    True, _
                    Microsoft.VisualBasic.FileIO.UICancelOption.DoNothing _
                    )
            Return True
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + Source)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Produces the tab-and-CRLF form of ConvertDataTableToString_WithoutTab's text. The leading
    ''' name and "&lt;&lt;Table Name&gt;&gt;" separator stay, and so do "$$" and "^^".
    ''' ConvertStringToDataTable_WithTab reverses it.
    ''' </summary>
    Public Function ConvertDataTableToString_WithTab(DT As DataTable) As String
        Dim Str As String = ConvertDataTableToString_WithoutTab(DT)

        ' The replacements act on the whole text, so "~~" or ">>" inside a cell also turns into a
        ' tab or a line break.
        Str = Str.Replace(sTab, Chr(9))
        Str = Str.Replace(sNewLine, Chr(13) & Chr(10))

        Return Str

    End Function

    ''' <summary>
    ''' Builds one line: TableName, "&lt;&lt;Table Name&gt;&gt;", the headers joined by "~~", then
    ''' each non-deleted row prefixed by "&gt;&gt;" with its cells joined by "~~". Date cells go
    ''' through ConvertDateToStr in "dmy" order; other cells have CRLF replaced by "$$", and an
    ''' empty value is written as "^^". Table "T" with columns a and b and the row (1, "") gives
    ''' "T&lt;&lt;Table Name&gt;&gt;a~~b&gt;&gt;1~~^^". A table of Nothing returns "".
    ''' </summary>
    Function ConvertDataTableToString_WithoutTab(DT As DataTable) As String
        Dim AllText As String = ""
        Dim StrLine As String = ""
        Dim StrHeadCols As String = ""

        If DT Is Nothing Then Return ""

        Dim indCol, indRow As Short
        For indCol = 0 To DT.Columns.Count - 1
            StrHeadCols &= DT.Columns(indCol).ColumnName
            If indCol < DT.Columns.Count - 1 Then
                StrHeadCols &= sTab
            End If
        Next
        AllText &= StrHeadCols
        For indRow = 0 To DT.Rows.Count - 1
            If DT.Rows(indRow).RowState <> DataRowState.Deleted Then
                StrLine = ""
                AllText &= sNewLine
                For indCol = 0 To DT.Columns.Count - 1
                    Dim ColText As String
                    ' Any exception from the date conversion writes "", not "^^".
                    If DT.Columns(indCol).DataType Is GetType(Date) Then
                        Try
                            ColText = ConvertDateToStr(DT.Rows(indRow)(indCol), "dmy")
                        Catch ex As Exception
                            ColText = ""
                        End Try

                    Else
                        ColText = DT.Rows(indRow)(indCol).ToString
                        ColText = ColText.Replace(vbCrLf, "$$")
                        If ColText = "" Then
                            ColText = "^^"
                        End If
                    End If
                    StrLine &= ColText
                    If indCol < DT.Columns.Count - 1 Then
                        StrLine &= sTab
                    End If
                Next
                AllText &= StrLine
            End If
        Next

        Return DT.TableName & SepTableName & AllText
    End Function

    ''' <summary>
    ''' Accepts the tab-and-CRLF form by mapping tabs and CRLFs back to the "~~" and "&gt;&gt;"
    ''' markers and then parsing with ConvertStringToDataTable_WithoutTab; ColumnOfDouble is passed
    ''' through unchanged.
    ''' </summary>
    Function ConvertStringToDataTable_WithTab(AllText As String, Optional ColumnOfDouble As String = "") As DataTable


        AllText = AllText.Replace(vbTab, sTab)
        AllText = AllText.Replace(vbCrLf, sNewLine)
        Return ConvertStringToDataTable_WithoutTab(AllText, ColumnOfDouble)
    End Function

    ''' <summary>
    ''' Parses the one-line marker layout in two passes. The first pass builds Dt with String
    ''' columns, except ColumnOfDouble as Double, reads rows until one has fewer cells than the
    ''' header, and undoes "^^" and "$$". The second pass copies into Dt1 and retypes each column:
    ''' Boolean when every row holds "true" or "false" in any letter case, Double for
    ''' ColumnOfDouble, otherwise String. Values that fail to convert are left DBNull in both
    ''' passes. Empty text returns Nothing.
    ''' </summary>
    Function ConvertStringToDataTable_WithoutTab(AllText As String, Optional ColumnOfDouble As String = "") As DataTable
        AllText = AllText.ToString
        If AllText = "" Then Return Nothing
        Dim Dt As New DataTable
        ' "Sales<<Table Name>>a~~b>>..." splits into two parts and gives TableName "Sales"; text
        ' without the separator is parsed whole, and TableName stays empty.
        Dim StrSplit() As String = Split(AllText, SepTableName)
        If StrSplit.Length = 2 Then
            Dt.TableName = StrSplit(0)
            AllText = StrSplit(1)
        End If
        Dim SplitText = Split(AllText, sNewLine)
        If SplitText.Length = 0 Then Return Nothing

        Dim Heads As String() = Split(SplitText(0), sTab)


        Dim columnInd As Short
        Dim Rowind As Short

        For columnInd = 0 To UBound(Heads)
            If columnInd > 0 Then
                If Heads(columnInd) = Heads(columnInd - 1) Then
                    Heads(columnInd) &= "A"
                End If
            End If
            ' The Trim test keeps a blank header from matching ColumnOfDouble's default of "".
            If Heads(columnInd) = ColumnOfDouble And Heads(columnInd).Trim <> "" Then
                Dt.Columns.Add(Heads(columnInd), GetType(Double))

            Else
                Dt.Columns.Add(Heads(columnInd), GetType(String))
            End If
        Next

        For Rowind = 1 To UBound(SplitText)
            Dim SplitLine As String() = Split(SplitText(Rowind), sTab)
            ' A line with fewer cells than the header ends the read; a line with more cells is
            ' accepted, and its extra cells are ignored.
            If UBound(SplitLine) < UBound(Heads) Then
                Exit For
            End If
            Dim DR As DataRow
            DR = Dt.NewRow

            For columnInd = 0 To Heads.Length - 1
                If SplitLine(columnInd) = "^^" Then
                    SplitLine(columnInd) = ""
                End If

                SplitLine(columnInd) = SplitLine(columnInd).Replace("$$", vbCrLf)

                ' Only the Double column can fail here: non-numeric text, including the "" that
                ' "^^" became, throws, and the cell is set to DBNull.
                Try
                    DR(columnInd) = SplitLine(columnInd)
                Catch ex As Exception
                    If Heads(columnInd) = ColumnOfDouble Then
                        DR(columnInd) = DBNull.Value
                    End If
                End Try
            Next
            Dt.Rows.Add(DR)
        Next


        Dim Dt1 As New DataTable
        Dim IsBooleanColumn As Boolean = True
        Dim ColumnInd1 As Short
        Dim RowInd1 As Short
        For ColumnInd1 = 0 To Dt.Columns.Count - 1
            Dt1.Columns.Add(Dt.Columns(ColumnInd1).ColumnName)
            IsBooleanColumn = True
            For RowInd1 = 0 To Dt.Rows.Count - 1
                Dim R As DataRow = Dt.Rows(RowInd1)
                ' And evaluates every row, and an empty cell fails the test: cells "True" and
                ' "false" give a Boolean column, while "True" and "" keep it String.
                IsBooleanColumn = IsBooleanColumn And (R(ColumnInd1).ToString.ToLower = "true" Or R(ColumnInd1).ToString.ToLower = "false")
            Next

            ' With no rows the test above stays True, so the row-count guard keeps an empty
            ' table's columns String or Double.
            If IsBooleanColumn = True And Dt.Rows.Count > 0 Then
                Dt1.Columns(ColumnInd1).DataType = GetType(Boolean)
            Else
                If Heads(ColumnInd1) = ColumnOfDouble And Heads(ColumnInd1).Trim <> "" Then
                    Dt1.Columns(ColumnInd1).DataType = GetType(Double)
                Else
                    Dt1.Columns(ColumnInd1).DataType = GetType(String)
                End If
            End If
        Next
        ' Rows are added empty first and then filled column by column from Dt.
        For RowInd1 = 0 To Dt.Rows.Count - 1
            Dt1.Rows.Add()
        Next
        For ColumnInd1 = 0 To Dt.Columns.Count - 1
            For RowInd1 = 0 To Dt.Rows.Count - 1
                Dim R As DataRow = Dt.Rows(RowInd1)
                Dim StrValue As String = R(ColumnInd1).ToString
                Try
                    ' A value the new column type rejects is dropped without notice, and the cell
                    ' stays DBNull.
                    Dt1.Rows(RowInd1)(ColumnInd1) = StrValue
                Catch ex As Exception

                End Try
            Next
        Next

        Dt1.TableName = Dt.TableName
        Return Dt1
    End Function


    Function ConvertStringToDataTable_New(AllText As String) As DataTable
        Dim Dt As New DataTable
        Dim SplitText As String() = Split(AllText, vbCrLf)

        Dim FirstLine As String() = Split(SplitText(0), vbTab)
        Dim SecondLine As String() = Split(SplitText(1), vbTab)

        ' When the first two lines have equal cell counts and the first lacks the marker, they are
        ' taken as headers and types, and a placeholder name line is put in front. The table name
        ' then becomes " blablabla", leading space included.
        If FirstLine.Length = SecondLine.Length And Not SplitText(0).StartsWith("<Table Name:>") Then
            AllText = "<Table Name:> blablabla" & vbCrLf & AllText
            SplitText = Split(AllText, vbCrLf)
        End If


        Dt.TableName = SplitText(0).Replace("<Table Name:>", "")

        Dim Heads As String() = Split(SplitText(1), vbTab)
        ' Type names resolve as "System." & name, with String as the fallback for unknown or
        ' missing entries.
        Dim TypesLines As String() = Split(SplitText(2), vbTab)

        Dim columnInd As Short
        Dim Rowind As Short

        For columnInd = 0 To UBound(Heads)

            If columnInd > 0 Then
                If Heads(columnInd) = Heads(columnInd - 1) Then
                    Heads(columnInd) &= "A"
                End If
            End If

            Dim t As Type = Type.GetType("System.String")

            Try
                t = Type.GetType("System." & TypesLines(columnInd))
            Catch ex As Exception
                t = Type.GetType("System.String")
            End Try
            If t Is Nothing Then t = Type.GetType("System.String")

            Dt.Columns.Add(Heads(columnInd), t)
        Next

        ' Rows start after the name, header and type lines, and reading stops at the first line
        ' with fewer cells than the header.
        For Rowind = 3 To UBound(SplitText)
            Dim SplitLine As String() = Split(SplitText(Rowind), vbTab)
            If UBound(SplitLine) < UBound(Heads) Then
                Exit For
            End If
            Dim DR As DataRow
            DR = Dt.NewRow

            For columnInd = 0 To UBound(Heads)
                Dim ColTypeName As String = Dt.Columns(columnInd).DataType.ToString
                If SplitLine(columnInd) = "" Then
                    Select Case ColTypeName
                        Case "System.Boolean"
                            SplitLine(columnInd) = "False"
                            DR(columnInd) = CType(SplitLine(columnInd), Boolean)
                        Case "System.Int16"
                            SplitLine(columnInd) = "0"
                            DR(columnInd) = 0
                    End Select
                Else

                    If SplitLine(columnInd) = "^^" Then
                        SplitLine(columnInd) = ""
                    End If
                    SplitLine(columnInd) = SplitLine(columnInd).Replace("$$", vbCrLf)

                    ' The conversion to the column type happens on this assignment, and text a
                    ' typed column rejects throws out of the method.
                    DR(columnInd) = SplitLine(columnInd)
                End If
            Next
            Dt.Rows.Add(DR)
        Next


        Return Dt
    End Function

    ''' <summary>
    ''' Writes the Old layout, which has no name line, through SaveUnicodeTextFile. Nothing is
    ''' written for a table of Nothing, a table without columns, or blank text.
    ''' </summary>
    Sub SaveSimpleDataTable_Old(Filename As String, DT As DataTable)
        If DT Is Nothing Then Exit Sub
        If DT.Columns.Count = 0 Then
            Exit Sub
        End If
        Dim Str As String = ConvertDataTableToString_Old(DT)
        If Str.Trim.Length = 0 Then
            Exit Sub
        End If
        SaveUnicodeTextFile(Filename, Str)
    End Sub

    ''' <summary>
    ''' Writes the New layout, which adds a "&lt;Table Name:&gt;" line; DT must not be Nothing.
    ''' </summary>
    Sub SaveSimpleDataTable_New(Filename As String, DT As DataTable)
        Dim Str As String = ConvertDataTableToString_New(DT)
        If Str.Trim.Length = 0 Then
            Exit Sub
        End If
        SaveUnicodeTextFile(Filename, Str)
    End Sub

    ''' <summary>
    ''' Writes "&lt;Table Name:&gt;" plus TableName, a tab-separated header line, a line of
    ''' DataType.Name values such as "String" or "Int32", then one line per non-deleted row. Cells
    ''' use ToString with CRLF replaced by "$$", empty cells stay empty, and dates use their default
    ''' ToString text. A tab inside a cell is not escaped, so it shifts the later cells when read.
    ''' ConvertStringToDataTable_New reads this back.
    ''' </summary>
    Function ConvertDataTableToString_New(DT As DataTable) As String
        Dim AllText As String = "<Table Name:>" & DT.TableName & vbCrLf
        Dim StrLine As String = ""
        Dim StrHeadCols As String = ""
        Dim StrTypeCol As String = ""
        Dim indCol, indRow As Short
        For indCol = 0 To DT.Columns.Count - 1
            StrHeadCols &= DT.Columns(indCol).ColumnName
            ' DataType.Name carries no namespace, which is why the readers prefix "System."; a
            ' type outside the System namespace does not resolve and loads as String.
            StrTypeCol &= DT.Columns(indCol).DataType.Name
            If indCol < DT.Columns.Count - 1 Then
                StrHeadCols &= vbTab
                StrTypeCol &= vbTab
            End If
        Next
        AllText &= StrHeadCols & vbCrLf & StrTypeCol
        For indRow = 0 To DT.Rows.Count - 1
            If DT.Rows(indRow).RowState <> DataRowState.Deleted Then
                StrLine = ""
                AllText &= vbCrLf
                For indCol = 0 To DT.Columns.Count - 1

                    Dim ColText As String

                    ColText = DT.Rows(indRow)(indCol).ToString
                    ColText = ColText.Replace(vbCrLf, "$$")
                    If ColText = "" Then
                        ColText = ""
                    End If

                    StrLine &= ColText
                    If indCol < DT.Columns.Count - 1 Then
                        StrLine &= vbTab
                    End If
                Next
                AllText &= StrLine
            End If
        Next

        Return AllText
    End Function

    ''' <summary>
    ''' Writes the headers, a type-name line and the rows, with no name line. Non-null Date cells go
    ''' through ConvertDateToStr in "dmy" order, matching what ConvertStringToDataTable_Old parses;
    ''' other cells get CRLF as "$$" and an empty value as "^^".
    ''' </summary>
    Function ConvertDataTableToString_Old(DT As DataTable) As String
        Dim AllText As String = ""
        Dim StrLine As String = ""
        Dim StrHeadCols As String = ""
        Dim StrTypeCol As String = ""
        Dim indCol, indRow As Short
        For indCol = 0 To DT.Columns.Count - 1
            StrHeadCols &= DT.Columns(indCol).ColumnName
            StrTypeCol &= DT.Columns(indCol).DataType.Name
            If indCol < DT.Columns.Count - 1 Then
                StrHeadCols &= vbTab
                StrTypeCol &= vbTab
            End If
        Next
        AllText &= StrHeadCols & vbCrLf & StrTypeCol
        For indRow = 0 To DT.Rows.Count - 1
            If DT.Rows(indRow).RowState <> DataRowState.Deleted Then
                StrLine = ""
                AllText &= vbCrLf
                For indCol = 0 To DT.Columns.Count - 1

                    Dim ColText As String
                    If DT.Columns(indCol).DataType Is GetType(Date) And Not IsDBNull(DT.Rows(indRow)(indCol)) Then
                        ColText = ConvertDateToStr(DT.Rows(indRow)(indCol), "dmy")
                    Else
                        ColText = DT.Rows(indRow)(indCol).ToString
                        ColText = ColText.Replace(vbCrLf, "$$")
                        If ColText = "" Then
                            ColText = "^^"
                        End If
                    End If
                    StrLine &= ColText
                    If indCol < DT.Columns.Count - 1 Then
                        StrLine &= vbTab
                    End If
                Next
                AllText &= StrLine
            End If
        Next

        Return AllText
    End Function

    ''' <summary>
    ''' Writes only the headers and rows, with no name or type line, and header CRLFs become spaces.
    ''' Cells use the same escapes as ConvertDataTableToString_Old, which
    ''' ConvertStringToDataTableWithoutTypes undoes.
    ''' </summary>
    Function ConvertDataTableToSimpleString(DT As DataTable) As String
        Dim AllText As String = ""
        Dim StrLine As String = ""
        Dim StrHeadCols As String = ""

        Dim indCol, indRow As Short
        For indCol = 0 To DT.Columns.Count - 1
            StrHeadCols &= DT.Columns(indCol).ColumnName.Replace(vbCrLf, " ")
            If indCol < DT.Columns.Count - 1 Then
                StrHeadCols &= vbTab
            End If
        Next
        AllText &= StrHeadCols
        For indRow = 0 To DT.Rows.Count - 1
            If DT.Rows(indRow).RowState <> DataRowState.Deleted Then
                StrLine = ""
                AllText &= vbCrLf
                For indCol = 0 To DT.Columns.Count - 1

                    Dim ColText As String
                    If DT.Columns(indCol).DataType Is GetType(Date) And Not IsDBNull(DT.Rows(indRow)(indCol)) Then
                        ColText = ConvertDateToStr(DT.Rows(indRow)(indCol), "dmy")
                    Else
                        ColText = DT.Rows(indRow)(indCol).ToString
                        ColText = ColText.Replace(vbCrLf, "$$")
                        If ColText = "" Then
                            ColText = "^^"
                        End If
                    End If
                    StrLine &= ColText
                    If indCol < DT.Columns.Count - 1 Then
                        StrLine &= vbTab
                    End If
                Next
                AllText &= StrLine
            End If
        Next

        Return AllText
    End Function

    ''' <summary>
    ''' Reads the file with OpenUnicodeTextFile and parses it as CSV; when the text is empty or
    ''' unreadable, DT keeps its old value.
    ''' </summary>
    Public Sub OpenCsvDataTable(Filename As String, ByRef DT As DataTable)
        Dim Str As String = OpenUnicodeTextFile(Filename)
        ' VB treats Nothing = "" as True, so the first test already covers both cases.
        If Str = "" Or Str Is Nothing Then
            Exit Sub
        End If
        DT = ConvertStringToDataTable_Csv(Str)
    End Sub

    ''' <summary>
    ''' Same as OpenCsvDataTable, but parses the Old layout of header line, type line and rows.
    ''' </summary>
    Public Sub OpenSimpleDataTable_Old(Filename As String, ByRef DT As DataTable)
        Dim Str As String = OpenUnicodeTextFile(Filename)
        If Str = "" Or Str Is Nothing Then
            Exit Sub
        End If
        DT = ConvertStringToDataTable_Old(Str)
    End Sub

    ''' <summary>
    ''' Same as OpenCsvDataTable, but parses the New layout, which also accepts a file whose name
    ''' line is missing.
    ''' </summary>
    Public Sub OpenSimpleDataTable_New(Filename As String, ByRef DT As DataTable)
        Dim Str As String = OpenUnicodeTextFile(Filename)
        If Str = "" Or Str Is Nothing Then
            Exit Sub
        End If
        DT = ConvertStringToDataTable_New(Str)
    End Sub

    ''' <summary>
    ''' Returns True when the file is absent or when the user answers Yes to replacing it, and False
    ''' on No.
    ''' </summary>
    Public Function AlaramReplace(Filename As String) As Boolean
        Dim FI As New System.IO.FileInfo(Filename)
        If FI.Exists = False Then Return True
        If MsgBox("File already exist . do you want to replace?", MsgBoxStyle.YesNo, FI.Name) = vbYes Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Adds a typed column and stores DefaultValue in every existing row; when Columns.Contains
    ''' already finds the name, the table is left untouched. The value is assigned row by row, not
    ''' set as the column's DefaultValue, so rows added later start as DBNull.
    ''' </summary>
    Public Sub AddColumnToTable(ByRef Dt As DataTable, NewColumnName As String, NewType As Type, DefaultValue As Object)
        If Dt.Columns.Contains(NewColumnName) Then
            Return
        End If
        Dt.Columns.Add(NewColumnName, NewType)
        For indR As Short = 0 To Dt.Rows.Count - 1
            ' indR is a Short, so a table with more than 32767 rows overflows it.
            Dt.Rows(indR)(NewColumnName) = DefaultValue
        Next
    End Sub
    ''' <summary>
    ''' Parses tab-separated text into String columns in a table named "None", with no escape
    ''' handling, so "^^" and "$$" stay literal. Adjacent duplicate headers get "A" appended.
    ''' Reading stops at the first line with fewer cells than the header, and extra cells on longer
    ''' lines are dropped.
    ''' </summary>
    Function ConvertSimpleTextToDataTable(AllText As String) As DataTable
        Dim Dt As New DataTable
        Dim SplitText = Split(AllText, vbCrLf)
        Dt.TableName = "None"

        Dim Heads As String() = Split(SplitText(0), vbTab)

        Dim columnInd As Short
        Dim Rowind As Short

        For columnInd = 0 To Heads.Length - 1
            If columnInd > 0 Then
                If Heads(columnInd) = Heads(columnInd - 1) Then
                    Heads(columnInd) &= "A"
                End If
            End If
            Dt.Columns.Add(Heads(columnInd), Type.GetType("System.String"))
        Next

        For Rowind = 1 To SplitText.Length - 1
            Dim SplitLine As String() = Split(SplitText(Rowind), vbTab)
            If UBound(SplitLine) < UBound(Heads) Then
                SplitLine = SplitLine
                Exit For
            End If
            Dim DR As DataRow
            DR = Dt.NewRow

            For columnInd = 0 To UBound(Heads)
                DR(columnInd) = SplitLine(columnInd)
            Next
            Rowind = Rowind
            Dt.Rows.Add(DR)
        Next

        Return Dt
    End Function
    ''' <summary>
    ''' Reads ConvertDataTableToString's layout: a "&lt;Table Name:&gt;" line, headers, type names,
    ''' then rows. Unlike ConvertStringToDataTable_New it does not supply a missing name line, so
    ''' the text needs at least three lines or indexing SplitText(2) throws. Column typing and
    ''' empty-cell handling are the same as in that method.
    ''' </summary>
    Function ConvertTextToDataTable(AllText As String) As DataTable
        Dim Dt As New DataTable
        Dim SplitText = Split(AllText, vbCrLf)

        Dt.TableName = SplitText(0).Replace("<Table Name:>", "")

        Dim Heads As String() = Split(SplitText(1), vbTab)
        Dim SecondLine As String() = Split(SplitText(2), vbTab)

        Dim columnInd As Short
        Dim Rowind As Short

        For columnInd = 0 To UBound(Heads)
            If columnInd > 0 Then
                If Heads(columnInd) = Heads(columnInd - 1) Then
                    Heads(columnInd) &= "A"
                End If
            End If
            Dim t As Type = Type.GetType("System.String")

            Try
                ' An index past the end of the type line throws and is caught; an unknown name
                ' gives Nothing and falls back to String just below.
                t = Type.GetType("System." & SecondLine(columnInd))
            Catch ex As Exception
                t = Type.GetType("System.String")
            End Try
            If t Is Nothing Then t = Type.GetType("System.String")

            Dt.Columns.Add(Heads(columnInd), t)
        Next

        For Rowind = 3 To UBound(SplitText)
            Dim SplitLine As String() = Split(SplitText(Rowind), vbTab)
            ' SaveUnicodeTextFile's trailing CRLF leaves an empty last line; it has one cell, so
            ' for tables of two or more columns it ends the loop here.
            If UBound(SplitLine) < UBound(Heads) Then
                SplitLine = SplitLine
                Exit For
            End If
            Dim DR As DataRow
            DR = Dt.NewRow

            For columnInd = 0 To UBound(Heads)
                Dim ColTypeName As String = Dt.Columns(columnInd).DataType.ToString
                ' An empty cell is set only for Boolean (False) and Int16 (0) columns; in every
                ' other column it stays DBNull.
                If SplitLine(columnInd) = "" Then
                    Select Case ColTypeName
                        Case "System.Boolean"
                            SplitLine(columnInd) = "False"
                            DR(columnInd) = CType(SplitLine(columnInd), Boolean)
                        Case "System.Int16"
                            SplitLine(columnInd) = "0"
                            DR(columnInd) = 0
                    End Select
                Else

                    If SplitLine(columnInd) = "^^" Then
                        SplitLine(columnInd) = ""
                    End If
                    SplitLine(columnInd) = SplitLine(columnInd).Replace("$$", vbCrLf)

                    DR(columnInd) = SplitLine(columnInd)
                End If
            Next
            Rowind = Rowind
            Dt.Rows.Add(DR)
        Next


        Return Dt
    End Function
    ''' <summary>
    ''' Produces the same text as ConvertDataTableToString_New. SaveSimpleDataTable writes this
    ''' layout, and ConvertTextToDataTable reads it.
    ''' </summary>
    Function ConvertDataTableToString(DT As DataTable) As String
        Dim AllText As String = "<Table Name:>" & DT.TableName & vbCrLf
        Dim StrLine As String = ""
        Dim StrHeadCols As String = ""
        Dim StrTypeCol As String = ""
        Dim indCol, indRow As Short
        For indCol = 0 To DT.Columns.Count - 1
            StrHeadCols &= DT.Columns(indCol).ColumnName
            StrTypeCol &= DT.Columns(indCol).DataType.Name
            If indCol < DT.Columns.Count - 1 Then
                StrHeadCols &= vbTab
                StrTypeCol &= vbTab
            End If
        Next
        AllText &= StrHeadCols & vbCrLf & StrTypeCol
        For indRow = 0 To DT.Rows.Count - 1
            If DT.Rows(indRow).RowState <> DataRowState.Deleted Then
                StrLine = ""
                AllText &= vbCrLf
                For indCol = 0 To DT.Columns.Count - 1

                    Dim ColText As String

                    ColText = DT.Rows(indRow)(indCol).ToString
                    ColText = ColText.Replace(vbCrLf, "$$")
                    If ColText = "" Then
                        ColText = ""
                    End If

                    StrLine &= ColText
                    If indCol < DT.Columns.Count - 1 Then
                        StrLine &= vbTab
                    End If
                Next
                AllText &= StrLine
            End If
        Next

        Return AllText
    End Function
    ''' <summary>
    ''' Writes ConvertDataTableToString's text; OpenSimpleDataTable and ImportSimpleDataTable read
    ''' it back.
    ''' </summary>
    Sub SaveSimpleDataTable(Filename As String, DT As DataTable)
        SaveUnicodeTextFile(Filename, ConvertDataTableToString(DT))
    End Sub

    ''' <summary>
    ''' Returns an empty DataTable, not Nothing, when the file is empty or unreadable; otherwise
    ''' returns ConvertTextToDataTable's result, and its exceptions reach the caller.
    ''' </summary>
    Function ImportSimpleDataTable(Filename As String) As DataTable
        Dim Dt As New DataTable

        Dim Str As String = OpenUnicodeTextFile(Filename)
        If Str = "" Or Str Is Nothing Then
            Return Dt
        End If

        Return ConvertTextToDataTable(Str)
    End Function

    ''' <summary>
    ''' Loads the file into DT only when it yields text; otherwise DT is left as it was.
    ''' </summary>
    Public Sub OpenSimpleDataTable(Filename As String, ByRef DT As DataTable)
        Dim Str As String = OpenUnicodeTextFile(Filename)
        If Str = "" Or Str Is Nothing Then
            Exit Sub
        End If
        If DT IsNot Nothing Then
            ' Clear empties the caller's existing table object, so any other reference to it also
            ' sees no rows. If the parse below throws, the old table has already been cleared.
            DT.Clear()
        End If
        DT = ConvertTextToDataTable(Str)
    End Sub

    Public Sub ReadDataFileTabDelimited(FileName As String, ByRef DataArr(,) As String, ByRef ErrorCase As Boolean)
        ReDim DataArr(35, 14)
        On Error GoTo L0
        ErrorCase = False
        Dim Str1 As String = OpenUnicodeTextFile(FileName)

        Dim SplitStr As String() = Split(Str1, vbCrLf)

        Dim Start_Line As Int16

        For Start_Line = 0 To 10
            If InStr(1, SplitStr(Start_Line), "אלול") > 0 Then Exit For
        Next

        ' The file needs at least Start_Line + 31 lines; a shorter one raises an index error that
        ' ends at L0.
        For indexLine As Int16 = 1 To 30
            Dim SplitLine As String() = Split(SplitStr(indexLine + Start_Line), vbTab)

            For ind1 As Int16 = 0 To UBound(SplitLine)
                ' Cells are stored right to left: a line holding a, b, c separated by tabs gives
                ' column 0 "c", column 1 "b" and column 2 "a". A line with more than 15 cells goes
                ' past column 14 and takes the error path.
                DataArr(indexLine, ind1) = SplitLine(UBound(SplitLine) - ind1)
                On Error GoTo L0
            Next

        Next

        Exit Sub

' The message appears only when ShowMsgBox is True; ErrorCase is set either way.
L0:
        If ShowMsgBox Then
            MsgBox(Str(Err.Number) & " " & Err.Description & vbCrLf & FileName, MsgBoxStyle.MsgBoxRight, "Read Data File Tab Delimited")
        End If
        ErrorCase = True
        Exit Sub


    End Sub

    Public Function ListAllDrives() As String()
        Return System.IO.Directory.GetLogicalDrives

    End Function
    ''' <summary>
    ''' Copies Filename into Dir under the same file name. When the target does not exist, the file
    ''' is copied, and copy errors are shown as a message. An existing target is replaced only when
    ''' ShowMsgBox is True and the user answers Yes; otherwise it is kept.
    ''' </summary>
    Sub CopyFileToSelectDir(Filename As String, Dir As String)
        Dim FI As New System.IO.FileInfo(Filename)
        ' The trailing separator lets Dir & FI.Name form a full path.
        If Right(Dir, 1) <> IO.Path.DirectorySeparatorChar Then
            Dir = Dir & IO.Path.DirectorySeparatorChar
        End If


        ' Source and target are compared as exact strings; when they are equal, nothing is copied.
        If Filename = Dir & FI.Name Then Exit Sub
        If FileExist(Dir & FI.Name) = False Then
            Try

                FileCopy(Filename, Dir & FI.Name)

            Catch ex As Exception
                MsgBox(ex.Message & vbCrLf & Filename & vbCrLf & Dir & FI.Name)

            End Try

        ElseIf ShowMsgBox Then
            If MsgBox("File already exist . do you want to replace?", MsgBoxStyle.YesNo, FI.Name) = vbYes Then
                FileCopy(Filename, Dir & FI.Name)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a new ID from row ind's ID and the next row's ID, treating both as digit strings
    ''' compared place by place. Both are padded with zeros to equal length and written back to
    ''' their rows before the result is returned. At the first place where the next ID's digit
    ''' exceeds this one's by more than 1, the result keeps the earlier digits, takes the floored
    ''' midpoint digit there and fills the rest with zeros: "12" and "15" give "13". An ind of -1
    ''' gives "0".
    ''' </summary>
    Public Function NewID(ind As Integer, ByRef selDV As DataView, ID_Field As String) As String
        If ind = -1 Then Return "0"

        Dim ThisID As String = ""
        Dim IncrementedID As String, NextID As String
        Dim v1 As Integer, v2 As Integer
        Dim i1 As Int16

        ' The field is converted to String implicitly, so a DBNull ID throws here.
        ThisID = selDV(ind)(ID_Field)
        If ind < selDV.Count - 1 Then
            'NOT last position
            NextID = selDV(ind + 1)(ID_Field)
            If ThisID.Length < NextID.Length Then
                ThisID &= StrDup(NextID.Length - ThisID.Length, "0")
            End If
            If ThisID.Length > NextID.Length Then
                NextID &= StrDup(ThisID.Length - NextID.Length, "0")

            End If
            ' When no place shows a gap above 1, both IDs are lengthened, this one with "0" and
            ' the next with "9". That creates a gap of 9 at the new last place, so the loop
            ' returns on its second pass at the latest: "12" and "13" become "120" and "139" and
            ' give "124".
            Do
                For i1 = 0 To ThisID.Length - 1
                    v1 = Val(ThisID.Chars(i1))
                    v2 = Val(NextID.Chars(i1))
                    If v2 - v1 > 1 Then
                        Dim left1 = Left(ThisID, i1)
                        ' Int((v2 + v1) / 2) floors the midpoint, and Chr(48 + n) is the digit
                        ' character for n, so digits 0 and 9 give "4".
                        Dim middle1 As String = Chr(48 + Int((v2 + v1) / 2))
                        Dim right1 = StrDup(ThisID.Length - i1 - 1, "0")
                        selDV(ind)(ID_Field) = ThisID
                        selDV(ind).EndEdit()
                        selDV(ind + 1)(ID_Field) = NextID
                        selDV(ind + 1).EndEdit()
                        Return left1 & middle1 & right1

                    End If
                Next
                ' These lengthened IDs are the values written back to both rows on return.
                ThisID &= "0"
                NextID &= "9"
            Loop
        Else

            selDV(ind)(ID_Field) = ThisID
            selDV(ind).EndEdit()

            ' For the last row the number goes up by one when it keeps its length ("41" gives
            ' "42"); when it would grow ("99" gives "100"), a "0" is appended instead, giving
            ' "990". CLng requires a numeric ID.
            IncrementedID = (CLng(ThisID) + 1).ToString
            If IncrementedID.Length = ThisID.Length Then
                Return IncrementedID
            Else
                Return ThisID & "0"
            End If
        End If


    End Function

    ''' <summary>
    ''' Pads to four integer digits and two decimals, so 12.5 gives "0012.50"; the decimal mark
    ''' follows the current culture.
    ''' </summary>
    Public Function Id_Format(id As Single) As String
        Return Format(id, "0000.00")
    End Function

    Function FileExist(Filename As String) As Boolean
        Return My.Computer.FileSystem.FileExists(Filename)
    End Function

    Function DirExist(DirPath As String) As Boolean
        Return My.Computer.FileSystem.DirectoryExists(DirPath)
    End Function

    ''' <summary>
    ''' Returns only the file-name part of a path, or "" for "".
    ''' </summary>
    Function FileNameOnly(FileName As String) As String
        If FileName = "" Then
            Return ""
        End If
        Dim FI As New System.IO.FileInfo(FileName)
        Return FI.Name
    End Function
    ''' <summary>
    ''' Reads the whole file as one string; StreamReader honours a byte order mark and otherwise
    ''' decodes UTF-8. On an error, when ShowMsgBox is True, the user may retry, and the loop
    ''' repeats until a read succeeds or the answer is No; every other failure returns "".
    ''' </summary>
    Public Function OpenUnicodeTextFile(FileName As String) As String
        Dim FS As System.IO.FileStream
        Dim SR As System.IO.StreamReader
        Dim Str As String

        Do
            Try

                FS = New System.IO.FileStream(FileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
                SR = New System.IO.StreamReader(FS)
                Str = SR.ReadToEnd
                FS.Close()
                SR.Close()
                SR = Nothing
                FS = Nothing
                Return Str
            Catch ex As Exception
                If ShowMsgBox Then
                    If MsgBox(ex.Message & vbCrLf & FileName & vbCrLf & "Try again?", MsgBoxStyle.YesNo) = vbYes Then
                        Continue Do
                    End If
                End If
            End Try
            Exit Do
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' Whitespace-only text is not written, and any existing file is kept. StreamWriter writes
    ''' UTF-8 without a byte order mark. A trailing CRLF is added, so readers that split on
    ''' vbCrLf see one extra empty line.
    ''' </summary>
    Public Sub SaveUnicodeTextFile(FileName As String, Str As String)

        If Str.Trim.Length = 0 Then Exit Sub
        Dim FS As System.IO.FileStream
        Dim SW As System.IO.StreamWriter

        Do
            Try


                ' FileMode.Create replaces any existing content of the file.
                FS = New System.IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
                SW = New System.IO.StreamWriter(FS)
                SW.Write(Str & vbCrLf)
                SW.Close()
                FS.Close()
                SW = Nothing
                FS = Nothing
            Catch ex As Exception
                ' When ShowMsgBox is True and the user chooses to retry, the whole write starts
                ' again with a fresh stream; otherwise the error is dropped and the sub returns.
                If ShowMsgBox Then
                    If MsgBox(ex.Message & vbCrLf & _
                              "SaveUnicodeTextFile" & vbCrLf & _
                              FileName & vbCrLf & "Try again?", MsgBoxStyle.YesNo) = vbYes Then
                        Continue Do
                    End If
                End If

            End Try
            Exit Do

        Loop

    End Sub

    ''' <summary>
    ''' Lists the names, without folders, of files in Path that match "*." &amp; Ext, using VB's
    ''' Dir. As a side effect it changes the process's current directory to Path. Element 0 holds
    ''' the first match, and with no match the result is a one-element array holding "". Files a.txt
    ''' and b.txt with Ext "txt" give an array of those two names.
    ''' </summary>
    Public Function FileList(Path As String, Ext As String) As String()

        Dim FoundFile As String = ""
        ChDir(Path)
        FoundFile = Dir("*." & Ext)
        Dim ind As Int16
        Dim FileNames As String() = {FoundFile}

        Do While FoundFile <> ""
            FoundFile = Dir()
            ' Dir() returns "" when no more files match, and VB treats "" = Nothing as True, so
            ' the loop ends here.
            If FoundFile = Nothing Then Exit Do
            ind += 1
            ' ReDim Preserve grows the array by one element per match and keeps the earlier names.
            ReDim Preserve FileNames(ind)
            FileNames(ind) = FoundFile

        Loop
        Return FileNames
    End Function
    ''' <summary>
    ''' Returns FileInfo.Extension, which includes the dot, so "x.TXT" gives ".TXT"; a path FileInfo
    ''' rejects returns "".
    ''' </summary>
    Public Function Ext(FileName As String) As String
        Ext = ""
        Try

            Dim FI As New System.IO.FileInfo(FileName)
            Return FI.Extension
        Catch ex As Exception
            Exit Function
        End Try

    End Function

End Module
