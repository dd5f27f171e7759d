''' <summary>
''' Files, import and export: text tables, JSON, Excel on the stand-in, zmanim and Luchot Chay
''' files, the special sunrise file, the refraction table and the file helpers.
''' </summary>
Public Class FilesTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own GUID-named folder, and xUnit creates one instance per test, so
    ''' tests never share files.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "FilesTests_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes everything a test wrote.
        IO.Directory.Delete(Folder, True)
    End Sub

    Private Function PathOf(Name As String) As String
        Return IO.Path.Combine(Folder, Name)
    End Function

    ''' <summary>
    ''' The CRLF inside a cell tests how each format stores line breaks.
    ''' </summary>
    Private Const Broken As String = "שורה 1" & vbCrLf & "שורה 2"

    ''' <summary>Hebrew text, a line break inside a cell and an empty cell.</summary>
    Private Shared Function Sample() As DataTable
        Dim Dt As New DataTable("Sample")
        Dt.Columns.Add("Name", GetType(String))
        Dt.Columns.Add("Count", GetType(Int16))
        Dt.Columns.Add("Flag", GetType(Boolean))
        Dt.Columns.Add("Note", GetType(String))
        Dt.Rows.Add("שלום", 3, True, Broken)
        Dt.Rows.Add("עולם", 5, False, "")
        Return Dt
    End Function

    ''' <summary>
    ''' Empty is what row 1's blank Note reads back as; the Excel readers give "****".
    ''' </summary>
    Private Shared Sub AssertSample(Dt As DataTable, Optional Empty As String = "")
        Assert.Equal({"Name", "Count", "Flag", "Note"}, Dt.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
        Assert.Equal(2, Dt.Rows.Count)
        Assert.Equal("שלום", Dt.Rows(0)("Name"))
        Assert.Equal(Broken, Dt.Rows(0)("Note"))
        ' Count and Flag are compared as text so the check holds whatever column type a reader
        ' gives them.
        Assert.Equal("5", Dt.Rows(1)("Count").ToString)
        Assert.Equal("False", Dt.Rows(1)("Flag").ToString)
        Assert.Equal(Empty, Dt.Rows(1)("Note").ToString)
    End Sub

    Private Shared Sub AssertTypes(Dt As DataTable)
        Assert.Equal(GetType(Int16), Dt.Columns("Count").DataType)
        Assert.Equal(GetType(Boolean), Dt.Columns("Flag").DataType)
    End Sub

    ''' <summary>A zmanim table of one row whose base time is the given text.</summary>
    Private Shared Function ZmanRow(BaseTime As String) As DataTable
        Dim Dt = CreateNewDtZmanim(False)
        Dt.Rows(0)("BaseTime_Properties") = BaseTime
        Return Dt
    End Function

    ''' <summary>The local clock hours of the row's time on the given day.</summary>
    Private Shared Function LocalHours(G As Gate, Dt As DataTable, TP As PlaceProperties, Day As Date) As Double
        ' LocalHours takes noon of the day at the place's offset, computes the row's time, and
        ' converts the result back with the same offset. Hours is the clock time as a decimal, so
        ' 16:10 is 16.1667.
        Dim JD = DateToJD(Day.AddHours(12), TP.nTimeZone + TP.nSummer)
        Dim Result = CalculateZmanFun(JD, 0, Dt, TP, G.GetDtLocations(), 0, True)
        Return JdToCivilDate(Result, TP.nTimeZone + TP.nSummer).Hours
    End Function

    <Fact>
    Public Sub Typed_Table_Round_Trips_Through_A_File()
        OpenGate()
        Dim F = PathOf("table.txt")
        SaveSimpleDataTable(F, Sample)
        ' The import restores the table name and the Int16 and Boolean column types.
        Dim Dt = ImportSimpleDataTable(F)
        Assert.Equal("Sample", Dt.TableName)
        AssertTypes(Dt)
        AssertSample(Dt)
        Dim Opened As DataTable = Nothing
        ' The open fills the ByRef table in place of its argument.
        OpenSimpleDataTable(F, Opened)
        AssertSample(Opened)

        SaveSimpleDataTable_New(F, Sample)
        OpenSimpleDataTable_New(F, Opened)
        AssertTypes(Opened)
        AssertSample(Opened)
        SaveSimpleDataTable_Old(F, Sample)
        OpenSimpleDataTable_Old(F, Opened)
        AssertTypes(Opened)
        AssertSample(Opened)

        ' Empty numeric and date cells read back empty; a table of one column keeps its name.
        Dim Empty As New DataTable("Empty")
        Empty.Columns.Add("I", GetType(Int32)) : Empty.Columns.Add("D", GetType(Double)) : Empty.Columns.Add("T", GetType(Date))
        Empty.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value)
        SaveSimpleDataTable_Old(F, Empty)
        OpenSimpleDataTable_Old(F, Opened)
        ' DBNull stays DBNull in Int32, Double and Date columns alike.
        Assert.All(Opened.Rows(0).ItemArray, Sub(V) Assert.IsType(Of DBNull)(V))
        Dim One As New DataTable("One")
        One.Columns.Add("A", GetType(String))
        One.Rows.Add("x") : One.Rows.Add("y")
        SaveSimpleDataTable_New(F, One)
        OpenSimpleDataTable_New(F, Opened)
        Assert.Equal("One", Opened.TableName)
        ' Only the first two rows are compared.
        Assert.Equal({"x", "y"}, Opened.Rows.Cast(Of DataRow).Take(2).Select(Function(R) R("A")))
    End Sub

    <Fact>
    Public Sub Missing_Or_Blank_Files_Leave_Tables_Alone()
        OpenGate()
        ' A missing file yields a table with no columns.
        Assert.Equal(0, ImportSimpleDataTable(PathOf("none.txt")).Columns.Count)
        Dim Dt = Sample()
        Dim Kept = Dt
        OpenSimpleDataTable(PathOf("none2.txt"), Dt)
        OpenCsvDataTable(PathOf("none3.txt"), Dt)
        ' Opening missing files leaves the passed reference unchanged.
        Assert.Same(Kept, Dt)
        Assert.Equal("", OpenUnicodeTextFile(PathOf("none4.txt")))
        SaveUnicodeTextFile(PathOf("blank.txt"), "  ")
        ' Text that is only whitespace writes no file.
        Assert.False(IO.File.Exists(PathOf("blank.txt")))
        SaveUnicodeTextFile(PathOf("text.txt"), "אבג")
        ' The text reads back with a trailing CRLF.
        Assert.Equal("אבג" & vbCrLf, OpenUnicodeTextFile(PathOf("text.txt")))
    End Sub

    <Fact>
    Public Sub Marked_Text_Round_Trips_And_Retypes_Columns()
        OpenGate()
        Dim S = ConvertDataTableToString_WithoutTab(Sample)
        ' Line breaks inside cells are encoded, so the whole table fits on one line.
        Assert.DoesNotContain(vbCrLf, S)
        ' The named column is retyped to Double, while Flag keeps Boolean.
        Dim Dt = ConvertStringToDataTable_WithoutTab(S, "Count")
        Assert.Equal("Sample", Dt.TableName)
        Assert.Equal(GetType(Double), Dt.Columns("Count").DataType)
        Assert.Equal(GetType(Boolean), Dt.Columns("Flag").DataType)
        AssertSample(Dt)
        Dim NoCount = Sample()
        NoCount.Rows(1)("Count") = DBNull.Value
        ' An empty Count reads back as DBNull, not zero.
        Assert.IsType(Of DBNull)(ConvertStringToDataTable_WithoutTab(ConvertDataTableToString_WithoutTab(NoCount), "Count").Rows(1)("Count"))
        Dt = ConvertStringToDataTable_WithTab(ConvertDataTableToString_WithTab(Sample))
        Assert.Equal(GetType(String), Dt.Columns("Count").DataType)
        AssertSample(Dt)
        ' An empty string yields Nothing rather than an empty table.
        Assert.Null(ConvertStringToDataTable_WithoutTab(""))
    End Sub

    <Fact>
    Public Sub Untyped_Text_Readers_And_View_Writer()
        OpenGate()
        Dim Text = "שם" & vbTab & "הערה" & vbCrLf & "א" & vbTab & "^^" & vbCrLf & "ב" & vbTab & "x$$y"
        ' In this reader "^^" marks an empty cell and "$$" a line break.
        ' ConvertSimpleTextToDataTable keeps "^^" literally and names its table "None".
        Dim Dt = ConvertStringToDataTableWithoutTypes(Text)
        Assert.Equal("", Dt.Rows(0)("הערה"))
        Assert.Equal("x" & vbCrLf & "y", Dt.Rows(1)("הערה"))
        Dt = ConvertSimpleTextToDataTable(Text)
        Assert.Equal("None", Dt.TableName)
        Assert.Equal("^^", Dt.Rows(0)(1))

        Dim F = PathOf("table.csv")
        SaveUnicodeTextFile(F, "a,b" & vbCrLf & "1,2" & vbCrLf & "ג")
        ' The short last row is padded with an empty string.
        OpenCsvDataTable(F, Dt)
        Assert.Equal({"a", "b"}, Dt.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
        Assert.Equal("2", Dt.Rows(0)("b"))
        Assert.Equal("ג", Dt.Rows(1)("a"))
        Assert.Equal("", Dt.Rows(1)("b"))
        ' Header-only CSV text gives Nothing.
        Assert.Null(ConvertStringToDataTable_Csv("a,b"))

        ' A CRLF inside a cell is written as "<CR>". Rows are joined by CRLF with none after the
        ' last, so the empty Note leaves a trailing tab.
        Assert.Equal("Name" & vbTab & "Count" & vbTab & "Flag" & vbTab & "Note" & vbCrLf &
                     "שלום" & vbTab & "3" & vbTab & "True" & vbTab & "שורה 1<CR>שורה 2" & vbCrLf &
                     "עולם" & vbTab & "5" & vbTab & "False" & vbTab, ConvertDataViewToString(Sample.DefaultView))
        Dim Dated As New DataTable
        Dated.Columns.Add("T", GetType(Date))
        Dated.Rows.Add(DBNull.Value)
        ' A row holding only a DBNull date writes as an empty line after the header.
        Assert.Equal("T" & vbCrLf, ConvertDataViewToString(Dated.DefaultView))
    End Sub

    <Fact>
    Public Sub Tab_Delimited_Month_File_Reads_Reversed()
        OpenGate()
        Dim F = PathOf("month.txt")
        ' The file has two header lines, then 30 rows of three fields.
        Dim Lines As New List(Of String) From {"כותרת", "אלול"}
        For i = 1 To 30
            Lines.Add(i & vbTab & "b" & vbTab & "ג")
        Next
        SaveUnicodeTextFile(F, String.Join(vbCrLf, Lines))
        Dim Arr(,) As String = Nothing
        Dim ErrorCase As Boolean = True
        ReadDataFileTabDelimited(F, Arr, ErrorCase)
        Assert.False(ErrorCase)
        ' Rows are indexed from 1 by line, with the fields in reverse order: field 3 of row 1 sits
        ' at column 0.
        Assert.Equal("ג", Arr(1, 0))
        Assert.Equal("30", Arr(30, 2))
        SaveUnicodeTextFile(F, "אלול")
        ReadDataFileTabDelimited(F, Arr, ErrorCase)
        ' A file with no data rows sets ErrorCase.
        Assert.True(ErrorCase)
    End Sub

    <Fact>
    Public Sub Json_Has_One_Array_Per_Row()
        OpenGate()
        Dim Dt As New DataTable("T")
        Dt.Columns.Add("A", GetType(String))
        Dt.Columns.Add("B", GetType(Integer))
        Dt.Rows.Add("x", 1)
        Dt.Rows.Add("y", 2)
        ' Keys are table names, and each row is an array of values in column order, with numbers
        ' unquoted.
        Assert.Equal("{""T"":[[""x"",1],[""y"",2]]}", DataTableToJSON(Dt))
        Dim Ds As New DataSet
        Ds.Tables.Add(Dt)
        Ds.Tables.Add(New DataTable("E"))
        ' A table with no rows gives an empty array.
        Assert.Equal("{""T"":[[""x"",1],[""y"",2]],""E"":[]}", DataSetToJSON(Ds))
    End Sub

    <Fact>
    Public Sub Excel_Exports_Read_Back()
        OpenGate()
        Dim Exports As New List(Of Func(Of String, DataTable, Boolean)) From {
            AddressOf ExportDatatableToExcel, AddressOf SaveAsDatatableToExcel, AddressOf SaveDatatableToExcel}
        For Each Export In Exports
            Dim F = PathOf("book.xls")
            Assert.True(Export(F, Sample))
            Dim Dt = ImportFromExcel(F)
            ' A blank cell reads back as "****".
            AssertSample(Dt, "****")
        Next

        Dim Ds As New DataSet
        Ds.Tables.Add(Sample)
        Dim Second As New DataTable("שני")
        Second.Columns.Add("Only")
        Second.Rows.Add("ערך")
        Ds.Tables.Add(Second)
        Assert.True(ExportDatasetToExcel(PathOf("set.xls"), Ds))
        ' Naming a sheet selects that table; without a name the first sheet is read.
        Dim Back = ImportFromExcel(PathOf("set.xls"), "שני")
        Assert.Equal("שני", Back.TableName)
        Assert.Equal("ערך", Back.Rows(0)("Only"))
        Back = ImportFromExcel(PathOf("set.xls"))
        Assert.Equal("Sample", Back.TableName)
        AssertSample(Back, "****")
        Assert.Equal(0, ImportFromExcel(" ").Columns.Count)
    End Sub

    <Fact>
    Public Sub Excel_Export_By_Clipboard_Reads_Back()
        OpenGate()
        Dim Dt = Sample()
        Dt.Rows(0)("Note") = "שורה"
        Dim F = PathOf("pasted.xls")
        Dim Result As Boolean
        Dim T As New Threading.Thread(Sub() Result = ExportDatatableToExcelNew(F, Dt, False))
        ' A clipboard export needs a single-threaded apartment thread.
        T.SetApartmentState(Threading.ApartmentState.STA)
        T.Start()
        T.Join()
        Assert.True(Result)
        Dim Back = ImportFromExcel(F, "Sample")
        Assert.Equal(2, Back.Rows.Count)
        Assert.Equal("שורה", Back.Rows(0)("Note"))
        Assert.Equal("False", Back.Rows(1)("Flag"))
    End Sub

    <Fact>
    Public Sub Zmanim_Table_Saves_And_Opens()
        OpenGate()
        Dim F = PathOf("zmanim.txt")
        ' The base time is a slash-separated property string.
        Dim Dt = ZmanRow("Sunset/0/-0.833/Checked/False/0")
        Dt.Rows(0)("ZmanName") = "שקיעה"
        Dt.Rows(0)("Details") = Broken
        ' OpenMode.Output saves the table and OpenMode.Input fills the ByRef table; both return
        ' True.
        Assert.True(ZmanimTable_Save_Or_Open(F, OpenMode.Output, Dt))
        Dim Back As DataTable = Nothing
        Assert.True(ZmanimTable_Save_Or_Open(F, OpenMode.Input, Back))
        ' Columns are compared by name and type name together.
        Assert.Equal(Dt.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName & C.DataType.Name),
                     Back.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName & C.DataType.Name))
        ' An empty text cell reads back as DBNull.
        Assert.Equal(Dt.Rows(0).ItemArray.Select(Function(V) V.ToString), Back.Rows(0).ItemArray.Select(Function(V) V.ToString))
    End Sub

    <Fact>
    Public Sub Old_Zmanim_Columns_Migrate_On_Open()
        OpenGate()
        ' The old-style base time has "True" as its fourth field.
        Dim Dt = ZmanRow("Sunset/0/-0.833/True")
        Dt.Columns.Remove("Region")
        Dt.Columns.Remove("Hebrew")
        Dt.Columns.Remove("Lang")
        Dt.Columns.Add("sRegion")
        Dt.Columns.Add("sHebName")
        Dt.Columns.Add("nLatitude")
        Dt.Rows(0)("sRegion") = "Israel"
        Dt.Rows(0)("sHebName") = "חיפה"
        ' The blank ID is migrated to "0000".
        Dt.Rows(0)("ID") = ""
        Dt.Rows(0)("EndTime_Properties") = "Dawn/16.1/0/False"
        Dim F = PathOf("old.txt")
        SaveSimpleDataTable(F, Dt)
        Dim Back As DataTable = Nothing
        Assert.True(ZmanimTable_Save_Or_Open(F, OpenMode.Input, Back))
        Dim R = Back.Rows(0)
        Assert.Equal("Israel", R("Region"))
        Assert.Equal("חיפה", R("Hebrew"))
        ' Region and Hebrew are taken from the old columns, and Lang is filled with 1.
        Assert.Equal(CByte(1), R("Lang"))
        Assert.Equal("0000", R("ID"))
        ' The "True" and "False" flags become "Checked" and "Unchecked".
        Assert.Equal("Sunset/0/-0.833/Checked", R("BaseTime_Properties"))
        Assert.Equal("Dawn/16.1/0/Unchecked", R("EndTime_Properties"))
        Assert.False(Back.Columns.Contains("nLatitude") Or Back.Columns.Contains("sRegion") Or Back.Columns.Contains("sHebName"))

        ' Reading from a string drops nLatitude but keeps sRegion alongside the new Region.
        Dim FromText = Zmanim_Table_From_String(ConvertDataTableToString(Dt))
        Assert.False(FromText.Columns.Contains("nLatitude"))
        Assert.True(FromText.Columns.Contains("Region") And FromText.Columns.Contains("sRegion"))
        ' Removing a column the table lacks does nothing.
        Remove_Column_From_Table(FromText, "NoSuchColumn")
        Remove_Column_From_Table(FromText, "sRegion")
        Assert.False(FromText.Columns.Contains("sRegion"))
    End Sub

    <Fact>
    Public Sub Zmanim_File_Properties_Read_Back_With_Defaults()
        OpenGate()
        Dim S = ZmanimFileProperties("ירושלים", "Israel", True, "Fixed", False)
        Dim HasError As Boolean
        Assert.Equal("Israel", GetZmanimFileProperty(PR_Region, S, HasError))
        Assert.Equal("True", GetZmanimFileProperty(PR_SpecialLocation, S, HasError))
        Assert.Equal("False", GetZmanimFileProperty(PR_ShortTimeString, S, HasError))
        Assert.False(HasError)
        ' Text without the property gives "Fixed" and sets HasError.
        Assert.Equal("Fixed", GetZmanimFileProperty(PR_MoladotTimeMode, "לונדון | Europe", HasError))
        Assert.True(HasError)
    End Sub

    <Fact>
    Public Sub Luchot_Chay_Table_Saved_And_Read_By_A_Zmanim_Row()
        Dim G = OpenGate()
        Dim TP = Place(0)
        Dim Saved = LuchotChayPath
        ' The global path is built by concatenation, so it needs the trailing separator. It is
        ' restored in Finally.
        LuchotChayPath = Folder & IO.Path.DirectorySeparatorChar
        Try
            ' 10 Marcheshvan 5785 is 11 November 2024.
            For Each Mode In {"Sunrise", "Sunset"}
                Dim Dt As New DataTable
                Dt.Columns.Add("תשרי")
                Dt.Columns.Add("מרחשון")
                For D = 1 To 30
                    ' Month 2's column holds sunrise "6:DD" and sunset "4:DD" for day DD.
                    Dt.Rows.Add("6:00", If(Mode = "Sunrise", "6:", "4:") & Format(D, "00"))
                Next
                Assert.True(Luchot_Chay_Add_Table_to_Dataset(Dt, TP.HebName, TP.sRegion, "5785", Mode))
                ' The file is named HebName~Region~Year~Mode.Luchot.
                Assert.True(FileExist(LuchotChayPath & TP.HebName & "~" & TP.sRegion & "~5785~" & Mode & ".Luchot"))
                Assert.True(Luchot_Chay_Remove_Table_from_Dataset(New DataTable, TP.HebName, TP.sRegion, "5785", Mode))
            Next
            Assert.False(dsLuchotChay.Tables.Contains(TP.HebName & "~" & TP.sRegion & "~5785~Sunrise"))
            ' The lookup still finds 6:10 after the table is removed from the dataset.
            Assert.Equal(New TimeSpan(6, 10, 0), GetLuchotChayTimeSpan(TP.HebName, TP.sRegion, "Sunrise", 5785, 2, 10))
            Assert.Equal("OK", LuchotChayErr)
            Assert.Equal(6 + 10 / 60, LocalHours(G, ZmanRow("Real Sunrise/0/0/Unchecked/False/0"), TP, #11/11/2024#), 3)
            ' The sunset table's "4:10" is read as 16:10.
            Assert.Equal(16 + 10 / 60, LocalHours(G, ZmanRow("Real Sunset/0/0/Unchecked/False/0"), TP, #11/11/2024#), 3)

            ' An unsaved year gives TimeSpan.Zero and an error text.
            Assert.Equal(TimeSpan.Zero, GetLuchotChayTimeSpan(TP.HebName, TP.sRegion, "Sunrise", 5786, 2, 10))
            Assert.Contains("not Found", LuchotChayErr)
            Assert.False(Luchot_Chay_Add_Table_to_Dataset_From_File(PathOf("none.Luchot"), "x", "y", "5785", "Sunrise"))
        Finally
            LuchotChayPath = Saved
            ' The dataset is cleared so later tests start without these tables.
            dsLuchotChay.Tables.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub Special_File_Gives_A_Rows_Special_Sunrise_And_Sunset()
        Dim G = OpenGate()
        Dim TP = Place(20)
        Dim F = PathOf("special.txt")
        ' Line i is 31 December 2004 plus i days; line 2 is 2 January 2005.
        IO.File.WriteAllText(F, String.Join(vbCrLf, {",7:00 AM,4:00 PM", ",7:10 AM,4:10 PM", ",7:21 AM,4:52 PM", ",7:30 AM,5:00 PM"}))
        G.prSpecialZmanimFileName = F
        Assert.Equal(7 + 21 / 60, LocalHours(G, ZmanRow("SpecialSunrise/0/0/Unchecked/False/0"), TP, #1/2/2005#), 3)
        Assert.Equal(16 + 52 / 60, LocalHours(G, ZmanRow("SpecialSunset/0/0/Unchecked/False/0"), TP, #1/2/2005#), 3)
    End Sub

    <Fact>
    Public Sub Refraction_Table_Sets_The_Sunrise_Altitude()
        Dim G = OpenGate()
        Dim TP = Place(0)
        Create_New_Ref_Table()
        Assert.Equal(365, dtRef.Rows.Count)
        ' Row 59 is 1 March: 31 + 28 rows precede it, counting from 0.
        Assert.Equal("01/03", dtRef.Rows(59)(0))
        Assert.Equal("0.833", dtRef.Rows(364)(1))
        Dim Row = ZmanRow("Sunrise/0/-0.833/Unchecked/False/0")
        Dim Plain = LocalHours(G, Row, TP, #3/1/2024#)
        Special_altitude_Sunrise_Sunset = True
        Try
            ' With the default 0.833 altitude, turning the flag on changes nothing.
            Assert.Equal(Plain, LocalHours(G, Row, TP, #3/1/2024#), 4)
            dtRef.Rows(59)(1) = "5"
            ' A 5° entry on 1 March moves sunrise earlier by 15–30 minutes.
            Assert.InRange(Plain - LocalHours(G, Row, TP, #3/1/2024#), 0.25, 0.5)
        Finally
            Special_altitude_Sunrise_Sunset = False
            dtRef.Rows.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub File_Helpers_Work_On_Local_Files()
        OpenGate()
        Dim Src = PathOf("my file.txt")
        SaveUnicodeTextFile(Src, "שלום")
        Assert.True(FileExist(Src))
        Assert.False(FileExist(PathOf("none.txt")))
        Assert.True(DirExist(Folder))
        Assert.Equal(".txt", Ext(Src))
        Assert.Equal("my file.txt", FileNameOnly(Src))
        Dim Renamed = ReplaceSpaceWith_(Src)
        ' The file is renamed on disk and the new path returned.
        Assert.Equal(PathOf("my_file.txt"), Renamed)
        Assert.True(FileExist(Renamed))

        Dim Target = PathOf("sub")
        IO.Directory.CreateDirectory(Target)
        CopyFileToSelectDir(Renamed, Target)
        Assert.True(FileExist(IO.Path.Combine(Target, "my_file.txt")))
        Dim Current = Environment.CurrentDirectory
        Try
            ' FileList is run inside Try so the current directory can be restored in Finally.
            Assert.Equal({"my_file.txt"}, FileList(Target, "txt"))
        Finally
            Environment.CurrentDirectory = Current
        End Try

        ' The third argument is False here; the next test relies on its default.
        Assert.True(DownloadFile_To(New Uri(Renamed).AbsoluteUri, PathOf("copy.txt"), False))
        Assert.Equal("שלום" & vbCrLf, OpenUnicodeTextFile(PathOf("copy.txt")))
        Assert.NotEmpty(ListAllDrives())
        ' Hours use the 12-hour clock without a marker, so 15:04 becomes 03:04.
        Assert.Equal("Jan-02-2024 03:04:05", ConvertDateToString(#1/2/2024 3:04:05 PM#))
    End Sub

    <Fact>
    Public Sub Download_Shows_Its_Progress_Window_By_Default()
        OpenGate()
        Dim Src = PathOf("source.txt")
        SaveUnicodeTextFile(Src, "שלום")
        Assert.True(DownloadFile_To(New Uri(Src).AbsoluteUri, PathOf("from_file.txt")))
        Assert.Equal("שלום" & vbCrLf, OpenUnicodeTextFile(PathOf("from_file.txt")))

        ' Binding port 0 gets a free port from the system, which is then released for the
        ' HttpListener.
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Address = "http://127.0.0.1:" & CType(Free.LocalEndpoint, Net.IPEndPoint).Port & "/"
        Free.Stop()
        Using Server As New Net.HttpListener
            Server.Prefixes.Add(Address)
            Server.Start()
            ' The task answers exactly one request with the file's bytes.
            Dim Serve = Threading.Tasks.Task.Run(Sub()
                                                     Dim C = Server.GetContext
                                                     Dim Bytes = IO.File.ReadAllBytes(Src)
                                                     C.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                                                     C.Response.Close()
                                                 End Sub)
            Assert.True(DownloadFile_To(Address & "source.txt", PathOf("from_server.txt")))
            ' Waiting lets the response finish before the listener is disposed.
            Serve.Wait()
        End Using
        Assert.Equal("שלום" & vbCrLf, OpenUnicodeTextFile(PathOf("from_server.txt")))
    End Sub

    <Fact>
    Public Sub Table_Helpers_Insert_Add_Swap_And_Copy()
        OpenGate()
        Dim Dt As New DataTable
        Dt.Columns.Add("ID")
        Dt.Columns.Add("Name")
        Dt.Rows.Add("1", "א")
        Dt.Rows.Add("15", "ב")
        Dim DV = Dt.DefaultView
        Assert.Equal("0", NewID(-1, DV, "ID"))
        ' Inserting after row 0 returns 12 and also rewrites row 0's ID from 1 to 10.
        Assert.Equal("12", NewID(0, DV, "ID"))
        Assert.Equal("10", Dt.Rows(0)("ID"))
        ' At the last row the new ID is the last ID plus one.
        Assert.Equal("16", NewID(1, DV, "ID"))
        ' Four integer digits and two decimals.
        Assert.Equal("0012.50", Id_Format(12.5))

        AddColumnToTable(Dt, "Num", GetType(Integer), 7)
        ' A second column with an existing name is ignored, and the first's default 7 fills every
        ' row.
        AddColumnToTable(Dt, "Num", GetType(String), "x")
        Assert.Equal(7, Dt.Rows(1)("Num"))
        SwapDataTableRows(Dt.Rows(0), Dt.Rows(1), 2)
        Assert.Equal("ב", Dt.Rows(0)("Name"))
        Assert.Equal("15", Dt.Rows(0)("ID"))

        ' Row 0 of the array holds the column names and data starts at row 1, so the swapped first
        ' row's Name sits at (2, 1) below.
        Dim Arr = convertDataTableToDataArray(Dt)
        Assert.Equal(3, Arr.GetLength(0))
        Assert.Equal("Num", Arr(0, 2))
        Assert.Equal("א", Arr(2, 1))
    End Sub
End Class
