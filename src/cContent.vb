''' <summary>
''' Builds display tables of zmanim (Jewish halachic day times) and calendar data: daily, weekly,
''' monthly, yearly and multi-location zmanim tables, plus tkufot, moladot, year facts and solar
''' astronomy figures. Most zmanim builders follow one path: check the key argument, derive the date
''' parts with NJDTHD or NJDTLD, build the columns from the displayed dtZmanim rows with
''' SetColumnsTable, then for each day set nSummer from SelDllClock, call CalculateZmanim and fill
''' one row with DataLineCaption. DataLineCaption, DataColumnCaption, DataLineString and סזקש read
''' UTtimeArr by dtZmanim row index, so each relies on the CalculateZmanim call for the wanted day
''' having run just before. The shared values SelDllClock, UTtimeArr, zalvaria and ShortTimeString
''' steer every builder. Long loops report progress through ProgressStage and end with a call whose
''' Visible is False.
''' </summary>
Public Class cContent
    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"

    ''' <summary>
    ''' Raised with Visible True while a long table is built (every 5th day, every 50th day, every
    ''' 30th day, once per month or once per day, depending on the builder) and once more with
    ''' Visible False when the table is done, so a listener can show and then hide a progress bar.
    ''' </summary>
    Public Event ProgressStage(ByVal value As Integer, ByVal Max As Integer, ByVal Visible As Boolean)

    ''' <summary>
    ''' SelDllClock = cClock.Auto makes summer time be worked out per date with AutoSummerTime; any other
    ''' value is used directly as nSummer.
    ''' </summary>
    Public Property conSelClock As Byte
        Get
            Return SelDllClock
        End Get
        Set(value As Byte)
            ' The value is read afresh by every table builder each time it sets nSummer, so a
            ' change here affects all tables built afterwards, including calls already set up by
            ' the caller.
            SelDllClock = value
        End Set
    End Property

    ''' <summary>
    ''' Adds the label column first, then one column per dtZmanim row whose ZmanDisplay is true, in
    ''' row order. The k-th displayed zman therefore lands in column k, which is the same position
    ''' DataLineCaption writes through its JdRow counter; the two must walk dtZmanim in the same
    ''' order for values to match headers.
    ''' </summary>
    Private Sub SetColumnsTable(ByRef DT As DataTable, ByVal dtZmanim As DataTable, ByVal Column_0_Name As String)
        Dim bSr As Byte ' Zman Data Row Index 
        Dim BSrDT As Integer = 0 ' DataTable Zman Row Index
        With DT
            .Columns.Add(Column_0_Name)
            BSrDT = .Columns.Count
            ' With no zmanim rows the table keeps just the label column, and DataLineCaption
            ' likewise writes nothing.
            If dtZmanim.Rows.Count = 0 Then Exit Sub
            For bSr = 0 To dtZmanim.Rows.Count - 1
                ' ZmanDisplay is converted to Boolean implicitly, so the field must hold a value
                ' that converts, such as True or False.
                If dtZmanim.Rows(bSr)("ZmanDisplay") Then
                    Dim Long_Name As String = "", Short_Name As String = ""
                    Dim Alter_Name As String = ""

                    ' LongTo3Advance fills the three name variants through its ByRef arguments;
                    ' they start out empty so any it leaves untouched stay empty in the header.
                    LongTo3Advance(dtZmanim.Rows(bSr)("ZmanName").ToString, Alter_Name, Short_Name, Long_Name)
                    ' Straight apostrophes become the Hebrew geresh in all three variants, the
                    ' same substitution the daily tables make on zman names.
                    Long_Name = Long_Name.Replace("'", "׳")
                    Short_Name = Short_Name.Replace("'", "׳")
                    Alter_Name = Alter_Name.Replace("'", "׳")
                    ' The header is three trimmed lines: long, short, then alternate name. Two
                    ' zmanim with the same three variants would produce the same text.
                    Dim Value As String = Trim(Long_Name) & vbNewLine & Trim(Short_Name) & vbNewLine & Trim(Alter_Name)
                    ' Column names must be unique within a DataTable, so Add throws on a repeat;
                    ' each failure appends one "*" and retries. Example: three displayed rows that
                    ' all yield "X" become columns "X", "X*" and "X**".
                    While True
                        Try
                            .Columns.Add(Value)
                        Catch ex As Exception
                            Value = Value & "*"
                            Continue While
                        End Try
                        Exit While
                    End While
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Produces a two-column name/time table for one day. CalculateZmanim runs once for NJD, then
    ''' every displayed dtZmanim row becomes a row, even when its time is zero. Summer time here is
    ''' worked out from NJD itself, not from each zman's own time as Content_DailyTimes does.
    ''' </summary>
    Public Function Content_DailyTimes_For_Website(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal dtZmanim As DataTable, ByVal TextLanguage As Byte, ByVal dtLocations As DataTable, ByVal Password As Long) As System.Data.DataTable
        Dim DT As New DataTable
        Dim Zr As Short

        ' Any other key, or a missing dtZmanim table, makes the function return Nothing instead of
        ' a table.
        If Password <> &H10000000000 Then Return Nothing
        If dtZmanim Is Nothing Then Return Nothing
        ' The table name begins with a space and a connecting word, so a caller can append it
        ' after its own caption text.
        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = " for " & TP.EngName Else DT.TableName = " ל" & TP.HebName
        CalculateZmanim(NJD, dtZmanim, TP, dtLocations, -1)

        With DT
            If TextLanguage <> cLanguage.Hebrew Then
                .Columns.Add("Name") : .Columns.Add("Time")
            Else
                .Columns.Add("שם") : .Columns.Add("זמן")
            End If
            ' JdRow starts at -1 and is raised before each Rows.Add, so it always equals the index
            ' of the row just added.
            Dim JdRow As Short = -1
            For Zr = 0 To dtZmanim.Rows.Count - 1
                Dim SP As CSS.PlaceProperties = TP
                ' SpecialLoaction is compared as the text "True"; such rows take their place from
                ' the row's Hebrew and Region fields instead of TP.
                If dtZmanim.Rows(Zr)("SpecialLoaction").ToString = "True" Then SP = NameToLocationProperties(dtZmanim.Rows(Zr)("Hebrew"), dtZmanim.Rows(Zr)("Region").ToString, False, dtLocations)
                ' SP is a fresh copy of TP or of the looked-up place each pass, so setting nSummer
                ' here never changes TP.
                If SelDllClock = cClock.Auto Then SP.nSummer = AutoSummerTime(NJD, SP) Else SP.nSummer = SelDllClock

                If dtZmanim.Rows(Zr)("ZmanDisplay") Then
                    JdRow += 1 : .Rows.Add()
                    ' ZmanName is read as Object, so Replace is late bound; apostrophes are turned
                    ' into the Hebrew geresh as in SetColumnsTable.
                    .Rows(JdRow)(0) = dtZmanim.Rows(Zr)("ZmanName").Replace("'", "׳"c)
                    Dim Detailes As String = dtZmanim.Rows(Zr)("Details").ToString
                    ' UTtimeArr(Zr) is read by the same index as the dtZmanim row, which relies on
                    ' the CalculateZmanim call above for NJD.
                    .Rows(JdRow)(1) = JdToZman(UTtimeArr(Zr), SP, dtZmanim.Rows(Zr)("ViewOption"), dtZmanim.Rows(Zr)("Lang"), "אשכנז", Detailes)
                End If
            Next
        End With

        Return DT
    End Function

    ''' <summary>
    ''' Builds the main daily zmanim table: name, time, an ID column, and an optional Add24H column.
    ''' A row is made only for a displayed zman whose time is neither 0 nor JdNoView and whose
    ''' formatted text is not blank, so rows can be skipped and the ID column is what ties each
    ''' output row back to its dtZmanim index.
    ''' </summary>
    Public Function Content_DailyTimes(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal dtZmanim As DataTable, _
                            ByVal TextLanguage As Byte, ByVal dtLocations As DataTable, ByVal Password As Long, _
                            Optional ByVal Add24H As Boolean = False, Optional ByVal AddDay As Boolean = False) As System.Data.DataTable
        Dim DT As New DataTable
        Dim Zr As Short

        ' Any other key, or a missing dtZmanim table, makes the function return Nothing.
        If Password <> &H10000000000 Then Return Nothing
        If dtZmanim Is Nothing Then Return Nothing
        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = TP.EngName Else DT.TableName = TP.HebName
        CalculateZmanim(NJD, dtZmanim, TP, dtLocations, -1)

        With DT
            If TextLanguage <> cLanguage.Hebrew Then
                .Columns.Add("Name") : .Columns.Add("Time")
            Else
                .Columns.Add("שם") : .Columns.Add("זמן")
            End If
            ' ID holds Zr, the dtZmanim row index, because skipped zmanim break the one-to-one
            ' order between output rows and source rows.
            .Columns.Add("ID")
            If Add24H Then .Columns.Add("Add24H")
            Dim JdRow As Short = -1
            For Zr = 0 To dtZmanim.Rows.Count - 1
                Dim R As DataRow = dtZmanim.Rows(Zr)
                Dim SP As CSS.PlaceProperties = TP
                If R("SpecialLoaction").ToString = "True" Then SP = NameToLocationProperties(R("Hebrew").ToString, R("Region").ToString, False, dtLocations)
                If R("ZmanDisplay") Then
                    ' Times equal to 0 or JdNoView produce no row.
                    If UTtimeArr(Zr) <> 0 And UTtimeArr(Zr) <> JdNoView Then
                        Dim Detailes As String = R("Details").ToString
                        Dim RoundStr As String = R("RoundRule").ToString
                        ' nSummer is worked out from the zman's own time rather than NJD, so a
                        ' zman that falls on the other side of a clock change gets that side's
                        ' offset.
                        If SelDllClock = cClock.Auto Then SP.nSummer = AutoSummerTime(UTtimeArr(Zr), SP) Else SP.nSummer = SelDllClock
                        Dim Text As String = R("Text").ToString
                        ' A non-empty Text field becomes a prefix followed by one space; an empty
                        ' one adds nothing.
                        If Text <> "" Then Text = Text & " "
                        Dim Zman As String = Text & JdToZman(UTtimeArr(Zr), SP, R("ViewOption"), R("Lang"), "אשכנז", Detailes, RoundStr)

                        Dim DayByName As String = ""
                        ' Wd is the weekday of the zman in local time (zone plus summer); the name
                        ' variants below treat 6 and 7 apart from 1 to 5.
                        Dim Wd As Short = JdToDay(UTtimeArr(Zr), SP.nTimeZone + SP.nSummer)
                        ' With AddDay the row name gets " יום " followed by Gim of the weekday
                        ' number; the variants below decide whether it is used.
                        If AddDay Then DayByName = " יום " & Gim(Wd)
                        Dim Add24H_Time As String = ""

                        If Add24H Then
                            ' The 24-hour form swaps every "12" in ViewOption for "24", for
                            ' example "Time/12h Closest minute" becomes "Time/24h Closest minute";
                            ' any other "12" in the option text would be swapped too.
                            Dim ViewOpt As String = dtZmanim.Rows(Zr)("ViewOption")
                            ViewOpt = ViewOpt.Replace("12", "24")
                            Add24H_Time = Text & JdToZman(UTtimeArr(Zr), SP, ViewOpt, R("Lang"), "אשכנז", Detailes, RoundStr)
                        End If
                        ' A zman that formats to only spaces is dropped here even though its time
                        ' passed the 0 and JdNoView test above.
                        If Zman.Trim <> "" Then
                            JdRow += 1 : .Rows.Add()
                            .Rows(JdRow).Item("ID") = Zr

                            ' A comma-separated ZmanName holds weekday variants. One part is used
                            ' as is. With two parts, weekdays 6 and 7 show the first part without
                            ' the day name and others add DayByName. With three parts, weekdays 1
                            ' to 5 take the first part plus DayByName, 6 the second and 7 the
                            ' third; for example "A,B,C" on weekday 6 shows "B". Four or more
                            ' parts leave the name cell empty.
                            Dim s() As String = Split(R("ZmanName").Replace("'", "׳"c), ",")
                            Select Case s.Length
                                Case 1 : .Rows(JdRow)(0) = s(0)
                                Case 2
                                    Select Case Wd
                                        Case 6, 7 : .Rows(JdRow)(0) = s(0).Trim
                                        Case Else : .Rows(JdRow)(0) = s(0).Trim & DayByName
                                    End Select

                                Case 3
                                    Select Case Wd
                                        Case 1 To 5 : .Rows(JdRow)(0) = s(0).Trim & DayByName
                                        Case 6 : .Rows(JdRow)(0) = s(1).Trim
                                        Case 7 : .Rows(JdRow)(0) = s(2).Trim
                                    End Select
                            End Select
                            .Rows(JdRow)(1) = Zman
                            If Add24H Then .Rows(JdRow)("Add24H") = Add24H_Time
                            ' When zalvaria is set, a zman whose time and name both equal the
                            ' previous dtZmanim row is marked with "*". The previous row is
                            ' compared even if it is not displayed.
                            If zalvaria Then
                                If Zr > 0 Then
                                    If UTtimeArr(Zr) = UTtimeArr(Zr - 1) Then
                                        If dtZmanim.Rows(Zr)("ZmanName") = dtZmanim.Rows(Zr - 1)("ZmanName") Then
                                            ' The "*" is appended to the time already stored in
                                            ' column 1, marking the repeat without adding a row.
                                            DT.Rows(JdRow)(1) += "*"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                R = Nothing
            Next
        End With

        Return DT
    End Function

    ''' <summary>
    ''' Builds one row per day of the Hebrew month containing NJD, with a day column and one column
    ''' per displayed zman. Each day's JD is noon of that Hebrew date; summer time is reset per day,
    ''' and CalculateZmanim then DataLineCaption fill the row.
    ''' </summary>
    Public Function Content_HebrewMonth(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, _
                                ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As DataTable
        Dim DT As New DataTable
        Dim Dy, ed As Short, Day_NJD As Double, Mm, Yy As Short, Hrs As Single
        Dim SumerName As String = "", LineNameStr As String = ""

        ' Any key but the expected one returns Nothing.
        If Password <> &H4000000000000 Then Return Nothing
        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, Hrs)
        ' Non-Hebrew titles use the month name from HebMonthNameFrench and the year as digits;
        ' Hebrew titles use Gim for the year.
        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = HebMonthNameFrench(Yy, Mm) & Str(Yy) & " " & TP.EngName _
        Else DT.TableName = HebMonthNameHeb(Yy, Mm) & " " & Gim(Yy) & " " & TP.HebName

        ' Yiddish shares the Hebrew label for the day column; every other language gets the spaced
        ' English word.
        If TextLanguage = cLanguage.Hebrew Or TextLanguage = cLanguage.Yiddish Then LineNameStr = "י ו ם" Else LineNameStr = "D a y"
        SetColumnsTable(DT, dtZmanim, LineNameStr)

        ' ed is the length of the month and the last row index plus one; the day loop and the
        ' progress maximum both use it.
        ed = HebMonthDaysCount(Yy, Mm)
        For Dy = 1 To ed
            ' Progress is raised on every fifth day; a 30-day month reports at days 5, 10, 15, 20,
            ' 25 and 30.
            If Dy Mod 5 = 0 Then RaiseEvent ProgressStage(Dy, ed, True)
            DT.Rows.Add()
            ' Non-Hebrew rows show the day as a number; Hebrew rows show its Gim letters with the
            ' geresh removed.
            If TextLanguage <> cLanguage.Hebrew Then DT.Rows(Dy - 1)(0) = Dy _
            Else DT.Rows(Dy - 1)(0) = Replace(Gim(Dy, True), "׳", "")

            ' The offset used to find the day's JD is TP's zone plus the nSummer left by the
            ' previous day, or the caller's value on day 1; the line below then sets nSummer for
            ' the current day.
            Day_NJD = HebDateToJd(HebrewDate(Yy, Mm, Dy, 12), TP.nTimeZone + TP.nSummer)
            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(Day_NJD, TP) Else TP.nSummer = SelDllClock
            ' Only the first and last days are compared: if the clock name differs they are joined
            ' with " && ", for example "Winter Time && Summer Time". A month that changes and
            ' changes back shows a single name.
            If Dy = 1 Then SumerName = sSummerClockName(TP.nSummer, TextLanguage)
            If Dy = ed Then
                If SumerName <> sSummerClockName(TP.nSummer, TextLanguage) Then _
                    SumerName &= " && " & sSummerClockName(TP.nSummer, TextLanguage)
                DT.TableName &= " " & SumerName
            End If

            CalculateZmanim(Day_NJD, dtZmanim, TP, dtLocations, -1)
            ' Dy is passed as the line number, and DataLineCaption writes to row Dy - 1, the row
            ' added above.
            DataLineCaption(Dy, dtZmanim, TP, DT, TextLanguage, dtLocations, Day_NJD, ShortTimeString)
        Next
        RaiseEvent ProgressStage(0, ed, False)
        Return DT
    End Function

    ''' <summary>
    ''' Joins the Content_Daily_Privolia mode 3 table of every day of the year. Columns come from
    ''' the first day. Every later day starts with a separator row that holds that day's label and
    ''' the first day's other headers.
    ''' </summary>
    Public Function Content_HebrewYear_French(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, _
                         ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As DataTable
        ' Hy starts at 0 and is set by NJDTHD below; only Hy is used later from the date parts.
        Dim JD_NJD As Double, Mm As Integer, Hy As Short = 0, Mx As Integer, Dy As Short, Hm As Short, Hd As Short, Hrs As Single

        If Password <> &H40000000000000 Then Return Nothing
        Dim DT As New DataTable
        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Hy, Hm, Hd, Hrs)
        ' Mx is the number of months in year Hy and bounds both the month loop and the progress
        ' reports.
        Mx = GetMonthsInYear(Hy)
        Dim Arr() As String = {""}

        For Mm = 1 To Mx
            ' Progress is reported once per month, so a 13-month year reports 13 times before the
            ' final hiding call.
            RaiseEvent ProgressStage(Mm, Mx, True)

            For Dy = 1 To HebMonthDaysCount(Hy, Mm)
                ' TP.nSummer is never changed in this method, so every day is placed at noon with
                ' the caller's offset.
                JD_NJD = HebDateToJd(HebrewDate(Hy, Mm, Dy, 12), TP.nTimeZone + TP.nSummer)
                ' Passes the key that Content_Daily_Privolia checks; any other key makes it return
                ' Nothing.
                Dim dtDay As DataTable = Content_Daily_Privolia(JD_NJD, dtZmanim, dtLocations, &H4000000000000, 3)
                ' The first day of the first month defines the columns and fills Arr with its
                ' column names; every later day must have the same column count, which holds when
                ' all days are built from the same dtZmanim.
                If Mm = 1 And Dy = 1 Then
                    ReDim Arr(dtDay.Columns.Count - 1)
                    For I As Short = 0 To dtDay.Columns.Count - 1
                        DT.Columns.Add(dtDay.Columns(I).ColumnName)
                        Arr(I) = dtDay.Columns(I).ColumnName
                    Next
                End If
                If Not (Mm = 1 And Dy = 1) Then
                    ' Arr(0) is replaced by the current day's label column name while Arr(1)
                    ' onward keep the first day's headers, so each separator row reads as the
                    ' day's label followed by repeated zman headers.
                    Arr(0) = dtDay.Columns(0).ColumnName
                    DT.Rows.Add(Arr)
                End If

                For I As Short = 0 To dtDay.Rows.Count - 1
                    ' Each row of the day table is copied cell by cell as strings into a new row
                    ' of the year table, in the same column order.
                    Dim ArrLine(dtDay.Columns.Count - 1) As String
                    For j As Short = 0 To ArrLine.Length - 1
                        ArrLine(j) = dtDay.Rows(I)(j)
                    Next
                    DT.Rows.Add(ArrLine)
                Next
            Next
        Next
        ' Mx is passed as the maximum with Visible False to close the progress display.
        RaiseEvent ProgressStage(0, Mx, False)
        Return DT
    End Function

    ''' <summary>
    ''' Builds one row per day from 30 days before day 1 of month 1 of the year to 30 days past the
    ''' year's end. Each row is placed by adding whole days to Start_JD, and summer time,
    ''' CalculateZmanim and DataLineCaption are applied per day as in the monthly tables.
    ''' </summary>
    Public Function Content_HebrewYear(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, _
                        ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As DataTable
        Dim LineNameStr As String = "", Day_NJD As Double, Hm As Short = 0, Hd As Short, Yy As Short, Hrs As Single
        ' Any key but the expected one returns Nothing.
        If Password <> &H40000000000000 Then Return Nothing
        Dim DT As New DataTable

        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Yy, Hm, Hd, Hrs)
        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = Str(Yy) & " " & TP.EngName _
        Else DT.TableName = Gim(Yy, True) & " " & TP.HebName

        ' In automatic mode the title says both clocks apply; otherwise it names the clock from
        ' TP.nSummer at call time.
        If SelDllClock = cClock.Auto Then _
           If TextLanguage <> cLanguage.Hebrew Then DT.TableName &= " Summer & Winter Time" _
           Else DT.TableName &= " שעון קיץ וחורף" _
        Else DT.TableName &= " " & sSummerClockName(TP.nSummer, TextLanguage)

        If TextLanguage = cLanguage.Hebrew Or TextLanguage = cLanguage.Yiddish Then LineNameStr = "יום בשנה" Else LineNameStr = "day of Year"
        SetColumnsTable(DT, dtZmanim, LineNameStr)

        Dim Jr As Integer = 0
        ' Ye is the number of days in year Yy and sets the loop end and the progress maximum Ye +
        ' 70.
        Dim Ye As Short = YearDaysCount(Yy)
        Dim i As Short
        ' Start_JD is noon of day 1 of month 1 of year Yy; every row shares that time of day.
        Dim Start_JD As Double = HebDateToJd(HebrewDate(Yy, 1, 1, 12), TP.nTimeZone + TP.nSummer)
        ' For a 354-day year i runs from -30 to 384, giving 415 rows labelled -30 to -1 and then 1
        ' to 385, since non-negative i is shown as i + 1.
        For i = -30 To Ye + 30
            ' i Mod 50 is 0 only at 0, 50, 100 and so on, so the 30 rows before day 1 raise no
            ' progress.
            If i Mod 50 = 0 Then RaiseEvent ProgressStage(i, Ye + 70, True)
            DT.Rows.Add() : Jr += 1
            DT.Rows(Jr - 1)(0) = CType(i + If(i < 0, 0, 1), Short) ' adding 1 because there is no day zero
            Day_NJD = Start_JD + i
            ' nSummer is set after Day_NJD is known, so each day's zmanim use that day's clock.
            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(Day_NJD, TP) Else TP.nSummer = SelDllClock

            CalculateZmanim(Day_NJD, dtZmanim, TP, dtLocations, -1)
            ' Jr counts rows from 1, so DataLineCaption writes to row Jr - 1, the row just added.
            DataLineCaption(Jr, dtZmanim, TP, DT, TextLanguage, dtLocations, Day_NJD, ShortTimeString)
        Next
        RaiseEvent ProgressStage(0, Ye + 70, False)
        Return DT
    End Function

    ''' <summary>
    ''' Returns Nothing unless Pass matches the expected text; otherwise the Hebrew year of NJD,
    ''' found with TP.nTimeZone and no summer offset, is handed to DataNewViews.
    ''' </summary>
    Public Function Content_NewViews(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, _
                   ByVal TextLanguage As Byte, ByVal Pass As String) As System.Data.DataTable
        Dim HD As CSS.Hebrew_Date
        If Pass <> "NewViews987763234567zxcdfgds" Then Return Nothing
        HD = JdToHebDate(NJD, TP.nTimeZone)
        Return DataNewViews(HD.Year, TP, TextLanguage)
    End Function

    ''' <summary>
    ''' Uses the same text key as Content_NewViews and passes the Hebrew year and month of NJD,
    ''' found with TP.nTimeZone only, to DataBetterView.
    ''' </summary>
    Public Function Content_BetterViewData(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, _
                  ByVal TextLanguage As Byte, ByVal Pass As String) As System.Data.DataTable
        If Pass <> "NewViews987763234567zxcdfgds" Then Return Nothing
        Dim HD As CSS.Hebrew_Date = JdToHebDate(NJD, TP.nTimeZone)
        Return DataBetterView(HD.Year, HD.Month, TP, TextLanguage)
    End Function

    ''' <summary>
    ''' Builds one row per day for SomeDays consecutive days from NJD, optionally keeping only
    ''' weekday 7 and optionally dropping rows that have no time. Column names holding "\" are split
    ''' into a name and a first header row. It stops early and returns what it has when a special
    ''' location cannot be resolved.
    ''' </summary>
    Public Function Content_SomeDays(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, _
                        ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long, _
                        ByVal SomeDays As Integer, _
                        Optional ByVal onlyShabatot As Boolean = False, Optional ByVal ShowLinesWithoutTimes As Boolean = True) As System.Data.DataTable

        Dim EndHd As CSS.Hebrew_Date, Day_NJD As Double, Sd() As Short
        ReDim Sd(0 To 13)

        Dim DT As New DataTable
        Dim StartHD As CSS.Hebrew_Date, Day As Short, Mm As Short, Yy As Short, Hrs As Single

        ' Any key but the expected one returns Nothing.
        If Password <> &H2000000000000 Then Return Nothing
        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Day, Hrs)

        ' EndHd is taken from NJD + SomeDays before SomeDays is raised below, so for SomeDays of 0
        ' or 1 the title's end year still comes from the original value.
        EndHd = JdToHebDate(NJD + SomeDays, TP.nTimeZone)
        StartHD.Year = Yy : StartHD.Month = Mm : StartHD.Day = Day

        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = Str(Yy) & "-" & Str(EndHd.Year) & "_" & TP.EngName _
        Else DT.TableName = Gim(Yy) & "-" & Gim(EndHd.Year) & "_" & TP.HebName

        If SelDllClock = cClock.Auto Then _
           If TextLanguage <> cLanguage.Hebrew Then DT.TableName &= " Summer_Winter" _
           Else DT.TableName &= " קיץ_וחורף" _
        Else DT.TableName &= " " & sSummerClockName(TP.nSummer, TextLanguage)

        ' Fewer than two days are raised to two, so the table always asks for at least two days.
        If SomeDays <= 1 Then SomeDays = 2

        Dim LineNameStr As String = ""
        ' The first column header is "מס'" for Hebrew and Yiddish and "Num" otherwise.
        If TextLanguage = cLanguage.Hebrew Or TextLanguage = cLanguage.Yiddish Then LineNameStr = "מס'" Else LineNameStr = "Num"
        SetColumnsTable(DT, dtZmanim, LineNameStr)

        Dim iLines As Integer = 0
        Dim OneLineInColumn As Boolean = False
        ' A "\" in any header triggers an extra first row. Each column is renamed to the text
        ' before "\" and the row cell gets the text after it, with line breaks replaced by spaces;
        ' for example "Sunset\Shkia" becomes column "Sunset" with "Shkia" below it. Headers
        ' without "\" repeat their name in that row, and headers with two or more "\" keep their
        ' name and leave the cell empty.
        For J As Short = 0 To DT.Columns.Count - 1
            Dim C() As String = Split(DT.Columns(J).ColumnName, "\")
            If C.Length >= 2 Then OneLineInColumn = True
        Next
        If OneLineInColumn Then
            DT.Rows.Add() : iLines += 1
            For J As Short = 0 To DT.Columns.Count - 1
                Dim C() As String = Split(DT.Columns(J).ColumnName, "\")
                Select Case C.Length
                    Case 1 : DT.Columns(J).ColumnName = C(0).Trim.Replace(vbNewLine, " ") : DT.Rows(iLines - 1)(J) = C(0).Trim.Replace(vbNewLine, " ")
                    Case 2 : DT.Columns(J).ColumnName = C(0).Trim.Replace(vbNewLine, " ") : DT.Rows(iLines - 1)(J) = C(1).Trim.Replace(vbNewLine, " ")
                End Select
            Next
        End If
        Dim bAtLeastOneValueForTommorow As Boolean = False
        Dim ValueForTommorowStr As String = ""

        ' Day_NJD moves by whole days from NJD, so every day keeps NJD's time of day.
        For I As Integer = 1 To SomeDays : Day_NJD = NJD + I - 1
            If I Mod 30 = 0 Then RaiseEvent ProgressStage(I, SomeDays, True)
            ' The weekday test uses TP's current offset, which is the nSummer left by the previous
            ' kept day.
            If Not onlyShabatot Or JdToDay(Day_NJD, TP.nTimeZone + TP.nSummer) = 7 Then
                DT.Rows.Add()
                iLines += 1
                If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(Day_NJD, TP) Else TP.nSummer = SelDllClock
                CalculateZmanim(Day_NJD, dtZmanim, TP, dtLocations, -1)
                ' The number column holds iLines, which counts the header row when one was added,
                ' so the first day is then numbered 2.
                DT.Rows(iLines - 1)(0) = iLines
                ' The last two ByRef arguments collect lookup errors for special-location zmanim
                ' across the days built so far.
                DataLineCaption(iLines, dtZmanim, TP, DT, TextLanguage, dtLocations, Day_NJD, ShortTimeString, bAtLeastOneValueForTommorow, ValueForTommorowStr)

                If bAtLeastOneValueForTommorow Then
                    ' The first unresolved location shows the collected names in a message box and
                    ' ends the loop, so the returned table holds only the days built so far.
                    MsgBox(ValueForTommorowStr, MsgBoxStyle.Critical, "LocationNameErr") : Exit For
                End If

                If Not ShowLinesWithoutTimes Then
                    ' A row with no time is removed and iLines is lowered, so the next day reuses
                    ' the same row index and number and the numbering stays unbroken.
                    If Not HasTimeInDataRow(DT.Rows(iLines - 1)) Then
                        DT.Rows.RemoveAt(iLines - 1) : iLines -= 1
                    End If
                End If
            End If
        Next
        RaiseEvent ProgressStage(0, 1, False)
        Return DT
    End Function

    ''' <summary>
    ''' Builds one row per civil day of the civil year containing NJD, labelled day/month and filled
    ''' with that day's zmanim. Each day is placed at noon and gets its own summer setting.
    ''' </summary>
    Public Function Content_GregorianYear(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, _
                    ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As DataTable
        Dim DT As New DataTable
        Dim LD_NJD As Double, LineNameStr As String = "", Dy As Short, Mm As Short, Yy As Short, Hrs As Single

        ' Any key but the expected one returns Nothing.
        If Password <> &H20000000000000 Then Return Nothing
        NJDTLD(NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, Hrs)
        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = Str(Yy) & " " & TP.EngName _
        Else DT.TableName = "שנת " & Yy.ToString & " " & TP.HebName


        If SelDllClock = cClock.Auto Then If TextLanguage <> cLanguage.Hebrew Then DT.TableName &= " Summer & Winter Time" _
                        Else DT.TableName &= " שעון קיץ וחורף" _
        Else DT.TableName &= " " & sSummerClockName(TP.nSummer, TextLanguage)

        If TextLanguage = cLanguage.Hebrew Or TextLanguage = cLanguage.Yiddish Then LineNameStr = "יום" & vbNewLine & "וחודש" & vbNewLine Else LineNameStr = "Day" & vbNewLine & "and" & vbNewLine & "Month"
        SetColumnsTable(DT, dtZmanim, LineNameStr)

        ' Cyc fixes the month loop at 12 and is also the progress maximum.
        Dim Cyc As Integer = 12

        Dim iRow As Integer = 0
        For Mm = 1 To Cyc
            RaiseEvent ProgressStage(Mm, Cyc, True)
            Dim Mx As Short = MonthDays(Yy, Mm)
            For Dy = 1 To Mx
                DT.Rows.Add() : iRow += 1
                ' The label pads the day to two digits and adds the English month name, for
                ' example day 5 of month 3 gives "05/" followed by LmonthNameEng(3).
                DT.Rows(iRow - 1)(0) = Format(Dy, "00") & "/" & LmonthNameEng(Mm)
                ' LD_NJD is computed for hour 12 using the nSummer left by the previous day; the
                ' line below then sets this day's value.
                LDTNJD(LD_NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, 12)
                If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(LD_NJD, TP) Else TP.nSummer = SelDllClock

                CalculateZmanim(LD_NJD, dtZmanim, TP, dtLocations, -1)
                DataLineCaption(iRow, dtZmanim, TP, DT, TextLanguage, dtLocations, LD_NJD, ShortTimeString)
            Next
        Next
        RaiseEvent ProgressStage(0, Cyc, False)
        Return DT
    End Function

    ''' <summary>
    ''' Builds a year table by sampling one day per week from day 1 of month 1: each sample is a
    ''' header row with that day's column names, the day's location rows, then an empty row. Tp,
    ''' place 0, is used only to find the year.
    ''' </summary>
    Public Function Content_Yearly_Chabad(ByVal NJD As Double, ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As System.Data.DataTable
        Dim YearStartDate As Double, YearLastDate As Double, Ye As Short, Yo As Short, Mo As Short, Td As Short
        Dim DT As New DataTable, Hrs As Single
        Dim Tp As CSS.PlaceProperties = PlaceDataByNumber(0)
        NJDTHD(NJD, Tp.nTimeZone, Tp.nSummer, Yo, Mo, Td, Hrs)

        ' The same key must be passed to Content_Daily_Chabad, which checks it again and returns
        ' Nothing otherwise.
        Static Finish_Construction_Key As Long = &H4000000000000
        If Password <> Finish_Construction_Key Then Return Nothing

        ' Ye is the year length; the week loop below runs past it.
        Ye = YearDaysCount(Yo)
        YearStartDate = HebDateToJd(HebrewDate(Yo, 1, 1, 12), Tp.nTimeZone + Tp.nSummer)
        YearLastDate = YearStartDate

        ' The first day's table is used only for its column count; the year table's columns keep
        ' default names because the real headers go into each block's first row.
        Dim OriginalDayDT As DataTable = Content_Daily_Chabad(YearLastDate, dtZmanim, dtLocations, Password)

        Dim Cn As Short
        For Cn = 0 To OriginalDayDT.Columns.Count - 1
            DT.Columns.Add()
        Next
        Dim RowIndex As Integer = 0
        ' Dy steps by 7 up to Ye + 7; for a 354-day year that is 0, 7, up to 357, giving 52 weekly
        ' blocks.
        For Dy As Short = 0 To Ye + 7 Step 7
            YearLastDate = YearStartDate + Dy
            Dim dtDay As DataTable = Content_Daily_Chabad(YearLastDate, dtZmanim, dtLocations, Password)
            DT.Rows.Add()
            For II As Short = 0 To dtDay.Columns.Count - 1
                ' The header row copies the day table's column names, whose first entry is that
                ' day's parasha text.
                DT.Rows(RowIndex)(II) = dtDay.Columns(II).ColumnName
            Next
            RowIndex += 1
            For J As Short = 0 To dtDay.Rows.Count - 1
                DT.Rows.Add()
                For I As Short = 0 To dtDay.Columns.Count - 1
                    DT.Rows(RowIndex)(I) = dtDay.Rows(J)(I)
                Next
                RowIndex += 1
            Next
            ' The empty row is added only to separate blocks; RowIndex moves past it so the next
            ' header starts after it.
            DT.Rows.Add()
            RowIndex += 1
        Next
        Return DT
    End Function

    ''' <summary>
    ''' Builds a one-day table with one row per location whose Chabad field is "*", sorted by Hebrew
    ''' name. Each location's zmanim are calculated for the shifted NJD with that location's own
    ''' summer setting.
    ''' </summary>
    Public Function Content_Daily_Chabad(ByVal NJD As Double, ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As System.Data.DataTable
        Dim HD As CSS.Hebrew_Date, Mm As Short, Dy As Short, Hy As Short, Hrs As Single
        Dim DT As New DataTable

        Static Finish_Construction_Key As Long = &H4000000000000
        ' Any key but the expected one returns Nothing.
        If Password <> Finish_Construction_Key Then Return Nothing

        ' Tp, place 17, is used only to find the Hebrew date and hour of NJD.
        Dim Tp As CSS.PlaceProperties = PlaceDataByNumber(17)
        With dtLocations.DefaultView
            ' This changes the shared DefaultView of dtLocations, so the filter and sort stay in
            ' force for the caller and for later methods that read that view.
            .Sort = "Hebrew" : .RowFilter = "Chabad = '*'"
        End With

        NJDTHD(NJD, Tp.nTimeZone, Tp.nSummer, Hy, Mm, Dy, Hrs)
        HD.Year = Hy : HD.Month = Mm : HD.Day = Dy
        ' Moves NJD by half a day minus Hrs hours; with Hrs = 2 that is 0.5 - 0.0833 = 0.4167 days.
        NJD += 0.5 - Hrs / 24
        Dim DayDate As Date = JdToDate(NJD, 0)
        DT.TableName = DateToHebDateStr(DayDate, cLanguage.Hebrew)
        Dim s As String = ""
        ' The parasha is read twice with the flag False and True; when they differ the header
        ' shows the first and then ", בחו"ל " with the second, and "---" when both are empty.
        Dim s0 As String = Parasha(HebrewDate(Hy, Mm, Dy, 12), False)
        Dim s1 As String = Parasha(HebrewDate(Hy, Mm, Dy, 12), True)
        s = s0
        If s1 <> s0 Then s &= ", בחו""ל " & s1
        If s = "" Then s = "---"
        SetColumnsTable(DT, dtZmanim, s)

        Dim i As Short
        For i = 0 To dtLocations.DefaultView.Count - 1
            DT.Rows.Add()
            Dim L As CSS.PlaceProperties = LocationByRowView(dtLocations.DefaultView(i))

            ' L is a new PlaceProperties from LocationByRowView, so setting nSummer here affects
            ' only this row.
            If SelDllClock = cClock.Auto Then L.nSummer = AutoSummerTime(NJD, L) Else L.nSummer = SelDllClock
            Dim SumerName As String = ""
            ' nSummer 0 adds "(ח)", 1 adds "(ק)", and any other value adds nothing.
            Select Case L.nSummer
                Case 0 : SumerName = "(ח)"
                Case 1 : SumerName = "(ק)"
            End Select
            ' The text "Aישראל, " is removed from the Hebrew name before the clock mark is added.
            DT.Rows(i)(0) = L.HebName.Replace("Aישראל, ", "") & " " & SumerName
            CalculateZmanim(NJD, dtZmanim, L, dtLocations, -1)
            ' i + 1 is the one-based line number, matching row i added above.
            DataLineCaption(i + 1, dtZmanim, L, DT, cLanguage.Hebrew, dtLocations, NJD, ShortTimeString)
        Next
        Return DT
    End Function

    ''' <summary>
    ''' Copies one location row into a new PlaceProperties; nSummer is left at its default, so
    ''' callers set it. Val turns empty or non-numeric text into 0, so a blank height or
    ''' candle-lighting time becomes 0.
    ''' </summary>
    Public Function LocationByRowView(ByVal DRV As DataRowView) As CSS.PlaceProperties
        Dim Pp As New CSS.PlaceProperties
        With Pp
            .EngName = DRV("English").ToString
            .HebName = DRV("Hebrew").ToString
            .iHeight = Val(DRV("PlaceHeight").ToString)
            .ConsiderHeightOnSunset = DRV("Consider_Height_On_Sunset")
            .Candle_Light_Time = Val(DRV("Candle_Light_Time").ToString)
            .nLatitude = Val(DRV("Latitude"))
            .nLongitude = Val(DRV("Longitude"))
            .nTimeZone = Val(DRV("TimeZone"))
            .sRegion = DRV("Region")
        End With
        Return Pp
    End Function

    ''' <summary>
    ''' Builds a one-day table for a fixed list of places chosen by Mode: Mode 0 uses a longer list,
    ''' Mode 3 a shorter one. Each pair in Txt is a place name and region, looked up with
    ''' NameToLocationProperties and given its own summer setting before the zmanim are calculated.
    ''' </summary>
    Public Function Content_Daily_Privolia(ByVal NJD As Double, ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long, ByVal Mode As Byte) As System.Data.DataTable
        Dim HD As CSS.Hebrew_Date, Mm As Short, Dy As Short, Hy As Short, Hrs As Single
        Dim DT As New DataTable
        Static Finish_Construction_Key As Long = &H4000000000000
        ' Any key but the expected one returns Nothing; Content_HebrewYear_French passes this key
        ' for each day.
        If Password <> Finish_Construction_Key Then Return Nothing

        Dim Tp As CSS.PlaceProperties = PlaceDataByNumber(17)
        ' Modes other than 0 and 3 keep this two-item array, one pair, so the table gets a single
        ' row.
        Dim Txt() As String = {"", ""}
        Select Case Mode
            ' Txt is a flat list of pairs: entry 2i is the place name and entry 2i + 1 its region.
            Case 0 : Txt = {"Antwerp", "Europe", "Arosa", "Europe", "Baltimore", "US", "Berlin", "Europe", "Boston", "US", "Bournemouth", "Europe", "Chicago", "US", _
                 "Cincinnati", "US", "Cleveland", "US", "Davos", "Europe", "Detroit", "US", "Glasgow", "Europe", "Haifa", "Israel", "Jerusalem", "Israel", _
                 "Johannesburg", "Else", "Lakewood", "US", "Leeds", "Europe", "London", "Europe", "Los Angeles", "US", "Manchester", "Europe", "Marseille", "Europe", _
                 "Melbourne", "Australasia", "Miami", "US", "Montreal", "Canada", "New York", "US", _
                  "Paris", "Europe", "Philadelphia", "US", "Pittsburgh", "US", "St. Louis", "US", "Sydney", "Australasia", "Tel Aviv", "Israel", "Toronto", "Canada", "Tyneside", "Europe", "Zurich", "Europe"}
            Case 3 : Txt = {"Jerusalem", "Israel", "Tel Aviv", "Israel", "Ashdod", "Israel", "Haifa", "Israel", "Paris", "Europe", "Lyon", "Europe", "Marseille", "Europe", "London", "Europe", "Manchester", "Europe", "Gateshead", "Europe", "Antwerp", "Europe"}
        End Select

        NJDTHD(NJD, Tp.nTimeZone, Tp.nSummer, Hy, Mm, Dy, Hrs)
        HD.Year = Hy : HD.Month = Mm : HD.Day = Dy
        ' As in Content_Daily_Chabad, NJD moves by half a day minus Hrs hours before the date and
        ' zmanim are worked out.
        NJD += 0.5 - Hrs / 24
        Dim DayDate As Date = JdToDate(NJD, 0)
        DT.TableName = DateToHebDateStr(DayDate, cLanguage.Hebrew)
        Dim s As String = ""
        ' The weekday uses only Tp's zone, without its summer offset.
        Dim Wd As Short = JdToDay(NJD, Tp.nTimeZone)
        Select Case Mode
            Case 0
                ' Mode 0 heads the table with the parasha on weekday 7 and with the day's
                ' description on other days.
                If Wd = 7 Then s = Parasha(HebrewDate(Hy, Mm, Dy, 12), True) _
                Else s = HebDayDescription(HebrewDate(Hy, Mm, Dy, 12), Wd, True)
            Case 3
                ' Mode 3 heads the table with the French weekday, the Hebrew day and French month
                ' name, and the civil day and French month name, each part separated by "/".
                s = WeekDayNameLang(Wd, cLanguage.French) & "/"
                s &= Dy.ToString & " " & HebMonthNameFrench(Hy, Mm) & "/"
                Dim dt1 As Date = JdToDate(NJD, Tp.nTimeZone)
                s &= dt1.Day.ToString & " " & LangLoaziMonthName(dt1.Month, cLanguage.French)
        End Select
        If s = "" Then s = "---"
        SetColumnsTable(DT, dtZmanim, s)


        Dim i As Short
        ' The upper bound is (Txt.Length - 2) / 2; the 22-item Mode 3 list gives 10, so i runs 0
        ' to 10 and makes 11 rows.
        For i = 0 To CType((Txt.Length - 2) / 2, Short)
            DT.Rows.Add()
            Dim Sname As String = Txt(2 * i)
            Dim Rname As String = Txt(2 * i + 1)
            Dim bError As Boolean = False
            Dim sErrList As String = ""
            ' The extra arguments return an error flag and list, which this method does not read.
            Dim L As CSS.PlaceProperties = NameToLocationProperties(Sname, Rname, False, dtLocations, True, bError, sErrList)
            ' Column 0 shows the English name returned by the lookup, not the name in Txt.
            DT.Rows(i)(0) = L.EngName
            If SelDllClock = cClock.Auto Then L.nSummer = AutoSummerTime(NJD, L) Else L.nSummer = SelDllClock
            If L.EngName = "London" Then L.EngName = L.EngName
            CalculateZmanim(NJD, dtZmanim, L, dtLocations, -1)
            DataLineCaption(i + 1, dtZmanim, L, DT, cLanguage.Hebrew, dtLocations, NJD, ShortTimeString)
        Next
        Return DT
    End Function

    ''' <summary>
    ''' Builds one row per weekday, 1 to 7, of the week that holds NJD, labelled with the weekday
    ''' name. Each day gets its own summer setting before its zmanim are calculated.
    ''' </summary>
    Public Function Content_Weekly(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, _
                        ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As System.Data.DataTable
        Dim HD As CSS.Hebrew_Date, Mm As Short, Dy As Short, Yy As Short, Hrs As Single
        Dim DT As New DataTable

        ' Any key but the expected one returns Nothing.
        If Password <> &H20000000000000 Then Return Nothing

        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, Hrs)
        HD.Year = Yy : HD.Month = Mm : HD.Day = Dy
        ' The parasha in the title depends on IsChool(TP), the same flag used elsewhere to choose
        ' diaspora variants.
        Dim s As String = Parasha(HD, IsChool(TP))
        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = " Parasha " & s & " - by " : DT.TableName &= " for " & TP.EngName Else DT.TableName = " פרשת " & s & " - לפי לוח " & " ל" & TP.HebName
        If TextLanguage = cLanguage.Hebrew Or TextLanguage = cLanguage.Yiddish Then s = "י ו ם" Else s = "D a y"
        SetColumnsTable(DT, dtZmanim, s)

        Dim CurrentWD As Short = JdToDay(NJD, TP.nSummer + TP.nTimeZone)
        ' The week starts at weekday 1: for NJD on weekday 4, FDay_NJD is NJD - 3 and the rows
        ' cover NJD - 3 to NJD + 3.
        Dim FDay_NJD As Double = NJD - CurrentWD + 1
        Dim Day_NJD As Double, Cdw As Short, WeekDay As Short
        For Cdw = 1 To 7 ' Day
            WeekDay = Cdw
            DT.Rows.Add()
            DT.Rows(WeekDay - 1)(0) = WeekDayNameLang(WeekDay, TextLanguage)
            Day_NJD = FDay_NJD + WeekDay - 1

            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(Day_NJD, TP) Else TP.nSummer = SelDllClock
            CalculateZmanim(Day_NJD, dtZmanim, TP, dtLocations, -1)
            DataLineCaption(WeekDay, dtZmanim, TP, DT, TextLanguage, dtLocations, Day_NJD, ShortTimeString)
        Next
        Return DT
    End Function

    ''' <summary>
    ''' Builds a transposed weekly table: one row per displayed zman and one column per weekday,
    ''' each headed with the Hebrew weekday and Hebrew date. Each day's values come from
    ''' DataColumnCaption after that day's CalculateZmanim call.
    ''' </summary>
    Public Function Content_Weekly_Privolia(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, _
                        ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As System.Data.DataTable
        Dim HD As CSS.Hebrew_Date, Mm As Short, Dy As Short, Yy As Short, Hrs As Single
        Dim DT As New DataTable

        ' Any key but the expected one returns Nothing.
        If Password <> &H20000000000000 Then Return Nothing

        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, Hrs)
        HD.Year = Yy : HD.Month = Mm : HD.Day = Dy
        Dim s As String = Parasha(HD, IsChool(TP))
        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = " Parasha " & s & " for " & TP.EngName Else DT.TableName = " פרשת " & s & " ל" & TP.HebName
        Dim LineNameStr As String = " "
        ' The label column is named with a single space, so the weekday headers added below cannot
        ' clash with it.
        DT.Columns.Add(LineNameStr)

        Dim CurrentWD As Short = JdToDay(NJD, TP.nSummer + TP.nTimeZone)
        Dim FDay_NJD As Double = NJD - CurrentWD + 1
        Dim WeekDay As Short
        For WeekDay = 1 To 7 ' Day
            Dim JD As Double = FDay_NJD + WeekDay - 1
            Dim hDate As CSS.Hebrew_Date = JdToHebDate(JD, TP.nSummer + TP.nTimeZone)
            Dim N As String = Gim(hDate.Day, True) & " " & HebMonthNameHeb(hDate.Year, hDate.Month)
            DT.Columns.Add(WeekDayNameLang(WeekDay, cLanguage.Hebrew) & " " & N)
        Next

        Dim CountT As Short = -1
        ' Mm is reused here as the zman row counter; only displayed zmanim get a row, in dtZmanim
        ' order.
        For Mm = 0 To dtZmanim.Rows.Count - 1
            If dtZmanim.Rows(Mm)("ZmanDisplay") Then
                DT.Rows.Add()
                CountT += 1
                DT.Rows(CountT)(0) = dtZmanim.Rows(Mm)("ZmanName")
            End If
        Next

        For I As Short = 1 To 7 ' Day
            Dim JD As Double = FDay_NJD + I - 1

            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(JD, TP) Else TP.nSummer = SelDllClock
            CalculateZmanim(JD, dtZmanim, TP, dtLocations, -1)
            ' DataColumnCaption returns one string per displayed zman in the same order as the
            ' rows above, so Arr(J) belongs in row J of column I.
            Dim Arr() As String = DataColumnCaption(dtZmanim, TP, TextLanguage, dtLocations, JD, DT.Rows.Count)
            For J As Short = 0 To DT.Rows.Count - 1
                DT.Rows(J)(I) = Arr(J)
            Next
        Next

        Return DT
    End Function


    ''' <summary>
    ''' Returns the day's values for all displayed zmanim as an array in dtZmanim order. Count must
    ''' be at least the number of displayed rows, because JdRow indexes the array directly.
    ''' </summary>
    Private Function DataColumnCaption(ByVal dtZmanim As DataTable, ByVal SP As CSS.PlaceProperties, _
            ByVal TextLanguage As Byte, ByVal dtLocations As DataTable, _
            ByVal JD As Double, ByVal Count As Short, _
            Optional ByVal ShortString As Boolean = False) As String()

        Dim Arr(Count - 1) As String
        Dim Zr As Short, Rd As DataRow, TP As CSS.PlaceProperties = SP

        Dim JdRow As Short = -1
        ' An empty dtZmanim returns the array of Count empty entries.
        If dtZmanim.Rows.Count = 0 Then Return Arr
        For Zr = 0 To dtZmanim.Rows.Count - 1
            Rd = dtZmanim.Rows(Zr)
            ' Special-location rows take their own place; other rows reset TP to SP, so one row's
            ' place never carries over to the next.
            If Rd("SpecialLoaction") Then
                TP = NameToLocationProperties(dtZmanim.Rows(Zr)("Hebrew"), dtZmanim.Rows(Zr)("Region").ToString, False, dtLocations)
            Else
                TP = SP
            End If
            ' nSummer comes from each zman's own time, and it is set even for rows that are not
            ' displayed.
            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(UTtimeArr(Zr), TP) Else TP.nSummer = SelDllClock

            If Rd("ZmanDisplay") Then
                JdRow += 1
                Dim Detailes As String = Rd("Details").ToString
                Dim RoundStr As String = Rd("RoundRule").ToString
                Dim From_1_to_7 As Boolean = Rd("From_1_to_7")

                Dim Zman As String
                ' From_1_to_7 rows show a week range from From_1_to_7_Fun, but only when
                ' CheckTodayTomorrow accepts the civil date of JD; otherwise the cell is empty.
                If Not From_1_to_7 Then
                    Zman = JdToZman(UTtimeArr(Zr), TP, Rd("ViewOption"), Rd("Lang"), "אשכנז", Detailes, RoundStr)
                Else
                    If CheckTodayTomorrow(Rd("Today_Is"), Rd("Tommorow_Is"), JdToCivilDate(JD, TP.nSummer + TP.nTimeZone), TP, JD) Then
                        Zman = From_1_to_7_Fun(JD, Zr, TP, Detailes, dtZmanim, dtLocations, cLanguage.Hebrew, ShortString, RoundStr)
                    Else
                        Zman = ""
                    End If
                End If
                Dim Text As String = ""
                ' Text is added only when there is a time, so a hidden From_1_to_7 row stays fully
                ' empty.
                If Zman <> "" Then Text = Rd("Text").ToString
                If Text <> "" Then Text = Text & " "
                Arr(JdRow) = Text & Zman
            End If
            Rd = Nothing
        Next
        Return Arr
    End Function

    ''' <summary>
    ''' Fills row LineNum - 1 of DT with one day's displayed zmanim, starting at column 1 because
    ''' column 0 holds the row label, the same layout SetColumnsTable builds. Err is OR-ed with each
    ''' special-location lookup's error flag and LocationErrNames gets each error list plus a space,
    ''' so both build up across calls until the caller resets them.
    ''' </summary>
    Private Sub DataLineCaption(ByVal LineNum As Integer, ByVal dtZmanim As DataTable, _
                       ByVal SP As CSS.PlaceProperties, ByRef DT As DataTable, _
                       ByVal TextLanguage As Byte, ByVal dtLocations As DataTable, _
                       ByVal JD As Double, _
                       ByVal ShortTimeString As Boolean, _
                       Optional ByRef Err As Boolean = False, Optional ByRef LocationErrNames As String = "")
        Dim Zr As Short, Rd As DataRow, TP As CSS.PlaceProperties = SP

        ' JdRow starts at 0 and is raised before each write, so the first displayed zman goes to
        ' column 1.
        Dim JdRow As Short = 0
        If dtZmanim.Rows.Count = 0 Then Exit Sub
        For Zr = 0 To dtZmanim.Rows.Count - 1
            Rd = dtZmanim.Rows(Zr)
            Dim bError As Boolean = False
            Dim sErrList As String = ""
            If Rd("SpecialLoaction") Then
                TP = NameToLocationProperties(dtZmanim.Rows(Zr)("Hebrew").ToString, dtZmanim.Rows(Zr)("Region").ToString, _
                      False, dtLocations, False, bError, sErrList)
                Err = Err Or bError
                If bError Then
                    LocationErrNames &= sErrList & " "
                End If
            Else
                TP = SP
            End If
            ' Summer time comes from each zman's own time, so one row can mix offsets when a clock
            ' change falls during the day.
            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(UTtimeArr(Zr), TP) Else TP.nSummer = SelDllClock

            If Rd("ZmanDisplay") Then
                JdRow += 1
                Dim Detailes As String = Rd("Details").ToString
                Dim RoundStr As String = Rd("RoundRule").ToString
                Dim From_1_to_7 As Boolean = Rd("From_1_to_7")

                Dim Zman As String
                If Not From_1_to_7 Then
                    Zman = JdToZman(UTtimeArr(Zr), TP, Rd("ViewOption"), Rd("Lang"), "אשכנז", Detailes, RoundStr)
                Else
                    ' The today/tomorrow test uses the zman's own time, while From_1_to_7_Fun
                    ' still gets the day's JD to choose the week.
                    If CheckTodayTomorrow(Rd("Today_Is"), Rd("Tommorow_Is"), JdToCivilDate(UTtimeArr(Zr), TP.nSummer + TP.nTimeZone), TP, UTtimeArr(Zr)) Then
                        Zman = From_1_to_7_Fun(JD, Zr, TP, Detailes, dtZmanim, dtLocations, cLanguage.Hebrew, ShortTimeString, RoundStr)
                    Else
                        Zman = ""
                    End If
                End If
                Dim Text As String = ""
                If Zman <> "" Then Text = Rd("Text").ToString
                If Text <> "" Then Text = Text & " "
                DT.Rows(LineNum - 1)(JdRow) = Text & Zman
                ' When zalvaria is set, a zman whose time and name equal the previous dtZmanim
                ' row's is written again with "*", and the previous row is compared even when
                ' hidden.
                If zalvaria Then
                    If Zr > 0 Then
                        If UTtimeArr(Zr) = UTtimeArr(Zr - 1) Then
                            If dtZmanim.Rows(Zr)("ZmanName") = dtZmanim.Rows(Zr - 1)("ZmanName") Then
                                DT.Rows(LineNum - 1)(JdRow) = Text & Zman & "*"
                            End If
                        End If
                    End If
                End If
            End If

            Rd = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Only 0 and 1 give a name, winter and summer; any other value returns an empty string. Every
    ''' language other than Hebrew gets the English text.
    ''' </summary>
    Public Function sSummerClockName(ByVal i As Byte, ByVal TextLanguage As Byte) As String
        Dim SummerName As String = ""
        If TextLanguage <> cLanguage.Hebrew Then
            If i = 0 Then SummerName = "Winter Time"
            If i = 1 Then SummerName = "Summer Time"
        Else
            If i = 0 Then SummerName = "שעון חורף"
            If i = 1 Then SummerName = "שעון קיץ"
        End If
        Return SummerName
    End Function

    ''' <summary>
    ''' Builds a four-row table of the real tkufot of Hebrew year Hyear: the first two come from
    ''' TkufaReal of the year before the one for the last two. Each row shows month label, weekday,
    ''' Hebrew date, civil date and time with seconds, always using automatic summer time.
    ''' </summary>
    Public Function Content_RealTkufut(ByVal Hyear As Short, _
                        ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte) As System.Data.DataTable
        Dim DT As New DataTable
        With DT.Columns
            .Clear() : .Add("תקופת") : .Add("יום") : .Add("תאריך עברי") : .Add("תאריך לועזי") : .Add("שעה")
        End With
        DT.TableName = "תקופות אמיתיות לשנת " & Gim(Hyear, True)
        Dim Nt As Short = 0
        Dim Nj As Double
        Do
            DT.Rows.Add()
            Select Case Nt
                ' For Hyear 5000 the rows call TkufaReal(1239, 2), (1239, 3), (1240, 0) and (1240,
                ' 1), since Nt 0 and 1 use Hyear - 3761 and Nt 2 and 3 use Hyear - 3760.
                Case 0, 1 : Nj = TkufaReal(Hyear - 3760 - 1, Nt + 2, TP)
                Case 2, 3 : Nj = TkufaReal(Hyear - 3760, Nt - 2, TP)
            End Select
            ' Summer time is always worked out automatically here, whatever SelDllClock holds.
            TP.nSummer = AutoSummerTime(Nj, TP)
            Dim Wd As Short = JdToDay(Nj, TP.nTimeZone + TP.nSummer)
            Dim WdName As String = "יום " & WeekDayNameLang(Wd, cLanguage.Hebrew)
            Dim HebDate As String = JdToZman(Nj, TP, "Hebrew/Day && Month && Year")
            Dim CivDate As String = JdToZman(Nj, TP, "Civil/Day && Month && Year")
            Dim JdTime As String = JdToTime(Nj, TP.nTimeZone + TP.nSummer, "HH:mm:ss")
            ' The label uses months 1, 4, 7 and 10 of year 1 for Nt 0 to 3, so it does not depend
            ' on Hyear.
            Dim HebMonth As String = HebMonthNameHeb(1, Nt * 3 + 1)

            DT.Rows(Nt)(0) = HebMonth : DT.Rows(Nt)(1) = WdName : DT.Rows(Nt)(2) = HebDate : DT.Rows(Nt)(3) = CivDate : DT.Rows(Nt)(4) = JdTime
            Nt += 1
        Loop Until Nt = 4
        Return DT
    End Function

    ''' <summary>
    ''' Builds a four-row table of the tkufot from TkufatShemuel for Hyear: month label, weekday,
    ''' Hebrew date, the time as hours and chalakim, and a local clock time. The hour and chalakim
    ''' come from Nj shifted back by 1/6 day; the weekday and date from Nj moved forward by 0.25
    ''' day.
    ''' </summary>
    Public Function Content_Shemuel_Tkufut(ByVal Hyear As Short, _
                        ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte) As System.Data.DataTable
        Dim DT As New DataTable
        With DT.Columns
            .Clear() : .Add("תקופת") : .Add("יום") : .Add("תאריך עברי") : .Add("הזמן") : .Add("שעה")
        End With
        DT.TableName = "תקופות שמואל לשנת " & Gim(Hyear, True)
        Dim Nt As Short = 0
        Dim Nj As Double
        Do
            DT.Rows.Add()
            Nj = TkufatShemuel(Hyear, Nt)

            Dim DayFrac As Single = Fnw1(Nj - 1 / 6)
            ' An hour has 1080 chalakim; for DayFrac = 0.3 this gives 7.2 hours, so Hr = 7 and cp =
            ' 7776 Mod 1080 = 216.
            Dim Hr As Short = Int(24 * DayFrac) : Dim cp As Short = CLng(24 * DayFrac * 1080) Mod 1080
            Dim StringM As String = Format(Hr, "00 שעות") & " " & Format(cp, "0000 חלקים")

            ' The weekday is taken with a fixed zone of 2 after adding 0.25 day, independent of
            ' TP.
            Dim Day As Short = JdToDay(Nj + 0.25, 2)
            Dim d As String = WeekDayNameLang(Day, cLanguage.Hebrew)
            ' The Hebrew date uses the nSummer left by the previous tkufa, or the caller's for the
            ' first row, because nSummer is updated only further down.
            Dim s As String = JdToZman(Nj + 0.25, TP, "Hebrew/Day && Month && Year")
            Dim MName As String = HebMonthNameHeb(1, Nt * 3 + 1)
            DT.Rows(Nt)(0) = MName : DT.Rows(Nt)(1) = d : DT.Rows(Nt)(2) = s : DT.Rows(Nt)(3) = StringM
            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(Nj, TP) Else TP.nSummer = SelDllClock
            ' The clock time subtracts MoladotTimeHef for the mode in SelMoladotTimeMode before
            ' formatting to the nearest minute.
            DT.Rows(Nt)(4) = JdToZman(Nj - MoladotTimeHef(Nj, SelMoladotTimeMode), TP, "Time/24h Closest minute")
            Nt += 1
        Loop Until Nt = 4
        Return DT
    End Function

    ''' <summary>
    ''' Builds the four tkufot of Hyear from TkufaRavAda, like Content_Shemuel_Tkufut, but the time
    ''' column also gives regaim, 76 to a chelek. Summer time is set before the Hebrew date here, so
    ''' each row's date uses its own setting.
    ''' </summary>
    Public Function Content_RavAda_Tkufut(ByVal Hyear As Short, _
                            ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte) As System.Data.DataTable
        Dim DT As New DataTable
        With DT.Columns
            .Clear() : .Add("תקופת") : .Add("יום") : .Add("תאריך עברי") : .Add("הזמן") : .Add("השעה")
        End With
        DT.TableName = "תקופות רב אדא לשנת " & Gim(Hyear, True)
        Dim Nt As Short = 0
        Do
            DT.Rows.Add()
            Dim Nj As Double = TkufaRavAda(Hyear, Nt)
            Dim DayFrac As Single = Fnw1(Nj - 1 / 6)
            Dim Hr As Short = Int(24 * DayFrac)
            ' Int truncates here, while the Shemuel table converts with CLng, so a chalakim value
            ' of 7776.6 gives 216 here but 217 there.
            Dim cp As Short = Int(24 * DayFrac * 1080) Mod 1080
            ' ch counts whole regaim in the day fraction; converting to Integer rounds. For 24 *
            ' DayFrac * 1080 = 7776.5, ch is 591014, and after the next line it becomes 38, with
            ' cp 216 and Hr 7.
            Dim ch As Integer = CType(24 * DayFrac * 1080 * 76, Integer)
            ' This keeps ch in 0 to 75 even when the division is not exact.
            ch = ch - 76 * Int(ch / 76)
            ' The carries run in order: a full 76 regaim adds one chelek, 1080 chalakim add an
            ' hour, and hour 24 wraps to 0.
            If ch = 76 Then ch = 0 : cp += 1
            If cp = 1080 Then cp = 0 : Hr += 1
            If Hr = 24 Then Hr = 0

            Dim StringM As String = Format(Hr, "00 שעות") & " " & Format(cp, "0000 חלקים") & " " & Format(ch, "00 רגעים")

            Dim Day As Short = JdToDay(Nj + 0.25, 2)
            Dim d As String = WeekDayNameLang(Day, cLanguage.Hebrew)
            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(Nj, TP) Else TP.nSummer = SelDllClock
            Dim s As String = JdToZman(Nj + 0.25, TP, "Hebrew/Day && Month && Year")
            Dim MName As String = HebMonthNameHeb(1, Nt * 3 + 1)
            DT.Rows(Nt)(0) = MName : DT.Rows(Nt)(1) = d : DT.Rows(Nt)(2) = s : DT.Rows(Nt)(3) = StringM
            DT.Rows(Nt)(4) = JdToZman(Nj - MoladotTimeHef(Nj, SelMoladotTimeMode), TP, "Time/24h Closest minute")
            Nt += 1
        Loop Until Nt = 4
        Return DT
    End Function


    ''' <summary>
    ''' Lists the molad of each month of the Hebrew year containing NJD, 12 or 13 rows, with
    ''' weekday, hours and chalakim from MoladLuah. The month name column uses HebMonthNameFrench
    ''' for non-Hebrew text and HebMonthNameHeb for Hebrew.
    ''' </summary>
    Public Function Content_Moladot_Classic(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte) As System.Data.DataTable
        Dim Hrs As Single, Yy As Short, Mm As Short, Dy As Short
        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, Hrs)

        Dim DT As New DataTable
        With DT
            If TextLanguage <> cLanguage.Hebrew Then .TableName = " Moladot Year - " & Yy Else .TableName = " מולדות שנת " & Gim(Yy, True)
            If TextLanguage <> cLanguage.Hebrew Then .Columns.Add(" ") : .Columns.Add(" Month") : .Columns.Add(" Week day") : _
               .Columns.Add(" Hours") : .Columns.Add(" Chalakim") _
            Else .Columns.Add(" ") : .Columns.Add(" חודש") : .Columns.Add(" יום") : _
                .Columns.Add(" שעה") : .Columns.Add(" חלקים")

            Dim Lys As Short = 12
            ' A leap year adds the thirteenth row.
            If IsLeap(Yy) Then Lys = 13
            Dim Ic As Integer = 0
            For Ic = 1 To Lys
                .Rows.Add()
                Dim Dd, Hr, Cp As Integer, Ch As Double
                Dim d, m As String
                MoladLuah(Yy, Ic, Dd, Hr, Cp, Ch)
                If TextLanguage <> cLanguage.Hebrew Then d = WeekDayNameLang(Int(Dd), TextLanguage) : m = HebMonthNameFrench(Yy, Ic) _
                Else d = WeekDayNameLang(Int(Dd), cLanguage.Hebrew) : m = HebMonthNameHeb(Yy, Ic)

                ' Two long Hebrew month names are shortened for the table.
                If m = "מרחשוון" Then m = "חשוון"
                If m = "מנחם אב" Then m = "אב"
                .Rows(Ic - 1)(0) = Ic : .Rows(Ic - 1)(1) = m : .Rows(Ic - 1)(2) = WeekDayNameLang(Int(Dd), TextLanguage) : _
                            .Rows(Ic - 1)(3) = Hr : .Rows(Ic - 1)(4) = Cp
            Next
        End With
        Return DT
    End Function

    ''' <summary>
    ''' Lists each month's molad from MoladLuah for the Hebrew year containing NJD, splitting
    ''' chalakim into minutes and remaining chalakim, and adds a computed new-moon time with weekday
    ''' and civil date. MidnightChangeDay changes the day and part-of-day columns only for
    ''' non-Hebrew text.
    ''' </summary>
    Public Function Content_Moladot(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, ByVal MidnightChangeDay As Boolean) As System.Data.DataTable
        Dim Hrs As Single, Yy As Short, Mm As Short, Dy As Short

        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, Hrs)
        Dim DT As New DataTable
        With DT
            If TextLanguage <> cLanguage.Hebrew Then .TableName = " Moladot Year - " & Yy Else .TableName = " מולדות שנת " & Gim(Yy, True)
            If TextLanguage <> cLanguage.Hebrew Then .Columns.Add(" ") : .Columns.Add(" Month") : .Columns.Add(" D/N") : .Columns.Add(" Week day") : _
               .Columns.Add(" Hours") : .Columns.Add(" Mintues") : .Columns.Add(" Chalakim") : .Columns.Add(" New Moon") _
            Else .Columns.Add(" ") : .Columns.Add(" חודש") : .Columns.Add(" עונה") : .Columns.Add(" יום") : _
                .Columns.Add(" שעה") : .Columns.Add(" דקות") : .Columns.Add(" חלקים") : .Columns.Add(" מולד אמיתי")

            Dim Lys As Short = 12
            If IsLeap(Yy) Then Lys = 13
            Dim Ic As Integer = 0
            For Ic = 1 To Lys
                .Rows.Add()
                Dim Dd, Hr, Cp As Integer, MoladCh As Double
                Dim Mn, Ch As Integer
                Dim d, DN, m As String
                MoladLuah(Yy, Ic, Dd, Hr, Cp, MoladCh)
                ' Minutes are chalakim divided by 18, since 1080 chalakim make an hour; Cp = 500
                ' gives Mn = 27 and Ch = 500 - 486 = 14.
                Mn = Int(Cp / 18)
                Ch = Cp - Mn * 18
                Dim Hr1 As Integer = Hr
                ' Hr1 moves the hour back by 6 with wraparound: Hr 3 becomes 21 and Hr 10 becomes
                ' 4. Column 4 shows Hr1, while the day/night tests below still use Hr.
                If Hr < 6 Then Hr1 = Hr + 18 Else Hr1 = Hr - 6
                If TextLanguage <> cLanguage.Hebrew Then
                    ' With MidnightChangeDay the label is always "Day", and an Hr1 of 18 or more
                    ' (Hr below 6) moves the weekday back one, weekday 1 wrapping to 7.
                    If MidnightChangeDay Then
                        DN = "Day"
                        If Hr1 >= 18 Then
                            Dd -= 1
                            If Dd = 0 Then
                                Dd = 7
                            End If
                        End If
                    Else
                        DN = If(Hr < 12, "Night", "Day")
                    End If
                    d = WeekDayNameLang(Int(Dd), TextLanguage) : m = HebMonthNameEng(Yy, Ic)
                Else
                    ' Hebrew text ignores MidnightChangeDay and picks night or day only by Hr
                    ' below 12.
                    DN = If(Hr < 12, "ליל", "יום")
                    d = WeekDayNameLang(Int(Dd), cLanguage.Hebrew) : m = HebMonthNameHeb(Yy, Ic)
                End If

                If m = "מרחשוון" Then m = "חשוון"
                If m = "מנחם אב" Then m = "אב"

                ' The computed new moon is looked up near day 3 of month Ic at noon, using TP's
                ' zone without summer time.
                Dim Day_NJD As Double = HebDateToJd(HebrewDate(Yy, Ic, 3, 12), TP.nTimeZone)
                ' DeltaT in seconds is turned into days before subtracting; 69 seconds is 69 /
                ' 86400 = 0.000799 day.
                Dim Moled As Double = Molad(Day_NJD, "Molad") - DeltaT(Day_NJD) / 86400
                If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(Moled, TP) Else TP.nSummer = SelDllClock
                Dim sTime As String = JdToZman(Moled, TP, "Time/24h Closest minute")
                ' The new-moon cell joins the weekday, the time to the nearest minute and the date
                ' in "dd/mmm" form.
                sTime = WeekDayNameLang(JdToDay(Moled, TP.nSummer + TP.nTimeZone), TextLanguage) & " " & sTime & " " & Ldate(Moled, TP.nTimeZone, TP.nSummer, "dd/mmm")

                .Rows(Ic - 1)(0) = Ic : .Rows(Ic - 1)(1) = m : .Rows(Ic - 1)(2) = DN : .Rows(Ic - 1)(3) = WeekDayNameLang(Int(Dd), TextLanguage) : _
                            .Rows(Ic - 1)(4) = Hr1 : .Rows(Ic - 1)(5) = Mn : .Rows(Ic - 1)(6) = Ch : .Rows(Ic - 1)(7) = sTime
            Next
        End With
        Return DT
    End Function

    ''' <summary>
    ''' Builds a one-column table of eleven facts about the Hebrew year containing NJD: name and
    ''' type, count of years, place in the 19-year cycle, siman, length in days, shmita year, place
    ''' in the 28-year cycle, number of Shabbatot and three year counts shown through Gim.
    ''' </summary>
    Public Function Content_YearData(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties) As System.Data.DataTable
        Dim M As Integer, StartJD As Double, EndJD As Double, DT As New DataTable
        Dim Hy As Short, Mh As Short, Dh As Short, Hrs As Single
        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Hy, Mh, Dh, Hrs)
        ' StartJD and EndJD use NJD's hour Hrs, so both keep the same time of day and their
        ' difference is a whole number of days.
        StartJD = HebDateToJd(HebrewDate(Hy, 1, 1, Hrs), TP.nTimeZone + TP.nSummer)

        ' EndJD is day 29 of the last month, 13 in a leap year and 12 otherwise.
        If IsLeap(Hy) Then EndJD = HebDateToJd(HebrewDate(Hy, 13, 29, Hrs), TP.nTimeZone + TP.nSummer) _
        Else EndJD = HebDateToJd(HebrewDate(Hy, 12, 29, Hrs), TP.nTimeZone + TP.nSummer)

        Dim YomInYear As String = "" : M = 0
        Dim Simana As String = YearSimanString(Hy)
        Dim ShnatBM As String
        ' A remainder of 0 becomes 19, and the cycle number is Int((Hy - 1) / 19) + 1; for Hy 5700
        ' this gives year 19 of cycle 300.
        Dim HebYearInCyc As Short = Hy Mod 19 : If HebYearInCyc = 0 Then HebYearInCyc = 19
        ShnatBM = "שנה " & Gim(Str(HebYearInCyc), True)
        YomInYear = ShnatBM & " במחזור " & Gim(Str(Int((Hy - 1) / 19) + 1), True)

        Dim Ddy As Integer = NJD - StartJD + 1
        Dim sday As String
        Dim sWeek1 As Integer = JdToDay(StartJD, TP.nTimeZone + TP.nSummer)
        Dim sWeek2 As Integer = JdToDay(EndJD, TP.nTimeZone + TP.nSummer)
        sday = " יום"
        If Ddy < 11 Then sday = " ימים"
        Dim Smatta As String
        ' A remainder of 0 is the shmita year; otherwise the remainder gives the place in the
        ' seven-year count, for example Hy 5700 gives 2.
        Dim Smida As Integer = Hy Mod 7
        If Smida = 0 Then Smatta = "שנת השמיטה" Else Smatta = "שנה " & Gim(Smida, True) & " לשמיטה"
        ' A remainder of 0 becomes 28, so the place runs 1 to 28; Hy 5700 gives 16.
        Dim Saactz As Short = Hy Mod 28
        If Saactz = 0 Then Saactz = 28

        ' The day span plus the weekday difference is a multiple of seven, so the division is
        ' exact: a span of 352 days from weekday 5 to weekday 7 gives 350 / 7 = 50.
        Dim Sbtot As Short = (EndJD - StartJD + sWeek1 - sWeek2) / 7
        With DT
            .TableName = "  "
            .Columns.Add("תכונות השנה")
            Dim i As Short
            For i = 0 To 10
                ' Each call adds one row whose first cell holds 10; every cell is overwritten
                ' below, so the loop only sets the row count to 11.
                .Rows.Add(10)
            Next
            .Rows(0)(0) = " שנת " & Gim(Hy, True) & " " & SignYear(Hy) & " "
            .Rows(1)(0) = " " & Hy & " שנים מבריאת העולם "
            .Rows(2)(0) = " " & YomInYear & " "
            .Rows(3)(0) = " סימנה - " & Simana & " "
            ' Str puts a leading space before the day count, which is start to end inclusive.
            .Rows(4)(0) = " מספר ימיה - " & Str(EndJD - StartJD + 1) & " "
            .Rows(5)(0) = " השנה " & Smatta & " "
            .Rows(6)(0) = " השנה ה-" & Str(Saactz) & Replace(" במחזור כ^ח שנים", "^", Chr(34))
            .Rows(7)(0) = " מספר שבתותיה -" & Str(Sbtot)
            .Rows(8)(0) = " שנים מהחורבן הראשון -" & Gim(Hy - 3339, True)
            .Rows(9)(0) = " שנים מהחורבן השני -" & Gim(Hy - 3829, True)
            .Rows(10)(0) = " מנין השטרות -" & Gim(Hy - 3449, True)
        End With
        Return DT
    End Function

    ''' <summary>
    ''' Builds one row per day of the civil month containing NJD at noon, numbered 1 to Mn, like
    ''' Content_HebrewMonth, with the first and last days' clock names added to the title.
    ''' </summary>
    Public Function Content_GregorianMonth(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, _
                               ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long) As DataTable
        Dim LineNameStr As String = "", LD_NJD As Double, Mn As Short, Dy As Short = 0, Mm As Short, Yy As Short, Hrs As Single, DT As New DataTable
        Dim StringSumer As String = "", Hd As CSS.Civil_Date

        ' Any key but the expected one returns Nothing.
        If Password <> &H10000000000000 Then Return Nothing
        NJDTLD(NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, Hrs)
        Hd = CivilDate(Yy, Mm, Dy, Hrs)

        If TextLanguage <> cLanguage.Hebrew Then DT.TableName = LangLoaziMonthName(Mm, TextLanguage) & " " & Yy.ToString & " " & " for " & TP.EngName _
        Else DT.TableName = "חודש " & LangLoaziMonthName(Mm, TextLanguage) & " " & Yy.ToString & " " & " ל" & TP.HebName

        If TextLanguage = cLanguage.Hebrew Or TextLanguage = cLanguage.Yiddish Then LineNameStr = "י ו ם" Else LineNameStr = "D a y"

        SetColumnsTable(DT, dtZmanim, LineNameStr)

        Mn = MonthDays(Yy, Mm)
        For Dy = 1 To Mn
            ' Progress is reported on every day of the month.
            RaiseEvent ProgressStage(Dy, Mn, True)
            DT.Rows.Add() : DT.Rows(Dy - 1)(0) = Dy
            ' The noon JD uses the nSummer left by the previous day; the next line then sets this
            ' day's value.
            LDTNJD(LD_NJD, TP.nTimeZone, TP.nSummer, Yy, Mm, Dy, 12)
            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(LD_NJD, TP) Else TP.nSummer = SelDllClock
            If Dy = 1 Then StringSumer = sSummerClockName(TP.nSummer, TextLanguage)
            ' Only the first and last days are compared, so a month that changes clock and back
            ' shows a single name.
            If Dy = Mn Then
                If StringSumer <> sSummerClockName(TP.nSummer, TextLanguage) Then StringSumer &= " && " & sSummerClockName(TP.nSummer, TextLanguage)
                DT.TableName &= " " & StringSumer
            End If

            CalculateZmanim(LD_NJD, dtZmanim, TP, dtLocations, -1)

            DataLineCaption(Dy, dtZmanim, TP, DT, TextLanguage, dtLocations, LD_NJD, ShortTimeString)
        Next
        ' The closing call passes 1 and Mn with Visible False.
        RaiseEvent ProgressStage(1, Mn, False)

        Return DT
    End Function

    ''' <summary>
    ''' Builds one row per Shabbat of the Hebrew year containing NJD, labelled with its parasha, and
    ''' with DisplayYomTov also rows for listed festival days, each with that day's zmanim. Festival
    ''' second days outside Israel get a row only when IsChool(TP) is true.
    ''' </summary>
    Public Function Content_Shabatot_Chagim(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByVal TextLanguage As Byte, _
                                            ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal Password As Long, _
                                            ByVal DisplayYomTov As Boolean) As System.Data.DataTable

        Dim CT As Boolean = Not IsChool(TP), Mm As Integer, Dy As Integer, Nj As Double, Wd As Integer, Hd As CSS.Hebrew_Date, Ln As Integer = 0
        Dim Ycy As Short = 0, Tx As Single, Yh As Short, Mh As Short, Dh As Short
        Dim Hn
        Dim CaptionStr As String

        Dim DT As New DataTable

        ' Any key but the expected one returns Nothing.
        If Password <> &H10000000000000 Then Return Nothing
        NJDTHD(NJD, TP.nTimeZone, TP.nSummer, Yh, Mh, Dh, Tx)
        ' Any exception while building the title is ignored and the table keeps its default name.
        Try
            If TextLanguage <> cLanguage.Hebrew Then DT.TableName = "Jewish Times for Year: " & Yh.ToString & " " & " for " & TP.EngName _
            Else DT.TableName = "זמני היום בהלכה לשבתות וחגים לשנת " & Gim(Yh, True) & " " & " ל" & TP.HebName
        Catch ex As Exception
        End Try
        If TextLanguage = cLanguage.Hebrew Then CaptionStr = "פרשה" Else CaptionStr = "Parasha"
        SetColumnsTable(DT, dtZmanim, CaptionStr)
        If SelDllClock = cClock.Auto Then _
           If TextLanguage <> cLanguage.Hebrew Then DT.TableName &= " Summer & Winter Time" _
           Else DT.TableName &= " שעון קיץ וחורף" _
        Else DT.TableName &= " " & sSummerClockName(TP.nSummer, TextLanguage)

        ' The year has 13 months only when SignYear returns the text "מעוברת".
        Dim MonthInYear As Integer = 12 : If SignYear(Yh) = "מעוברת" Then MonthInYear = 13
        Ln = 0
        For Mm = 1 To MonthInYear
            For Dy = 1 To HebMonthDaysCount(Yh, Mm)

                Hd.Year = Yh : Hd.Month = Mm : Hd.Day = Dy
                CT = True
                Dim dCT As Boolean = True, sCT As Boolean = True
                Dim fCT As Boolean = True
                ' Each day is placed at noon using TP's zone plus the caller's nSummer, which this
                ' method never changes.
                Nj = HebDateToJd(HebrewDate(Yh, Mm, Dy, 12), TP.nTimeZone + TP.nSummer)
                Wd = JdToDay(Nj, TP.nSummer + TP.nTimeZone)
                Hn = ""
                ' Only weekday 7 gets a parasha; festival names below replace it when a festival
                ' falls on Shabbat.
                If Wd = 7 Then Hn = Parasha(Hd, IsChool(TP))

                If Wd = 1 Then sCT = False : fCT = False
                If Wd = 6 Then dCT = False : CT = False

                If DisplayYomTov Then
                    ' Festivals are found by the Hebrew month name, and the Sivan case accepts
                    ' both spellings.
                    Select Case HebMonthNameHeb(Yh, Mm)
                        Case "תשרי"
                            Select Case Dy
                                Case 1 : Hn = "ראש השנה"
                                Case 2 : Hn = "ב' דראש השנה" : If Wd <> 6 Then fCT = False : sCT = False
                                Case 10 : Hn = "יום הכיפורים"
                                Case 15 : Hn = "חג הסוכות"
                                Case 16 : If IsChool(TP) Then Hn = "ב' דסוכות"
                                    fCT = False : sCT = False
                                Case 22 : Hn = "שמיני עצרת"
                                Case 23 : If IsChool(TP) Then Hn = "שמחת תורה"
                                    fCT = False : sCT = False
                            End Select
                        Case "ניסן"
                            Select Case Dy
                                Case 14 : dCT = False : CT = False
                                Case 15 : Hn = "חג הפסח" : CT = False
                                Case 16 : If IsChool(TP) Then Hn = "ב' דפסח"
                                    fCT = False : sCT = False
                                Case 21 : Hn = "שביעי של פסח" : CT = False
                                Case 22 : If IsChool(TP) Then Hn = "שמיני של פסח"
                                    fCT = False : sCT = False
                            End Select
                        Case "סיוון", "סיון"
                            Select Case Dy
                                Case 5 : dCT = False : CT = False
                                Case 6 : Hn = "חג שבועות" : CT = False
                                Case 7 : If IsChool(TP) Then Hn = "ב' דשבועות"
                                    fCT = False : sCT = False
                            End Select
                    End Select
                End If

                If Wd = 7 Then dCT = True : CT = True : sCT = True : fCT = True
                If Hn <> "" Then
                    ' A "^" in the label is turned into a double quote, and Ln is the one-based
                    ' row number passed to DataLineCaption.
                    Ln = Ln + 1 : DT.Rows.Add() : DT.Rows(Ln - 1)(0) = Hn.Replace("^", Chr(34))
                    CalculateZmanim(Nj, dtZmanim, TP, dtLocations, -1)
                    DataLineCaption(Ln, dtZmanim, TP, DT, TextLanguage, dtLocations, Nj, ShortTimeString)
                    Ycy = 0
                End If
            Next
        Next
        Return DT
    End Function

    ''' <summary>
    ''' Lists Shabbatot and festival days from the last month of the year before the year containing
    ''' NJD through month 4 of the next year. Each row shows Hebrew and civil day and month and the
    ''' entry and exit times for the four places named in the headers.
    ''' </summary>
    Public Function Content_Shabatot_Chagim_CandlesLight_4_Cities(ByVal NJD As Double, ByVal Password As Long, ByVal TextLang As Byte) As System.Data.DataTable
        Dim Tp As CSS.PlaceProperties, Dy As Short, Nj As Double, Hy As Short, Mh As Short, Dh As Short
        Dim Yc As Short, Mc As Short, Dc As Short, Dx As Single
        Dim Mt As Integer, Mp As Short, Mx As Short

        ' The year is found with a fixed zone of 2 and no summer offset.
        NJDTHD(NJD, 2, 0, Hy, Mh, Dh, Dx)

        Dim sDt As DataTable = New DataTable
        sDt.TableName = "שבתות וחגים " & Gim(Hy, False) & " "
        sDt.TableName &= "ע״פ לוח ״חזון שמים״"

        With sDt
            Mx = 14
            .Columns.Add("Num") : .Columns.Add("שבת\חג") : .Columns.Add("יום " & vbNewLine & "עברי") : .Columns.Add("חודש " & vbNewLine & "עברי") : _
            .Columns.Add("יום " & vbNewLine & "לועזי") : .Columns.Add("חודש " & vbNewLine & "לועזי") : _
            .Columns.Add("י-ם" & vbNewLine & "כניסה") : .Columns.Add("י-ם" & vbNewLine & "יציאה") : _
            .Columns.Add("ת״א" & vbNewLine & "כניסה") : .Columns.Add("ת״א" & vbNewLine & "יציאה") : _
            .Columns.Add("חיפה" & vbNewLine & "כניסה") : .Columns.Add("חיפה" & vbNewLine & "יציאה") : _
            .Columns.Add("ב״ש" & vbNewLine & "כניסה") : .Columns.Add("ב״ש" & vbNewLine & "יציאה")

            Dim Iu As Integer = 0
            Dim ms As Short, ms1 As Short
            Dim BaseHilulatTz As CSS.BaseTime
            ' "Nightfall 8.5" is used for every exit time and for entry times on the second of two
            ' consecutive holy days.
            BaseHilulatTz.Type = "Nightfall 8.5"
            For Mi As Integer = Hy - 1 To Hy + 1
                Select Case Mi
                    ' The first pass covers only the last month of the year before, the second all
                    ' months of the year, and the third months 1 to 4 of the year after.
                    Case Hy - 1 : ms = GetMonthsInYear(Hy - 1) : ms1 = GetMonthsInYear(Hy - 1)
                    Case Hy : ms = 1 : ms1 = GetMonthsInYear(Hy)
                    Case Hy + 1 : ms = 1 : ms1 = 4
                End Select
                For Mt = ms To ms1
                    Mp = ModHebDate.HebMonthDaysCount(Mi, Mt)
                    For Dy = 1 To Mp
                        ' Tp is reset to place 0 for every day because the place loop below
                        ' replaces it.
                        Tp = PlaceDataByNumber(0)
                        Nj = ModHebDate.HebDateToJd(HebrewDate(Mi, Mt, Dy, 12), Tp.nTimeZone + Tp.nSummer)
                        ModCivilDate.NJDTLD(Nj, Tp.nTimeZone, Tp.nSummer, Yc, Mc, Dc, Dx)
                        Dim Wd As Short = ModCivilDate.JdToDay(Nj, 2)
                        ' A row is made on weekday 7 or when Chag returns the text "חג" for that
                        ' date.
                        If Wd = 7 Or ModHebDate.Chag(Mi, Mt, Dy, ModCivilDate.IsChool(Tp)) = "חג" Then
                            Iu += 1
                            .Rows.Add() : .Rows(Iu - 1)(0) = Format(Iu, "00")
                            .Rows(Iu - 1)(1) = ModCivilDate.JdToZman(Nj, Tp, "Hebrew/Description && Parasha", TextLang)
                            .Rows(Iu - 1)(2) = Gim(Dy, True) : .Rows(Iu - 1)(3) = ModHebDate.HebMonthNameHeb(Mi, Mt)
                            .Rows(Iu - 1)(4) = Dc.ToString : .Rows(Iu - 1)(5) = ModCivilDate.LangLoaziMonthName(Mc, cLanguage.Hebrew)
                            Dim bTz As New CSS.BaseTime : With bTz
                                ' Entry time is sunset at -0.833 degrees on the day before; only
                                ' the first place takes the location's altitude into account.
                                .SetOrRiseAltitude = -0.833
                                .Type = "Sunset"
                            End With
                            Dim Ci As Byte = 0
                            Do
                                Select Case Ci
                                    Case 0 : Tp = ModAstroFunction.PlaceDataByNumber(0) : bTz.ConsiderLocationAlt = CheckState.Checked
                                    Case 1
                                        Tp = ModAstroFunction.PlaceDataByNumber(27) : bTz.ConsiderLocationAlt = CheckState.Unchecked
                                    Case 2 : Tp = ModAstroFunction.PlaceDataByNumber(6) : bTz.ConsiderLocationAlt = CheckState.Unchecked
                                    Case 3 : Tp = ModAstroFunction.PlaceDataByNumber(25) : bTz.ConsiderLocationAlt = CheckState.Unchecked

                                End Select
                                If SelDllClock = cClock.Auto Then Tp.nSummer = AutoSummerTime(Nj, Tp) Else Tp.nSummer = SelDllClock
                                If Dy = 2 And Mt = 1 Then Dy = Dy
                                ' Entry is the "Nightfall 8.5" time of the day before when that
                                ' day is weekday 1 or day 2 of month 1; otherwise it is sunset
                                ' minus Candle_Light_Time minutes, for example 40 / 60 / 24 =
                                ' 0.0278 day.
                                If Wd = 1 Or (Dy = 2 And Mt = 1) Then .Rows(Iu - 1)(6 + Ci * 2) = ModCivilDate.JdToZman(ModCalculateZmanim.CalcBaseTime(Nj - 1, BaseHilulatTz, Tp), Tp, "Time/24h Closest minute") _
                              Else .Rows(Iu - 1)(6 + Ci * 2) = ModCivilDate.JdToZman(ModCalculateZmanim.CalcBaseTime(Nj - 1, bTz, Tp) - Tp.Candle_Light_Time / 60 / 24, Tp, "Time/24h Closest minute")
                                ' On weekday 6 or day 1 of month 1 there is no exit time and the
                                ' cell shows "---". Place Ci writes columns 6 + 2Ci and 7 + 2Ci,
                                ' so Ci = 2 fills columns 10 and 11.
                                If Wd = 6 Or (Dy = 1 And Mt = 1) Then .Rows(Iu - 1)(7 + Ci * 2) = "---" Else .Rows(Iu - 1)(7 + Ci * 2) = ModCivilDate.JdToZman(ModCalculateZmanim.CalcBaseTime(Nj, BaseHilulatTz, Tp), Tp, "Time/24h Closest minute")
                                Ci += 1
                            Loop Until Ci = 4

                        End If
                    Next
                Next
            Next
        End With
        Return sDt
    End Function

    ''' <summary>
    ''' Writes one text file per civil year in its four-year range with one line per day from 1
    ''' January. Each line joins the displayed zmanim, each preceded by three spaces; times lose
    ''' their colons and "Fixed Text" rows use the row's Details. Each file needs confirmation, and
    ''' answering No ends the whole run.
    ''' </summary>
    Friend Sub TsmiBZSFiles_Click(ByVal Sp As CSS.PlaceProperties, ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal MainPath As String)
        Dim i As Short, Ys As Short, Lf As Short, MainStr As String = "", StartJD As Double
        For Ys = 2008 To 2011
            Dim sStr As String = ""
            ' The first year of the range gets 366 days and the others 365.
            Dim DaysInYear As Short = IIf(Ys = 2008, 366, 365)
            LDTNJD(StartJD, Sp.nTimeZone, Sp.nSummer, Ys, 1, 1, 12)
            For i = 0 To DaysInYear - 1
                ' Summer time is forced to 0 each day, so every file uses winter time all year.
                Sp.nSummer = 0
                Dim sv As String = ""
                For Lf = 0 To dtZmanim.Rows.Count - 1
                    If dtZmanim.Rows(Lf)("ZmanDisplay") = True Then
                        Dim s As String, ViewOption As String = dtZmanim.Rows(Lf)("ZmanName")
                        ViewOption = dtZmanim.Rows(Lf)("ViewOption")
                        If Not ViewOption.Contains("Fixed Text") Then
                            ' Each zman is calculated directly with CalculateZmanFun for the day,
                            ' without UTtimeArr.
                            Dim Nj As Double = CalculateZmanFun(StartJD + i, Lf, dtZmanim, Sp, dtLocations, 0)
                            s = JdToZman(Nj, Sp, ViewOption)
                            ' Colons are removed, so "05:42" becomes "0542".
                            s = s.Replace(":", "")
                        Else
                            s = dtZmanim.Rows(Lf)("Details").ToString
                        End If
                        sv &= "   " & s
                    End If
                Next

                If Ys = 2008 Then MainStr &= sv & vbNewLine

                sStr &= sv & vbNewLine

            Next

            ' The file number is the year minus the first year of the range, giving ZMANIM0.DAT to
            ' ZMANIM3.DAT in MainPath.
            If MsgBox("Create ZMANIM" & (Ys - 2008).ToString + ".DAT File On Main Path?" & vbNewLine & vbNewLine & MainPath, MsgBoxStyle.YesNo, "Year = " & Ys.ToString) = MsgBoxResult.Yes Then
                SaveUnicodeTextFile(MainPath & "ZMANIM" & (Ys - 2008).ToString + ".DAT", sStr)
            Else
                Exit Sub
            End If
        Next

    End Sub
    ' ------------------------------------------------------------------------------
    '                                   Astronomy
    ' ------------------------------------------------------------------------------
    Public Function Content_Astronomy(ByVal JD As Double, ByVal TP As CSS.PlaceProperties) As System.Data.DataTable
        Dim SunLng As Double, Sun As Single, AppRa As Single, AppDecl As Double, Obl As Double
        Dim Ar As Single, H As Double, Az As Single, Hr As Single, Mm As Integer, Hd As Integer, Ht As String, Hy As Integer

        Dim Dt As New DataTable
        If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(JD, TP) Else TP.nSummer = SelDllClock

        With Dt
            ' The column names are one, two, three and five spaces, which keeps them distinct
            ' while looking blank.
            .Columns.Add(" ") : .Columns.Add("  ") : .Columns.Add("   ") : .Columns.Add("     ")
            ' The sun's longitude is taken at JD plus Delta T in days.
            SunLng = SunLong(JD + DeltaT(JD) / 86400)
            Sun = SunLng
            Obl = Obliquity(JD)
            ' The arctangent gives only -90 to 90, so a quadrant fix follows: a longitude of 100
            ' gives atan(tan 100 x cos 23.44) = -79.1, plus 180 = 100.9. Longitudes of exactly 90
            ' or 270 get no fix.
            AppRa = ArcTangent(Tangent(SunLng) * Cosine(Obl))
            If SunLng > 90 And SunLng < 270 Then AppRa = AppRa + 180
            If SunLng > 270 And SunLng < 360 Then AppRa = AppRa + 360

            H = Sidereal(JD) - AppRa - TP.nLongitude
            AppDecl = ArcSine(Sine(Obl) * Sine(SunLng))
            Az = Azimuth(H, AppDecl, TP.nLatitude)
            Hr = Altitude(H, AppDecl, TP.nLatitude)

            NJDTHD(JD, TP.nTimeZone, TP.nSummer, Hy, Mm, Hd, Ar)
            Ht = Gim(Hd, True) & " " & HebMonthNameHeb(Hy, Mm) & " " & Gim(Hy, True)
            .TableName = "נתונים אסטרונומיים של השמש ל" & TP.HebName
            ' Ln shifts every value one column to the right, leaving column 0 for the row number.
            Dim Ln As Integer = 1
            .Rows.Add() : .Rows(0)(2 + Ln) = Ldate(JD, TP.nTimeZone, TP.nSummer, "") & " " & WeekDayNameLang(JdToDay(JD, TP.nTimeZone + TP.nSummer), cLanguage.Hebrew)
            .Rows(0)(1 + Ln) = JdToZman(JD, TP, "Time/24h with seconds") & " " : .Rows(0)(0 + Ln) = Gim(Hd, True) & " " & HebMonthNameHeb(Hy, Mm) & " " & Gim(Hy, True) & " "
            .Rows.Add() : .Rows(1)(2 + Ln) = " Time Difference" : .Rows(1)(1 + Ln) = TP.nTimeZone & " Hours " : .Rows(1)(0 + Ln) = " הפרש מגריניץ "
            .Rows.Add() : .Rows(2)(2 + Ln) = " Longitude Degree" : .Rows(2)(1 + Ln) = Format(TP.nLongitude, "####.###") & " " : .Rows(2)(0 + Ln) = " מעלת האורך "
            .Rows.Add() : .Rows(3)(2 + Ln) = " Latitude Degree" : .Rows(3)(1 + Ln) = Format(TP.nLatitude, "####.###") & " " : .Rows(3)(0 + Ln) = " מעלת הרוחב "
            .Rows.Add() : .Rows(4)(2 + Ln) = " Julian Day" : .Rows(4)(1 + Ln) = Format(JD, "#########.#####") & " " : .Rows(4)(0 + Ln) = " יום יוליאני "
            .Rows.Add() : .Rows(5)(2 + Ln) = " Day From Creation" : .Rows(5)(1 + Ln) = Format(JD - 348345.0#, "#########.###") & " " : _
            .Rows(5)(0 + Ln) = " ימים מבריאת העולם "
            .Rows.Add() : .Rows(6)(2 + Ln) = " Delta T" : .Rows(6)(1 + Ln) = CLng(DeltaT(JD)) & " Seconds " : .Rows(6)(0 + Ln) = " Delta T"
            .Rows.Add() : .Rows(7)(2 + Ln) = " Ephemeris Julian Day" : .Rows(7)(1 + Ln) = Format(JD + DeltaT(JD) / 86400, "#########.###") & " " : _
            .Rows(7)(0 + Ln) = "יום יוליאני אפימרי"
            .Rows.Add() : .Rows(8)(2 + Ln) = " Apparent Sun Longitude" : .Rows(8)(1 + Ln) = Format(Sun, "##0.###") & " " : .Rows(8)(0 + Ln) = " אורך השמש "
            .Rows.Add() : .Rows(9)(2 + Ln) = " Appar. Right Ascension" : .Rows(9)(1 + Ln) = Format(AppRa, "##0.###") & " " : .Rows(9)(0 + Ln) = " עלייה ישרה "
            .Rows.Add() : .Rows(10)(2 + Ln) = " Appar. Declination0" : .Rows(10)(1 + Ln) = Format(AppDecl, "##0.###") & " " : .Rows(10)(0 + Ln) = " נטייה "
            .Rows.Add() : .Rows(11)(2 + Ln) = " Hours Angle" : .Rows(11)(1 + Ln) = Format(H, "##0.###") & " " : .Rows(11)(0 + Ln) = " זווית השעה "
            .Rows.Add() : .Rows(12)(2 + Ln) = " Sun Azimuth" : .Rows(12)(1 + Ln) = Format(Az, "##0.###") & " " : .Rows(12)(0 + Ln) = " אזימוט "
            .Rows.Add() : .Rows(13)(2 + Ln) = " Sun Altitude" : .Rows(13)(1 + Ln) = Format(Hr, "##0.###") & " " : .Rows(13)(0 + Ln) = " רום השמש "
            Dim i As Integer
            For i = 0 To 13
                .Rows(i)(0) = Format(i, "00")
            Next
        End With
        Return Dt
    End Function

    ''' <summary>
    ''' Joins the names of the displayed zmanim, each followed by a tab, after an opening tab.
    ''' </summary>
    Private Function TitleLineString(ByVal dtZmanim As DataTable) As String
        Dim Zn As String = vbTab, i As Byte
        For i = 0 To dtZmanim.Rows.Count - 1
            Dim Rd As DataRow = dtZmanim.Rows(i)

            If Rd("ZmanDisplay") Then
                Zn += Rd("ZmanName") + vbTab
            End If
            Rd = Nothing
        Next
        Return Zn
    End Function

    ''' <summary>
    ''' Returns the UTtimeArr time of the last displayed zman whose name contains Name, or 0 when
    ''' none does; later matches replace earlier ones.
    ''' </summary>
    Private Function סזקש(ByVal Name As String, ByVal dtZmanim As DataTable) As Double
        סזקש = 0
        Dim i As Byte
        For i = 0 To dtZmanim.Rows.Count - 1
            Dim Rd As DataRow = dtZmanim.Rows(i)
            If (Rd("ZmanName").Contains(Name) And Rd("ZmanDisplay")) Then סזקש = UTtimeArr(i)
            Rd = Nothing
        Next i
    End Function

    ''' <summary>
    ''' Calculates zman row MS on the first and last days of JD's week and formats both with the
    ''' row's view options. With "Mukdam" it returns only the one with the earlier time of day;
    ''' otherwise it returns a range, shortened when asked or when either value is not a time.
    ''' </summary>
    Public Function From_1_to_7_Fun(ByVal JD As Double, ByVal MS As Integer, ByVal SP As CSS.PlaceProperties, _
                                        ByVal Details As String, ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, ByVal TextLanguage As Byte, _
                                        ByVal ShortString As Boolean, ByVal RoundRule As String) As String
        From_1_to_7_Fun = ""
        Dim DR As DataRow = dtZmanim.Rows(MS)
        Dim Wd As Integer = JdToDay(JD, SP.nSummer + SP.nTimeZone)
        ' Weekdays run 1 to 7, so for JD on weekday 4 the range is JD - 3 to JD + 3.
        Dim NJD_Start As Double = JD - Wd + 1
        Dim NJD_End As Double = JD - Wd + 7

        Dim Dd1 As Double = CalculateZmanFun(NJD_Start, MS, dtZmanim, SP, dtLocations, 0, True)
        Dim Dd7 As Double = CalculateZmanFun(NJD_End, MS, dtZmanim, SP, dtLocations, 0, True)
        Dim s1 As String = JdToZman(Dd1, SP, DR.Item("ViewOption"), DR.Item("Lang"), "אשכנז", Details, RoundRule)
        Dim s7 As String = JdToZman(Dd7, SP, DR.Item("ViewOption"), DR.Item("Lang"), "אשכנז", Details, RoundRule)

        ' A "Mukdam" detail, matched without regard to case, returns only the earlier of the two
        ' times of day. This check runs before the IsTime test.
        If Details.ToLower = "Mukdam".ToLower Then
            ' Each time is measured from its own day's start; on a tie s7 is returned.
            If Dd1 - NJD_Start < Dd7 - NJD_End Then Return s1 Else Return s7
        End If
        If Not IsTime(s1) Or Not IsTime(s7) Then ShortString = True
        ' Same values give one value; two "HH:mm" values with the same hour share it, so "18:05"
        ' and "18:32" give "18:05-32", while "18:55" and "19:10" give "18:55-19:10".
        If ShortString Then
            If s1 = s7 Then Return s1
            Dim ar1() As String = Split(s1, ":")
            Dim ar7() As String = Split(s7, ":")
            If ar1.Length = 2 And ar7.Length = 2 Then
                If ar1(0) = ar7(0) Then Return s1 & "-" & ar7(1) Else Return s1 & "-" & s7
            Else
                Return s1 & "-" & s7
            End If
        End If
        Return s1 & "-" & s7
    End Function

    ''' <summary>
    ''' Returns the day's displayed zmanim as one string, each followed by a tab, using the same
    ''' place, summer and From_1_to_7 rules as DataLineCaption. The row's Lang is passed as
    ''' From_1_to_7_Fun's text language.
    ''' </summary>
    Private Function DataLineString(ByVal JD As Double, ByVal SP As CSS.PlaceProperties, ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable, _
                  Optional ByVal ShortString As Boolean = True) As String
        DataLineString = ""
        Dim TP As CSS.PlaceProperties = SP

        Dim i As Byte, Ns As Byte = 0
        For i = 0 To dtZmanim.Rows.Count - 1
            Dim Rd As DataRow = dtZmanim.Rows(i)
            If Rd("SpecialLoaction") Then
                Dim Sname As String = dtZmanim.Rows(i)("Hebrew"), Rname As String = dtZmanim.Rows(i)("Region")
                TP = NameToLocationProperties(Sname, Rname, False, dtLocations)
            Else
                TP = SP
            End If
            If SelDllClock = cClock.Auto Then TP.nSummer = AutoSummerTime(UTtimeArr(i), TP) Else TP.nSummer = SelDllClock
            If Rd("ZmanDisplay") Then
                Ns += 1
                Dim Detailes As String = Rd("Details").ToString
                Dim RoundStr As String = Rd("RoundRule").ToString
                Dim From_1_to_7 As Boolean = Rd("From_1_to_7")
                Dim Zman As String
                If Not From_1_to_7 Then
                    Zman = JdToZman(UTtimeArr(i), TP, Rd("ViewOption"), Rd("Lang"), "אשכנז", Detailes, RoundStr)
                Else
                    If CheckTodayTomorrow(Rd("Today_Is"), Rd("Tommorow_Is"), JdToCivilDate(JD, TP.nSummer + TP.nTimeZone), TP, JD) Then
                        Zman = From_1_to_7_Fun(JD, i, TP, Detailes, dtZmanim, dtLocations, Rd("Lang"), ShortString, RoundStr)
                    Else
                        Zman = ""
                    End If

                End If

                DataLineString &= Zman & vbTab
            End If
            Rd = Nothing
        Next

    End Function

    ''' <summary>
    ''' Asks for a Hebrew year and builds a tab-separated text covering every week from the week of
    ''' day 1 of month 1 to about 400 days later. For each weekday 1 it writes two lines per place,
    ''' one dated at the week start and one dated six days later, and ends the week with the
    ''' earliest time of day found for zmanim whose name contains "סוף זמן ק". The text is then
    ''' saved to a fixed file.
    ''' </summary>
    Public Sub למברג(ByVal Password As Long, ByVal SP As CSS.PlaceProperties, ByVal dtZmanim As DataTable, ByVal dtLocations As DataTable)
        ' Any key but the expected one leaves without doing anything.
        If Password <> &H200000000 Then Exit Sub
        Dim Mm As Integer, Dy As Integer, Nj As Double, Wd As Integer

        Dim Hd As CSS.Hebrew_Date, S As String = "", hs As Date, ht As Date

        MsgBox("מחייב הפעלת CHABAD.UniZman")

        ' The reply is converted to Short, so empty or non-numeric input throws.
        Dim Hyear As Short = InputBox("Input Hyear!", , 5777)
        Dim MonthInYear As Integer = 12 : If SignYear(Hyear) = "מעוברת" Then MonthInYear = 13
        S = "Chabad " & Gim(Hyear, True)
        S &= vbTab & TitleLineString(dtZmanim) & vbNewLine

        Dim BaseNum As Double = HebDateToJd(HebrewDate(Hyear, 1, 1, 12), SP.nSummer + SP.nTimeZone)
        Dim xDy As Short = JdToDay(BaseNum, SP.nTimeZone + SP.nSummer)
        ' Nju is weekday 1 of the week holding day 1 of month 1, so the loop starts on a week
        ' boundary.
        Dim Nju As Double = BaseNum - xDy + 1

        For Nj = Nju To BaseNum + 400
            Hd.Year = Hyear : Hd.Month = Mm : Hd.Day = Dy
            Wd = JdToDay(Nj, SP.nTimeZone + SP.nSummer)
            If Wd = 1 Then
                ' hs starts as the time of day of the week start, using the summer setting of the
                ' week's last day.
                SP.nSummer = AutoSummerTime(Nj + 6, SP)
                hs = JdToDate(Nj, SP.nSummer + SP.nTimeZone)

                For Il As Short = 0 To 4
                    Select Case Il
                        Case 0 : SP = PlaceDataByNumber(25)
                        Case 1 : SP = PlaceDataByNumber(6)
                        Case 2 : SP = PlaceDataByNumber(0)
                        Case 3 : SP = PlaceDataByNumber(8)
                        Case 4 : SP = PlaceDataByNumber(27)
                        Case 5 : SP = PlaceDataByNumber(28)
                    End Select
                    Dim StrSakiaza As String = "סוף זמן ק"
                    CalculateZmanim(Nj, dtZmanim, SP, dtLocations, -1)
                    ht = JdToDate(סזקש(StrSakiaza, dtZmanim), SP.nSummer + SP.nTimeZone)
                    ' Only the time of day is compared, so hs keeps the earliest such time over
                    ' the week's places and both days.
                    If hs.TimeOfDay.TotalHours > ht.TimeOfDay.TotalHours Then hs = ht
                    S &= SP.HebName & vbTab & HebDate(Nj, SP, 1, True) & vbTab & DataLineString(Nj, SP, dtZmanim, dtLocations) & vbNewLine

                    CalculateZmanim(Nj + 6, dtZmanim, SP, dtLocations, -1)
                    ht = JdToDate(סזקש(StrSakiaza, dtZmanim), SP.nSummer + SP.nTimeZone)
                    If hs.TimeOfDay.TotalHours > ht.TimeOfDay.TotalHours Then hs = ht
                    SP.nSummer = AutoSummerTime(Nj + 6, SP)
                    If Il <> 4 Then
                        ' DataLineString reads UTtimeArr after the CalculateZmanim call for Nj + 6
                        ' above, while its Nj argument affects only From_1_to_7 rows.
                        S &= SP.HebName & vbTab & HebDate(Nj + 6, SP, 1, True) & vbTab & DataLineString(Nj, SP, dtZmanim, dtLocations) & vbNewLine
                    Else
                        S &= SP.HebName & vbTab & HebDate(Nj + 6, SP, 1, True) & vbTab & DataLineString(Nj, SP, dtZmanim, dtLocations)
                        ' Seconds above 30 are rounded up to the next minute, so 05:41:45 becomes
                        ' 05:42:00; 30 seconds or less are dropped by the "HH:mm" format, so
                        ' 05:41:20 shows as 05:41.
                        If hs.Second > 30 Then
                            hs = hs.AddSeconds(-hs.Second) : hs = hs.AddMinutes(1)
                        End If
                        S &= vbTab & Format(hs.AddHours(SP.nSummer), "HH:mm") & vbNewLine

                    End If

                Next
            End If

        Next
        SaveUnicodeTextFile("E:\Dropbox\AA_Valsavan_Docs\Excel\dorlerix_" & Hyear.ToString & ".txt", S)
    End Sub


End Class
