' Converts between civil (Julian or Gregorian) dates and Julian Day numbers, decides
' daylight-saving status by region, and turns a Julian Day into display text for many named views.
' LDTNJD and NJDTLD are the two directions of the date conversion, and nearly every other routine
' runs through one of them; JdToDay supplies the weekday as 1 for Sunday through 7 for Saturday.
' JdToZman is the entry point for views: it splits a "Zone/Event" key and passes the event to the
' civil, Hebrew, time, astronomy, study or table handlers, some of which call JdToZman again. A
' Julian Day here counts from noon in UT, and local time is JD plus the zone and summer offsets
' divided by 24. Two resource tables are loaded on their first use and kept for later calls.
Option Explicit On
Imports System.Globalization

Public Module ModCivilDate

    ''' <summary>
    ''' Values of the Details argument that the civil "Month" view compares against to choose short
    ''' names, long names or month numbers.
    ''' </summary>
    Public Const CDF_WordsLong As String = "Words Long"
    Public Const CDF_WordsShort As String = "Words Short"
    Public Const CDF_Num As String = "Num"
    ''' <summary>
    ''' Region names compared with TP.sRegion by AutoSummerTime, IsChool and the "Mashiv Haruach"
    ''' view; "Cairo" and "Australasia" are matched there as literals, not through constants.
    ''' </summary>
    Public Const Region_Israel As String = "Israel"
    Public Const Region_US As String = "US"
    Public Const Region_OLD_US As String = "OLD_US"
    Public Const Region_Canada As String = "Canada"
    Public Const Region_Europe As String = "Europe"
    Public Const Region_Brazil As String = "Brazil"
    Public Const Region_Mexico As String = "Mexico"
    Public Const Region_Else As String = "Else"
    ''' <summary>
    ''' Byte aliases of cLanguage members, so a Select Case on a Byte language code can use them as
    ''' constant cases.
    ''' </summary>
    Public Const LanguageEnglish As Byte = cLanguage.English, LanguageHebrew As Byte = cLanguage.Hebrew, LanguageFrench As Byte = cLanguage.French
    ''' <summary>
    ''' Named values for the Boolean selectors of NewLdate and FindDayInMonth: b_First means count
    ''' from the start of the month (or convert old to new), b_Last means count from the end.
    ''' </summary>
    Public Const b_Last As Boolean = False
    Public Const b_First As Boolean = True

    ''' <summary>
    ''' The invariant culture's calendar, used for week-of-year numbers so the result does not
    ''' follow the user's regional settings.
    ''' </summary>
    Dim myCal As Calendar = CultureInfo.InvariantCulture.Calendar
    Public dtParashotNames As DataTable = New DataTable
    Public dvParashotNames As DataView = New DataView

    Public dtDescriptionDictionary As DataTable = New DataTable
    Public dvDescriptionDictionary As DataView = New DataView

    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"
    Public Function DateToJD(MyDate As DateTime, TimeZone As Single) As Double
        ' TotalHours keeps minutes and seconds as a fraction, so 06:30 gives 6.5.
        Dim Hrs = MyDate.TimeOfDay.TotalHours
        ' The 1e-6 hour nudge keeps an exact local midnight (JD ending in .5) above the half.
        ' Otherwise CInt in NJDTLD could round it to even and report the previous day. Summer is
        ' passed as 0, so TimeZone must already include any daylight offset.
        LDTNJD(DateToJD, TimeZone, 0, CShort(MyDate.Year), CShort(MyDate.Month), CShort(MyDate.Day), Hrs + 0.000001)
    End Function
    ''' <summary>
    ''' Builds midnight of the date and adds Hours, so an Hours value of 24 or more rolls into the
    ''' following day.
    ''' </summary>
    Public Function CivilDateToDate(MyDate As CSS.Civil_Date) As DateTime
        Return New DateTime(MyDate.Year, MyDate.Month, MyDate.Day).AddHours(MyDate.Hours)
    End Function
    ''' <summary>
    ''' Same conversion as DateToJD, including the 1e-6 hour nudge, but from a Civil_Date and with a
    ''' Double zone.
    ''' </summary>
    Public Function CivilDateToJD(MyDate As CSS.Civil_Date, TimeZone As Double) As Double
        LDTNJD(CivilDateToJD, TimeZone, 0, MyDate.Year, MyDate.Month, MyDate.Day, MyDate.Hours + 0.000001)
    End Function
    ''' <summary>
    ''' No nudge is needed here: the zone given to LDTNJD is handed back to JdToDay, so it cancels
    ''' and the weekday comes from the civil date itself. For Saturday 1 January 2000, JdToDay
    ''' floors JD - 0.5 + zone/24 to 2451544 and returns 7.
    ''' </summary>
    Public Function CivilDateToDay(MyDate As CSS.Civil_Date, TimeZone As Double) As Short
        Dim JD As Double
        LDTNJD(JD, TimeZone, 0, MyDate.Year, MyDate.Month, MyDate.Day, MyDate.Hours)
        Return JdToDay(JD, TimeZone)
    End Function
    ''' <summary>
    ''' Both ends use the Hebrew-language civil month names and are joined with " - " only when they
    ''' differ, so a span inside one month shows one name and a span from January into February
    ''' shows both.
    ''' </summary>
    Public Function CivilMonthTitle(FirstDayCivilDate As CSS.Civil_Date, LastDayCivilDate As CSS.Civil_Date)
        Dim result As String = LangLoaziMonthName(FirstDayCivilDate.Month, LanguageHebrew)
        Dim nextmonth As String
        nextmonth = LangLoaziMonthName(LastDayCivilDate.Month, LanguageHebrew)
        If result <> nextmonth Then result &= " - " & nextmonth
        Return result
    End Function

    ''' <summary>
    ''' Works at zone 0 in both directions, so the hour of day carries through and AddDays may be
    ''' fractional. From 31 January at 10:00, adding 1.5 gives 1 February at 22:00.
    ''' </summary>
    Public Function AddDaysToCivilDate(MyDate As CSS.Civil_Date, AddDays As Single) As CSS.Civil_Date
        Dim JD As Double
        LDTNJD(JD, 0, 0, MyDate.Year, MyDate.Month, MyDate.Day, MyDate.Hours)
        JD += AddDays
        Return JdToCivilDate(JD, 0)
    End Function
    ''' <summary>
    ''' Only Month and Year change and the month wraps at most once, so Month + AddMonths must lie
    ''' within -11 to 24 for a valid month; Day and Hours are returned as given. From November,
    ''' adding 3 gives 14, which wraps to February of the next year.
    ''' </summary>
    Public Function AddMonthsToCivilDate(MyDate As CSS.Civil_Date, AddMonths As Single) As CSS.Civil_Date
        MyDate.Month += AddMonths
        Select Case MyDate.Month
            Case Is <= 0
                MyDate.Month += 12
                MyDate.Year -= 1
            Case Is > 12
                MyDate.Month -= 12
                MyDate.Year += 1
        End Select
        Return MyDate
    End Function
    ''' <summary>
    ''' Total offset from UT in hours: the standard zone plus the summer offset.
    ''' </summary>
    Friend Function Tz_Sm(TP As CSS.PlaceProperties) As Single
        Return TP.nTimeZone + TP.nSummer

    End Function
    ''' <summary>
    ''' Maps a Gregorian month and day to a twelve-month scheme of alternating 31- and 30-day months
    ''' (OldToNew = b_First) or back (b_Last), going through the day of the year. Both tables add up
    ''' to the year's length, 365 or 366, because the eleventh month of the new scheme gets its 31st
    ''' day only in leap years.
    ''' </summary>
    Friend Sub NewLdate(Lyear As Short, ByRef OldMonth As Short, ByRef OldDay As Short, ByRef NewMonth As Short,
            ByRef NewDay As Short, ByRef OldToNew As Boolean)
        ' Index 0 of each table is left empty; months are looked up by their number 1 to 12.
        Dim MonthToDays = New Short(12) {}
        Dim DaysToMonth = New Short(12) {}

        Dim TotalDays As Short
        Dim M, D As Short

        ' Each length is two characters at position M*3-2, so M = 2 reads "28" from position 4
        ' before the leap-year rules adjust it.
        Dim MonthDays As String = "31 28 31 30 31 30 31 31 30 31 30 31 "
        For M = 1 To 12
            D = Val(Mid(MonthDays, M * 3 - 2, 2))
            If M = 2 Then
                If Lyear Mod 4 = 0 Then D = 29
                If Lyear Mod 100 = 0 Then D = 28
                If Lyear Mod 400 = 0 Then D = 29
            End If
            MonthToDays(M) = D
        Next
        For M = 1 To 12
            ' Mod binds tighter than +, so odd months get 31 days and even months 30.
            D = 30 + M Mod 2
            If M = 11 Then
                D = 30
                If Lyear Mod 4 = 0 Then D = 31
                If Lyear Mod 100 = 0 Then D = 30
                If Lyear Mod 400 = 0 Then D = 31
            End If
            DaysToMonth(M) = D
        Next
        Dim CountedDays As Short = 0

        ' b_First is True, so a True OldToNew converts from the Gregorian date to the new scheme.
        Select Case OldToNew
            Case b_First
                TotalDays = 0
                For M = 1 To OldMonth - 1
                    TotalDays += MonthToDays(M)
                Next
                TotalDays += OldDay


                ' Walks whole months of the new scheme while the next one still ends before
                ' TotalDays; the remainder is the day. For 1 March in a common year TotalDays = 31
                ' + 28 + 1 = 60; January's 31 fit, but adding the second month's 30 would reach
                ' 61, so the result is month 2, day 29.
                M = 0
                While CountedDays + DaysToMonth(M + 1) < TotalDays
                    M += 1
                    CountedDays += +DaysToMonth(M)
                End While
                NewMonth = M + 1
                NewDay = TotalDays - CountedDays
            Case b_Last
                TotalDays = 0
                For M = 1 To NewMonth - 1
                    TotalDays += DaysToMonth(M)
                Next
                TotalDays += NewDay


                ' The same walk over Gregorian month lengths gives the Gregorian month and day for
                ' the day of the year.
                M = 0
                CountedDays = 0
                While CountedDays + MonthToDays(M + 1) < TotalDays
                    M += 1
                    CountedDays += MonthToDays(M)
                End While
                OldMonth = M + 1
                OldDay = TotalDays - CountedDays
        End Select
    End Sub
    ''' <summary>
    ''' Fills the implicit function-name return value field by field.
    ''' </summary>
    Public Function CivilDate(Year As Short, Month As Short, Day As Short, Hrs As Double) As CSS.Civil_Date

        With CivilDate
            .Year = Year
            .Month = Month
            .Day = Day
            .Hours = Hrs
        End With
    End Function

    ''' <summary>
    ''' Any error, for example NJDTLD leaving the outputs at zero for an out-of-range JD so the
    ''' DateTime constructor throws, jumps to EndFunc and returns 9 September 9999 as a sentinel
    ''' instead of an exception.
    ''' </summary>
    Public Function JdToDate(JD As Double, TimeZone As Double) As DateTime
        On Error GoTo EndFunc : Dim Ly, Lm, Ld As Short : Dim Hrs As Single
        NJDTLD(JD, TimeZone, 0, Ly, Lm, Ld, Hrs)
        Return New DateTime(Ly, Lm, Ld).AddHours(Hrs)
EndFunc:
        Return New DateTime(9999, 9, 9)
    End Function
    ''' <summary>
    ''' Same pattern as JdToDate; a failure returns the Civil_Date 9 September 9999 at 12 hours.
    ''' </summary>
    Public Function JdToCivilDate(JD As Double, TimeZone As Double) As CSS.Civil_Date
        On Error GoTo EndFunc : Dim Ly, Lm, Ld As Short : Dim Hrs As Single
        NJDTLD(JD, TimeZone, 0, Ly, Lm, Ld, Hrs)
        Return CivilDate(Ly, Lm, Ld, Hrs)
EndFunc:
        Return CivilDate(9999, 9, 9, 12)
    End Function
    ''' <summary>
    ''' Milliseconds are ignored; 13:30:36 gives 13 + 0.5 + 0.01 = 13.51.
    ''' </summary>
    Public Function Date_To_Hour(D As Date) As Single
        Dim h = D.Hour
        Dim m = D.Minute
        Dim s = D.Second
        Return h + m / 60 + s / 3600
    End Function
    ''' <summary>
    ''' Accepts "h", "h:m" or "h:m:s": "7:30" gives 7.5 and "1:00:36" gives 1.01. Val reads leading
    ''' digits and gives 0 for text without any, and four or more parts return 0.
    ''' </summary>
    Public Function TimeString_To_Hour(TimeString As String) As Double
        Dim TimeArray = TimeString.Split(":")
        Select Case TimeArray.Length
            Case 1 : Return Val(TimeArray(0))
            Case 2 : Return Val(TimeArray(0)) + Val(TimeArray(1)) / 60
            Case 3 : Return Val(TimeArray(0)) + Val(TimeArray(1)) / 60 + Val(TimeArray(2)) / 3600
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Day numbers follow JdToDay, 1 for Sunday to 7 for Saturday. Languages without their own
    ''' branch, Hebrew among them, fall to the last Case Else. An out-of-range day gives a fixed
    ''' placeholder, except in the Yiddish branch, which has no Case Else and so returns the empty
    ''' string set first.
    ''' </summary>
    Public Function WeekDayNameLang(i As Short, MyLanguage As Byte) As String
        WeekDayNameLang = ""
        Select Case MyLanguage
            Case LanguageEnglish
                Select Case i
                    Case 1 : WeekDayNameLang = "Sunday"
                    Case 2 : WeekDayNameLang = "Monday"
                    Case 3 : WeekDayNameLang = "Tuesday"
                    Case 4 : WeekDayNameLang = "Wednesday"
                    Case 5 : WeekDayNameLang = "Thursday"
                    Case 6 : WeekDayNameLang = "Friday"
                    Case 7 : WeekDayNameLang = "Saturday "
                    Case Else : WeekDayNameLang = "אין"
                End Select
            Case LanguageFrench
                Select Case i
                    Case 1
                        WeekDayNameLang = "dimanche"
                    Case 2
                        WeekDayNameLang = "lundi"
                    Case 3
                        WeekDayNameLang = "mardi"
                    Case 4
                        WeekDayNameLang = "mercredi"
                    Case 5
                        WeekDayNameLang = "jeudi"
                    Case 6
                        WeekDayNameLang = "vendredi"
                    Case 7
                        WeekDayNameLang = "shabbat"
                    Case Else
                        WeekDayNameLang = "-"
                End Select

            Case cLanguage.Portuguese
                Select Case i
                    Case 1 : WeekDayNameLang = "Domingo"
                    Case 2 : WeekDayNameLang = "Segunda"
                    Case 3 : WeekDayNameLang = "Terça"
                    Case 4 : WeekDayNameLang = "Quarta"
                    Case 5 : WeekDayNameLang = "Quinta"
                    Case 6 : WeekDayNameLang = "Sexta"
                    Case 7 : WeekDayNameLang = "Sábado"
                    Case Else : WeekDayNameLang = "-"
                End Select
            Case cLanguage.Persian

                Select Case i
                    Case 1 : WeekDayNameLang = "یکشنبه"
                    Case 2 : WeekDayNameLang = "دوشنبه"
                    Case 3 : WeekDayNameLang = "سه شنبه"
                    Case 4 : WeekDayNameLang = "چهارشنبه"
                    Case 5 : WeekDayNameLang = "پنجشنبه"
                    Case 6 : WeekDayNameLang = "جمعه"
                    Case 7 : WeekDayNameLang = "شبات"
                    Case Else : WeekDayNameLang = "אין"
                End Select
            Case cLanguage.Yiddish
                Select Case i
                    Case 1 : WeekDayNameLang = "זונטאג"
                    Case 2 : WeekDayNameLang = "מאנטאג"
                    Case 3 : WeekDayNameLang = "דינסטאג"
                    Case 4 : WeekDayNameLang = "מיטוואך"
                    Case 5 : WeekDayNameLang = "דאנערשטאג"
                    Case 6 : WeekDayNameLang = "פרייטאג"
                    ' GM turns the caret in this name into a double-quote character.
                    Case 7 : WeekDayNameLang = GM("שב^ק")
                End Select
            Case Else
                Select Case i
                    Case 1 : WeekDayNameLang = "ראשון"
                    Case 2 : WeekDayNameLang = "שני"
                    Case 3 : WeekDayNameLang = "שלישי"
                    Case 4 : WeekDayNameLang = "רביעי"
                    Case 5 : WeekDayNameLang = "חמישי"
                    Case 6 : WeekDayNameLang = "שישי"
                    Case 7 : WeekDayNameLang = "שבת "
                    Case Else : WeekDayNameLang = "אין"

                End Select
        End Select

        Return WeekDayNameLang
    End Function
    ''' <summary>
    ''' Returns 1 when JD falls inside the place's daylight-saving period and 0 otherwise; JD = 0
    ''' and regions without a branch return 0. Changeovers are built as UT Julian Days from the
    ''' local standard-time year of JD, so they compare directly with JD.
    ''' </summary>
    Public Function AutoSummerTime(JD As Double, TP As CSS.PlaceProperties) As Short
        ' Static locals keep their values between calls, but each branch sets the ones it reads
        ' before reading them.
        Static TempDay As Short
        Static SummerEnds As Double
        Static SummerBegins As Double
        ' A copy of the place with the summer offset cleared, so changeover instants are computed
        ' in local standard time.
        Dim tz As New CSS.PlaceProperties With {.nTimeZone = TP.nTimeZone, .nSummer = 0}
        If JD = 0 Then Return 0
        Static Ly, Lm, Ld As Short
        Static Ls As Single
        ' Ly, the civil year of JD in local standard time, decides which year's changeovers are
        ' computed.
        NJDTLD(JD, TP.nTimeZone, 0, Ly, Lm, Ld, Ls)
        Select Case TP.sRegion

            ' FindDayInMonth takes weekday (1 = Sunday), first or last, which occurrence, month,
            ' year and local hour, so this is the first Sunday of April to the last Sunday of
            ' October, each at 02:00.
            Case Region_OLD_US
                SummerBegins = FindDayInMonth(1, True, 1, 4, Ly, 2, tz)
                SummerEnds = FindDayInMonth(1, False, 1, 10, Ly, 2, tz)
            Case Region_US, Region_Canada
                ' Second Sunday of March to the first Sunday of November.
                SummerBegins = FindDayInMonth(1, True, 2, 3, Ly, 2, tz)
                SummerEnds = FindDayInMonth(1, True, 1, 11, Ly, 2, tz)
            Case Region_Mexico
                SummerBegins = FindDayInMonth(1, True, 1, 4, Ly, 2, tz)
                SummerEnds = FindDayInMonth(1, False, 1, 10, Ly, 2, tz)
            Case Region_Europe
                ' Last Sunday of March to the last Sunday of October.
                SummerBegins = FindDayInMonth(1, False, 1, 3, Ly, 2, tz)
                SummerEnds = FindDayInMonth(1, False, 1, 10, Ly, 2, tz)
            Case "Cairo"
                Static April30JD, Sep30JD As Double
                ' April30JD - TempDay + 6 is the Friday of the week holding 30 April, and a week
                ' is taken off when 30 April falls before Friday. If 30 April is a Thursday (5),
                ' +1 lands on 1 May and -7 gives 24 April; a Saturday gives 29 April.
                LDTNJD(April30JD, TP.nTimeZone, 0, Ly, 4, 30, 2)
                TempDay = JdToDay(April30JD, tz.nSummer + tz.nTimeZone)
                SummerBegins = April30JD - TempDay + 6
                If TempDay < 6 Then SummerBegins -= 7

                LDTNJD(Sep30JD, TP.nTimeZone, 0, Ly, 9, 30, 2)
                TempDay = JdToDay(Sep30JD, tz.nSummer + tz.nTimeZone)
                ' The same step with 5 gives the last Thursday on or before 30 September.
                SummerEnds = Sep30JD - TempDay + 5
                If TempDay < 5 Then SummerEnds -= 7
            Case "Australasia"
                ' Southern-hemisphere order: summer ends early in the year and begins late, so
                ' this branch returns 0 only strictly between the first Sunday of April and the
                ' first Sunday of October, 1 otherwise, and never reaches the shared test below.
                SummerEnds = FindDayInMonth(1, True, 1, 4, Ly, 2, tz)
                SummerBegins = FindDayInMonth(1, True, 1, 10, Ly, 2, tz)
                If JD > SummerEnds And JD < SummerBegins Then
                    Return 0
                Else : Return 1
                End If


            Case Region_Brazil
                ' Ends on the third Sunday of February and begins on the first Sunday of November,
                ' tested in the same inverted way.
                SummerEnds = FindDayInMonth(1, True, 3, 2, Ly, 2, tz)
                SummerBegins = FindDayInMonth(1, True, 1, 11, Ly, 2, tz)
                If JD > SummerEnds And JD < SummerBegins Then
                    Return 0
                Else : Return 1
                End If
            Case Region_Israel
                If Summer2013 = True Then
                    Dim CivilDateOfJD As CSS.Civil_Date
                    CivilDateOfJD = JdToCivilDate(JD, tz.nTimeZone)
                    Dim StartIsraelSummer As Double = CivilDateToJD(CivilDate(CivilDateOfJD.Year, 3, 31, 2), tz.nTimeZone)
                    TempDay = JdToDay(StartIsraelSummer, tz.nSummer + tz.nTimeZone)
                    ' 31 March - (TempDay + 1) is the Friday before the last Sunday of March: a
                    ' Sunday 31 March gives 29 March, a Saturday 31 March gives 31 - 8 = 23 March.
                    SummerBegins = StartIsraelSummer - (TempDay + 1)

                    Dim EndIsraelSummer As Double = CivilDateToJD(CivilDate(CivilDateOfJD.Year, 10, 31, 2), tz.nTimeZone)
                    TempDay = JdToDay(EndIsraelSummer, tz.nSummer + tz.nTimeZone)
                    ' 31 October - TempDay + 1 is the Sunday on or before 31 October, the last
                    ' Sunday of that month.
                    SummerEnds = EndIsraelSummer - TempDay + 1


                Else
                    If NewIsraelSummerTime = True Then
                        Dim CivilDateOfJD As CSS.Civil_Date
                        CivilDateOfJD = JdToCivilDate(JD, tz.nTimeZone)
                        ' SummerEnds holds 31 March here only until the October date below
                        ' replaces it.
                        SummerEnds = CivilDateToJD(CivilDate(CivilDateOfJD.Year, 3, 31, 2), tz.nTimeZone)
                        TempDay = JdToDay(SummerEnds, tz.nSummer + tz.nTimeZone)
                        SummerBegins = SummerEnds - (TempDay + 1)
                        Dim EndIsraelSummer_New As Double = CivilDateToJD(CivilDate(CivilDateOfJD.Year, 10, 1, 2), tz.nTimeZone)
                        TempDay = JdToDay(EndIsraelSummer_New, tz.nSummer + tz.nTimeZone)
                        ' 1 October - TempDay + 8 is one week after the Sunday on or before 1
                        ' October, so it falls from 2 to 8 October; a Sunday 1 October gives 1 - 1
                        ' + 8 = 8 October.
                        SummerEnds = EndIsraelSummer_New - TempDay + 8
                        Dim ChangeHebDate = JdToHebDate(SummerEnds, tz.nTimeZone)
                        ' When that Sunday is Hebrew day 2 of month 1, the change moves one day
                        ' later.
                        If ChangeHebDate.Month = 1 And ChangeHebDate.Day = 2 Then SummerEnds += 1
                    Else
                        Static HebYear, HebMonth, HebDay As Short
                        Dim StartIsraelSummer_Old As Double
                        NJDTHD(JD, TP.nTimeZone, 0, HebYear, HebMonth, HebDay, Ls)
                        ' The civil year is taken as the Hebrew year of JD minus 3760.
                        Ly = HebYear - 3760
                        LDTNJD(StartIsraelSummer_Old, TP.nTimeZone, 0, Ly, 4, 2, 2)
                        TempDay = JdToDay(StartIsraelSummer_Old, tz.nSummer + tz.nTimeZone)
                        ' From 2 April the Friday of its week is found, and a week is removed
                        ' whenever 2 April is a Friday or earlier in the week, which gives the
                        ' last Friday strictly before 2 April.
                        SummerBegins = StartIsraelSummer_Old - TempDay + 6
                        If TempDay <= 6 Then SummerBegins -= 7
                        ' Day 10 of Hebrew month 1 at 02:00; SummerEnds becomes the Sunday on or
                        ' before it, since TempDay - 1 days are taken off.
                        Dim HD = HebrewDate(HebYear, 1, 10, 2)
                        Dim Berosh = HebDateToJd(HD, tz.nTimeZone)
                        TempDay = JdToDay(Berosh, tz.nSummer + tz.nTimeZone)
                        SummerEnds = Berosh - TempDay + 1
                        If TempDay < 1 Then SummerEnds -= 7
                    End If

                End If


            Case Else
                Return 0
        End Select
        ' Every branch that reaches this test leaves the earlier changeover in SummerBegins and
        ' the later one in SummerEnds. The function returns 1 only strictly between them.
        If JD > SummerBegins And JD < SummerEnds Then
            Return 1
        Else
            Return 0

        End If

    End Function


    ''' <summary>
    ''' Finds the JD, at Hour local standard time, of the DaysCount-th occurrence of weekday Day in
    ''' a month, counted forward from the first day (b_First) or backward from the last (b_Last). It
    ''' steps one day at a time until JdToDay matches, then jumps whole weeks the same way. In March
    ''' 2024 the 1st is a Friday, so the scan stops on Sunday 3 March; DaysCount = 2 adds 7 and
    ''' returns 10 March at 02:00.
    ''' </summary>
    Private Function FindDayInMonth(Day As Short, IsFirstDay As Boolean, DaysCount As Short, Month As Short, Year As Short, Hour As Single, tp As CSS.PlaceProperties) As Double
        FindDayInMonth = 0
        Dim DayStep As Short = 0

        Select Case IsFirstDay
            Case b_Last
                Dim M As Short = MonthDays(Year, Month)
                LDTNJD(FindDayInMonth, tp.nTimeZone, 0, Year, Month, M, Hour)
                DayStep = -1
            Case b_First
                LDTNJD(FindDayInMonth, tp.nTimeZone, 0, Year, Month, 1, Hour)
                DayStep = 1

        End Select
        Dim TempDay As Short

        Do
            TempDay = JdToDay(FindDayInMonth, tp.nTimeZone)
            If TempDay = Day Then Exit Do
            FindDayInMonth += DayStep

        Loop

        ' DaysCount = 1 adds nothing; each further occurrence lies 7 days on in the direction of
        ' DayStep.
        FindDayInMonth += DayStep * 7 * (DaysCount - 1)

    End Function
    ''' <summary>
    ''' Local time of day as a TimeSpan: the part of JD past its noon start, less half a day, in
    ''' hours plus the offsets, wrapped once if negative. JD 2451545.25 with a total offset of 2
    ''' gives 24 × (0.25 - 0.5) + 2 = -4, then 20 hours.
    ''' </summary>
    Public Function NjdToTimeSpan(JD As Double, TP As CSS.PlaceProperties) As TimeSpan
        Dim H = 24 * (JD - Int(JD) - 0.5) + TP.nTimeZone + TP.nSummer
        If H < 0 Then H += 24
        Return TimeSpan.FromHours(H)
    End Function
    ''' <summary>
    ''' Converts a UT Julian Day to local civil year, month, day and hour. Day numbers from 2299161
    ''' on get the Gregorian correction and earlier ones stay Julian, matching LDTNJD's cutover in
    ''' the other direction. A JD beyond ±1e10, or a day number that CInt cannot hold, leaves the
    ''' date outputs as they were.
    ''' </summary>
    Public Sub NJDTLD(JD As Double, TimeZone As Double, Summer As Double, ByRef Ly As Short, ByRef Lm As Short, ByRef Ld As Short, ByRef Hours As Double)
        If Math.Abs(JD) > 10000000000.0 Then
            Exit Sub
        End If
        ' The hour comes from the fraction of JD + 0.5, because a Julian Day starts at noon,
        ' shifted by the offsets and passed through FNW24.
        Hours = (Fnw1(JD + 0.5) * 24) + TimeZone + Summer

        Hours = FNW24(Hours)

        Dim l, n, i, j, k, L1, N1 As Integer

        Try
            ' CInt rounds the local JD to the nearest integer, and every local time from just
            ' after one midnight to just before the next rounds to the same day number.
            l = CInt(JD + (((TimeZone + Summer) / 24)))
        Catch ex As Exception
            Exit Sub
        End Try


        Const GregorianCalendar = 2299161
        ' From 15 October 1582 on, N counts century adjustments and j adds back the days by which
        ' the Gregorian count runs ahead of the Julian.
        If l >= GregorianCalendar Then
            N = CInt(Int((l - 1867216 - 0.25) / 36524.25))
            j = l + 1 + N - Int(0.25 * N)
        Else
            j = l
        End If

        ' For JD 2451545.0 at zone 0: l = 2451545, N = 15, j = 2451558, k = 2453082, i = 6715, L1
        ' = 2452653, N1 = 14, so Ld = 429 - 428 = 1, Lm = 13 wraps to 1, and Ly = 2000: 1 January
        ' 2000.
        k = j + 1524
        i = CInt(Int(6680 + ((k - 2439870 - 122.1) / 365.25)))
        L1 = CInt(365 * i + Int(0.25 * i))
        N1 = CInt(Int((k - L1) / 30.6001))
        Ld = CShort(k - L1 - Int(30.6001 * N1))
        ' Months run from March, so N1 - 1 above 12 wraps to January or February. The year i -
        ' 4715 is right for those two months; March to December belong to one year earlier, hence
        ' the decrement.
        Lm = CShort(N1 - 1)
        If Lm > 12 Then Lm -= 12
        Ly = CShort(i - 4715)
        If Lm > 2 Then Ly -= 1
    End Sub

    ''' <summary>
    ''' For the three CalendarWeekRule values it returns the invariant calendar's week of the year
    ''' with Sunday as the first day; any other value returns 999.
    ''' </summary>
    Public Function GetWeekNumber(SelCivilDate As CSS.Civil_Date, CalendarWeekRule As CalendarWeekRule) As Short
        Dim JDJan1Of5776 As Double = CivilDateToJD(CivilDate(SelCivilDate.Year, 1, 1, 12), 0)
        Dim JDJan1Of5776Day As Short = JdToDay(JDJan1Of5776, 0)
        Dim JDFirstSun As Double = CivilDateToJD(CivilDate(SelCivilDate.Year, SelCivilDate.Month, SelCivilDate.Day, 12), 0)

        'First Day of Week
        Select Case CalendarWeekRule

            Case CalendarWeekRule.FirstDay, CalendarWeekRule.FirstFourDayWeek, CalendarWeekRule.FirstFullWeek
                Return myCal.GetWeekOfYear(CivilDateToDate(SelCivilDate), CalendarWeekRule, DayOfWeek.Sunday)

        End Select
        Return 999
    End Function

    ''' <summary>
    ''' Renders JD as local civil date text; a Format not listed falls through to zero-padded
    ''' day-month-year, such as "05-03-2016".
    ''' </summary>
    Public Function Ldate(JD As Double, TimeZone As Double, Summer As Double, Format As String) As String

        Dim Ly, Lm, Ld As Short
        Dim Ls As Single
        ' strLd is the day, strLm the month abbreviation and strLy the year, and every format
        ' below is built from those. For 5 March 2016, "dd-mmm-yyyy" gives "5-MAR-2016".
        NJDTLD(JD, TimeZone, Summer, Ly, Lm, Ld, Ls)

        ' Lm = 3 starts at 50 - 12 = 38, which is "MAR"; Lm = 1 starts at 46, "JAN".
        Const Months As String = " DEC NOV OCT SEP AUG JUL JUN MAY APR MAR FEB JAN"
        Dim strLd As String = Ld.ToString
        ' The same reversed table as LmonthNameEng.
        Dim strLm As String = Mid(Months, 50 - Lm * 4, 3)
        Dim strLy As String = Ly.ToString

        Select Case Format
            ' The two Hebrew-keyed formats take the month name from LangLoaziMonthName instead of
            ' the three-letter table.
            Case "יום חודש שנה"
                Return strLd & " " & LangLoaziMonthName(Lm, LanguageHebrew) & " " & strLy
            Case "חודש ושנה"
                Return LangLoaziMonthName(Lm, LanguageHebrew) & " " & strLy
            Case "dd-mmm-yyyy"
                Return strLd & "-" & strLm & "-" & strLy

            Case "dd/mm/yy"
                ' Ly holds the year, so Mod 100 gives a two-digit year.
                Return strLd & "/" & Strings.Format(Lm, "00") & "/" & Strings.Format(Ly Mod 100, "00")
            Case "dd-mm-yyyy"
                Return strLd & "-" & Lm.ToString & "-" & strLy
            Case "yyyy-mm-dd"
                Return strLy & "-" & Lm.ToString & "-" & strLd
            Case "mm-dd-yyyy"
                Return Lm.ToString & "-" & strLd & "-" & strLy
            Case "dd-mmm"
                Return strLd & "-" & strLm
            Case "mmm-dd-yyyy"
                Return strLm & "-" & strLd & "-" & strLy
            Case "mmm-dd"
                Return strLm & "-" & strLd
            Case "mmm-yyyy"
                Return strLm & " " & strLy

        End Select

        strLm = Lm.ToString
        If Lm < 10 Then strLm = "0" & strLm
        If Ld < 10 Then strLd = "0" & strLd
        Return strLd & "-" & strLm & "-" & strLy


    End Function
    ''' <summary>
    ''' Gregorian Julian Day at 0h UT. January and February count as months 13 and 14 of the year
    ''' before, so the leap day ends the counting year. For 1 January 2000, Lm = 13 and Ly = 1999
    ''' give 1 + 306 + 730134 - 19 + 4 + 1721118.5 = 2451544.5.
    ''' </summary>
    Friend Function JDg(Ly As Short, Lm As Short, Ld As Short) As Double
        ' Lm and Ly are passed ByVal, so this shift leaves the caller's values alone.
        If Lm < 3 Then Lm += 12 : Ly -= 1

        JDg = Ld + (153 * Lm - 457) \ 5 + Int(365.25 * Ly) - Int(Ly * 0.01) + Int(Ly * 0.0025) + 1721118.5
    End Function
    ''' <summary>
    ''' Julian-calendar counterpart of JDg: no century terms, and its constant is two days smaller.
    ''' </summary>
    Friend Function JDj(Ly As Short, Lm As Short, Ld As Short) As Double
        If Lm < 3 Then Lm += 12 : Ly -= 1
        JDj = Ld + (153 * Lm - 457) \ 5 + Int(365.25 * Ly) + 1721116.5
    End Function
    ''' <summary>
    ''' Dates after 4 October 1582, encoded as year.mmdd, use the Gregorian formula and earlier ones
    ''' the Julian. The local hours, less the zone and summer offsets, are added as a fraction of a
    ''' day, so 12:00 local at zone 2 adds 10/24.
    ''' </summary>
    Public Sub LDTNJD(ByRef JD As Double, TimeZone As Double, Summer As Double, Ly As Short, Lm As Short, Ld As Short, hrs As Double)
        ' 5 October 1582 encodes as 1582.1005 and so already counts as Gregorian.
        If (Ly + Lm / 100 + Ld / 10000) > 1582.1004 Then
            JD = JDg(Ly, Lm, Ld)
        Else
            JD = JDj(Ly, Lm, Ld)

        End If
        JD += (hrs - TimeZone - Summer) / 24
    End Sub

    ''' <summary>
    ''' Anchors the hours on 1 January 2000 so they can be formatted as a Date; 25 hours gives 01:00
    ''' on 2 January.
    ''' </summary>
    Friend Function HoursToDate(Hrs As Double) As Date
        Return New Date(2000, 1, 1).AddHours(Hrs)
    End Function
    ''' <summary>
    ''' Gregorian month lengths: February is 29 when the year divides by 4, back to 28 for multiples
    ''' of 100, and 29 again for multiples of 400, so 1900 gives 28 and 2000 gives 29.
    ''' </summary>
    Public Function MonthDays(Ly As Short, Lm As Short) As Short

        Dim MonthDaysStr As String = "31 28 31 30 31 30 31 31 30 31 30 31 "
        MonthDays = Val(Mid(MonthDaysStr, Lm * 3 - 2, 2))
        If Lm = 2 Then
            If Ly Mod 4 = 0 Then MonthDays = 29
            If Ly Mod 100 = 0 Then MonthDays = 28
            If Ly Mod 400 = 0 Then MonthDays = 29
        End If
        Return MonthDays
    End Function
    ''' <summary>
    ''' The table is reversed, month l starting at 50 - 4l, so 12 reads "Dec" from position 2. Month
    ''' 13 returns the empty string.
    ''' </summary>
    Public Function LmonthNameEng(l As Short) As String
        If l = 13 Then Return ""
        Dim Months As String = " Dec Nov Oct Sep Aug Jul Jun May Apr Mar Feb Jan"
        LmonthNameEng = Mid(Months, 50 - l * 4, 3)
    End Function
    ''' <summary>
    ''' Months outside 1 to 12 give "---"; the Static array is built on the first call and kept.
    ''' </summary>
    Public Function LmonthNameFrench(I As Short) As String
        If I <= 0 Or I > 12 Then Return "---"
        Static mFrench As String() = New String() {"janvier", "février", "mars", "avril", "mai", "juin", "juillet", "août", "septembre", "octobre", "novembre", "décembre", "---"}
        Return mFrench(I - 1)
    End Function
    ''' <summary>
    ''' Compares with LmonthNameEng's three-letter names exactly and case-sensitively, so "Mar"
    ''' gives 3 while "MAR" or "March" gives 99.
    ''' </summary>
    Public Function ConvertLmonthNameEng_To_Num(LmonthStr As String) As Short
        For i As Short = 1 To 12
            If LmonthNameEng(i) = LmonthStr Then Return i
        Next
        Return 99
    End Function

    ''' <summary>
    ''' Only Hebrew, English and French have month names; any other language code returns a fixed
    ''' Hebrew placeholder.
    ''' </summary>
    Public Function LangLoaziMonthName(Month As Short, MyLanguage As Byte) As String
        Select Case MyLanguage
            Case LanguageHebrew : Return LmonthNameHeb(Month)
            Case LanguageEnglish : Return LmonthNameEng(Month)
            Case LanguageFrench : Return LmonthNameFrench(Month)

            Case Else : Return "לא בוצע בנתיים"
        End Select
    End Function
    ''' <summary>
    ''' Anything outside 1 to 12 returns "None".
    ''' </summary>
    Public Function LmonthNameEngLong(i As Short) As String
        Select Case i

            Case 1 : Return "January"
            Case 2 : Return "February"
            Case 3 : Return "March"
            Case 4 : Return "April"
            Case 5 : Return "May"
            Case 6 : Return "June"
            Case 7 : Return "July"
            Case 8 : Return "August"
            Case 9 : Return "September"
            Case 10 : Return "October"
            Case 11 : Return "November"
            Case 12 : Return "December"

            Case Else : Return "None"
        End Select
    End Function
    Public Function LmonthNameHeb(i As Short) As String
        Select Case i
            Case 1 : Return "ינואר"
            Case 2 : Return "פברואר"
            Case 3 : Return "מרץ"
            Case 4 : Return "אפריל"
            Case 5 : Return "מאי"
            Case 6 : Return "יוני"
            Case 7 : Return "יולי"
            Case 8 : Return "אוגוסט"
            Case 9 : Return "ספטמבר"
            Case 10 : Return "אוקטובר"
            Case 11 : Return "נובמבר"
            Case 12 : Return "דצמבר"

            Case Else : Return "אין כזה חודש"
        End Select
    End Function
    ''' <summary>
    ''' Date.FromOADate reads the fractional part of the local value x - 0.5 + TimeZone/24 as the
    ''' time of day. Without "ss" in the format, more than 30 seconds rounds up a minute, so 6:14:31
    ''' shows 6:15 while 6:14:30 shows 6:14.
    ''' </summary>
    Public Function JdToTime(x As Double, TimeZone As Double, FormatStr As String) As String

        Dim X1 As Double = Fnw1(x - 0.5 + TimeZone / 24)
        Dim MyTime = Date.FromOADate(X1)
        If Not FormatStr.Contains("ss") Then
            If MyTime.Second > 30 Then MyTime = MyTime.AddMinutes(1)
        End If


        Return Format(MyTime, FormatStr)



    End Function

    ''' <summary>
    ''' Same conversion as JdToTime, always formatted with seconds and never rounded.
    ''' </summary>
    Friend Function JdToLongTime(x As Double, TimeZone As Double) As String
        Dim X1 As Double = Fnw1(x - 0.5 + TimeZone / 24)
        Dim MyTime = Date.FromOADate(X1)
        Return Format(MyTime, "HH:mm:ss")
    End Function
    ''' <summary>
    ''' Gregorian leap rule checked from the 400-year case down: 2000 is leap, 1900 is not, 2024 is.
    ''' </summary>
    Public Function IsLeapCivil(CivilYear As Short) As Boolean
        If CivilYear Mod 400 = 0 Then
            IsLeapCivil = True
        ElseIf CivilYear Mod 100 = 0 Then
            IsLeapCivil = False
        ElseIf CivilYear Mod 4 = 0 Then
            IsLeapCivil = True
        Else
            IsLeapCivil = False
        End If

    End Function

    Private dtRavDebelitski As DataTable
    Private dvRavDebelitski As DataView

    ''' <summary>
    ''' Looks up a time for a civil month and day in a two-column text resource. On the first call
    ''' each CRLF line is split at the tab into columns AA and BB, a missing column stored as empty,
    ''' and the view is sorted on AA so Find can search it. The key is day/month with two digits
    ''' each, so 5 March is "05/03"; a date with no row gives 00:00. The result is "H:mm:00", one
    ''' hour later when SummerTime is True.
    ''' </summary>
    Friend Function RavDebelitski(Lm As Integer, Ld As Integer, SummerTime As Boolean) As String

        ' The table and its sorted view are kept in module fields, so later calls reuse them.
        If dtRavDebelitski Is Nothing Then
            Dim s As String = My.Resources.res_Fixed_Texts_Dll.RavDebelitski
            Dim sh() As String = Split(s, vbCrLf)
            dtRavDebelitski = New DataTable
            dtRavDebelitski.Columns.Add("AA")
            dtRavDebelitski.Columns.Add("BB")
            For i As Short = 0 To sh.Length - 1
                Dim a() As String = Split(sh(i), vbTab)
                Dim r As DataRow = dtRavDebelitski.NewRow
                For j As Short = 0 To 1
                    Try
                        r(j) = a(j)
                    Catch ex As Exception
                        r(j) = ""
                    End Try

                Next

                dtRavDebelitski.Rows.Add(r)
            Next
            dvRavDebelitski = dtRavDebelitski.DefaultView
            dvRavDebelitski.Sort = "AA"
        End If
        Dim Lkey As String = Format(Ld, "00") & "/" & Format(Lm, "00")
        Dim LDaf As String = "00:00"
        Dim LFindEz As Short
        LFindEz = dvRavDebelitski.Find(Lkey)
        If LFindEz >= 0 Then LDaf = dvRavDebelitski(LFindEz)("BB")
        Dim T = StringToTimeSpan(LDaf)
        If SummerTime Then
            ' Rebuilding the TimeSpan adds the hour and drops any seconds.
            T = New TimeSpan(T.Hours + 1, T.Minutes, 0)
        End If


        Return T.Hours.ToString & ":" & Format(T.Minutes, "00") & ":00"

    End Function

    ''' <summary>
    ''' Returns one of six times per civil day, or a proportional-hour time derived from two of
    ''' them, from a resource table read into a Static array on the first call. ViewOptionProperty
    ''' picks the column, summer time adds an hour, and the result is rounded to the nearest minute
    ''' and formatted "H:mm". An option with no Case leaves hR at midnight, giving "0:00", or "1:00"
    ''' in summer.
    ''' </summary>
    Friend Function Tokatzinski(Lm As Integer, Ld As Integer, SummerTime As Boolean, ViewOptionProperty As String) As String
        Dim hR As Date
        ' Indexed by civil month, civil day and column 1 to 6; being Static, it lasts for the life
        ' of the program.
        Static Tokatzinsky_full_data(12, 31, 11) As String
        Static full_tokatzinsky_info_flag As Boolean
        Dim zmanim() As String
        ' Declare Dim
        Dim My_Line As String
        Dim j As Integer
        Dim My_Month, My_Day, My_Year As Integer
        Dim text_data() As String
        Dim d As Double
        ' --------------------------------------------------------------------------------------------
        ReDim zmanim(6)

        On Error GoTo 0
        If full_tokatzinsky_info_flag = False Then

            ' The flag is set before loading, so the table is read only once however often the
            ' function is called.
            full_tokatzinsky_info_flag = True

            Dim sText = My.Resources.res_Fixed_Texts_Dll.Tokatzinski_data2


            Dim Lines = Split(sText, vbCrLf)
            Dim p As Single

            ' The first five resource lines are headers; data starts at line index 5.
            For i = 0 To 4
                My_Line = Lines(i) ' Line feed with data

            Next


            d = HebDateToJd(HebrewDate(5766, 1, 1, 12), 0)
            For M = 1 To 365
                Dim MyJD As Double = d + M - 1
                ' NJDTLD yields civil month and day, so the table is keyed by civil month and day.
                ' Callers also pass NJDTLD output.
                NJDTLD(MyJD, 0, 0, My_Year, My_Month, My_Day, p)

                My_Line = Lines(4 + M)

                text_data = Split(My_Line, vbTab)
                My_Line = text_data(0)
                My_Line = text_data(1)
                My_Line = text_data(2)
                My_Line = text_data(3)
                My_Line = text_data(4)

                Tokatzinsky_full_data(My_Month, My_Day, 1) = text_data(5)
                Tokatzinsky_full_data(My_Month, My_Day, 2) = text_data(6)
                Tokatzinsky_full_data(My_Month, My_Day, 3) = text_data(7)
                Tokatzinsky_full_data(My_Month, My_Day, 4) = text_data(8)
                Tokatzinsky_full_data(My_Month, My_Day, 5) = text_data(9)

                ' Columns 5 to 10 of the line fill slots 1 to 6. A one-character value gets a
                ' leading zero, and a value with no colon is taken as minutes and gets the hour of
                ' the previous value in that column: after "6:05", a value "7" becomes "07" and
                ' then "6:07".
                For j = 1 To 6
                    Tokatzinsky_full_data(My_Month, My_Day, j) = text_data(4 + j)
                    If Len(Tokatzinsky_full_data(My_Month, My_Day, j)) = 1 Then
                        Tokatzinsky_full_data(My_Month, My_Day, j) = "0" & Tokatzinsky_full_data(My_Month, My_Day, j)
                    End If
                    Dim l = InStr(Tokatzinsky_full_data(My_Month, My_Day, j), ":", CompareMethod.Binary)
                    If l > 0 Then
                        zmanim(j) = Left(Tokatzinsky_full_data(My_Month, My_Day, j), l - 1)
                    Else
                        Tokatzinsky_full_data(My_Month, My_Day, j) = zmanim(j) & ":" & _
                                            Tokatzinsky_full_data(My_Month, My_Day, j)
                    End If

                Next

            Next
            ' 29 February is given fixed values here, so a lookup for that date always finds
            ' entries.
            Tokatzinsky_full_data(2, 29, 1) = "4:37"
            Tokatzinsky_full_data(2, 29, 2) = "6:05"
            Tokatzinsky_full_data(2, 29, 3) = "8:14"
            Tokatzinsky_full_data(2, 29, 4) = "12:21"
            Tokatzinsky_full_data(2, 29, 5) = "5:39"
            Tokatzinsky_full_data(2, 29, 6) = "6:11"
            FileClose(6)
        End If


        ' -------------------------------------------------------------------


        Select Case ViewOptionProperty

            Case "Tak_Alot" : hR = Tokatzinsky_full_data(Lm, Ld, 1)
            Case "tak_Sunrise" : hR = Tokatzinsky_full_data(Lm, Ld, 2)
            Case "tak_Sof_KS" : hR = Tokatzinsky_full_data(Lm, Ld, 3)
            Case "tak_Mg" : hR = Tokatzinsky_full_data(Lm, Ld, 4)
            Case "tak_Sunset" : hR = Tokatzinsky_full_data(Lm, Ld, 5)
            Case "tak_Motzae" : hR = Tokatzinsky_full_data(Lm, Ld, 6)
            Case "tak_Sof_KS_GR", "tak_Sof_TF_GR"
                ' TakSunset reads column 5 and TakSunrise reads column 2. Adding 12 treats column 5
                ' as an afternoon time written in 12-hour form.
                Dim TakSunset As Date = Tokatzinsky_full_data(Lm, Ld, 5)
                Dim TakSunrise As Date = Tokatzinsky_full_data(Lm, Ld, 2)
                ' Zman1 is one twelfth of the daytime in hours. With sunrise 6:00 and column 5 at
                ' 6:00, (12 + 6 - 6) / 12 = 1, so "tak_Sof_KS_GR" gives 9:00 and "tak_Sof_TF_GR"
                ' gives 10:00.
                Dim Zman1 As Single = (12 + TakSunset.TimeOfDay.TotalHours - TakSunrise.TimeOfDay.TotalHours) / 12
                Select Case ViewOptionProperty
                    Case "tak_Sof_KS_GR"
                        hR = TakSunrise.AddHours(Zman1 * 3)
                    Case "tak_Sof_TF_GR"
                        hR = TakSunrise.AddHours(Zman1 * 4)
                End Select


        End Select

        ' Seconds are cleared, and more than 30 of them add a minute, rounding to the nearest
        ' minute.
        If SummerTime Then hR = hR.AddHours(1)
        If hR.Second > 30 Then
            hR = hR.AddSeconds(-hR.Second)
            hR = hR.AddMinutes(1)
        Else
            hR = hR.AddSeconds(-hR.Second)


        End If
        Return Format(hR, "H:mm")

    End Function

    ''' <summary>
    ''' Serves every "Hebrew/..." view: each Case works out its text from the Hebrew date, the
    ''' weekday or the place and sets the function-name result, and unknown names give "***".
    ''' Several cases call JdToZman with another "Hebrew/..." key and return that text. Details
    ''' carries lowercase switches such as "chaser", "nogeresh", "withoutb" and "info", matched
    ''' anywhere in the string.
    ''' </summary>
    Private Function JdToZmanHebrew(JD As Double, TP As CSS.PlaceProperties, ViewOptionProperty As String, Details As String, TextLanguage As Byte, SelNusach As String) As String
        Dim Ly, Lm, Ld, Lday As Short, Lhr As Single, hd As CSS.Hebrew_Date
        Dim Dayha, Monthha, Yearha As Short
        JdToZmanHebrew = ""


        Dim Ls = TP.nTimeZone
        Dim LSummer As Short = TP.nSummer
        Select Case ViewOptionProperty
            Case "Personal"


                JdToZmanHebrew = "בוטל בגירסא 6"


            Case "Kriat Hatora"
                ' Readings depend on the weekday, the Hebrew date and IsChool; IsIsrael is true
                ' only when the place's Hebrew name equals one fixed string.
                Lday = JdToDay(JD, TP.nSummer + TP.nTimeZone)

                hd = JdToHebDate(JD, TP.nSummer + TP.nTimeZone)
                Dim IsIsrael = TP.HebName = "ירושלים"
                ' With "info" the readings come back as a DataTable flattened to text; an empty
                ' table gives the empty string.
                If Details.ToLower.Contains("info") Then
                    Dim L As DataTable = Keriah_Pereq_Pasuq(hd, IsChool(TP), Ls, TextLanguage = LanguageEnglish, IsIsrael)
                    If L.Rows.Count > 0 Then
                        JdToZmanHebrew = ConvertDataTableToString_WithoutTab(L)
                    Else
                        JdToZmanHebrew = ""
                    End If
                Else

                    JdToZmanHebrew = Kriat_Hatora(hd, Lday, IsChool(TP), IsIsrael, TextLanguage)

                End If

            ' Tries the four moon-related views in order and returns the first that is not blank;
            ' "End Kiddush" is returned even when blank.
            Case "Levana Zmanim"
                Dim s As String = ""
                s = ""
                s = JdToZman(JD, TP, "Hebrew/Molad", TextLanguage, SelNusach, Details, "Closest")
                If s.Trim <> "" Then
                    JdToZmanHebrew = s
                    Exit Function
                End If
                s = JdToZman(JD, TP, "Hebrew/Begin Kiddush 3", TextLanguage, SelNusach, Details, "Closest")
                If s.Trim <> "" Then
                    JdToZmanHebrew = s

                    Exit Function
                End If
                s = JdToZman(JD, TP, "Hebrew/Begin Kiddush 7", TextLanguage, SelNusach, Details, "Closest")
                If s.Trim <> "" Then
                    JdToZmanHebrew = s
                    Exit Function
                End If


                s = JdToZman(JD, TP, "Hebrew/End Kiddush", TextLanguage, SelNusach, Details, "Closest")
                JdToZmanHebrew = s

            Case "Molad_0"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                ' After day 20 the JD moves 3 + 30 - Dayha days ahead, into the first days of the
                ' next Hebrew month, so that month's molad is used; day 25 moves 8 days ahead.
                If Dayha > 20 Then
                    NJDTHD(JD + 3 + 30 - Dayha, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                End If
                Dim Tempdate As CSS.Date_And_Message = Molad_0(Yearha, Monthha, TP, TextLanguage)
                Dim CurrentDate As Date = JdToDate(JD, TP.nTimeZone + TP.nSummer)

                ' Only the day of the month is compared, so the text shows on the civil day whose
                ' number matches the molad's date, and other days get a blank two-space string.
                If CurrentDate.Day = Tempdate.dDate.Day Then
                    JdToZmanHebrew = Tempdate.tText
                Else
                    JdToZmanHebrew = "  "
                End If
            ' The kiddush views below use the same pattern: the event for the current Hebrew year
            ' and month, shown only when its civil day number matches the current one.
            Case "Begin Kiddush 3"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                Dim MD As CSS.Date_And_Message = Begin_Kiddush_3(Yearha, Monthha, TP, TextLanguage)
                Dim CurrentDate As Date = JdToDate(JD, TP.nTimeZone + TP.nSummer)
                If CurrentDate.Day = MD.dDate.Day Then
                    JdToZmanHebrew = MD.tText
                Else
                    JdToZmanHebrew = "  "

                End If

            Case "Begin Kiddush 7"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                Dim MD As CSS.Date_And_Message = Begin_Kiddush_7(Yearha, Monthha, TP, TextLanguage)
                Dim CurrentDate As Date = JdToDate(JD, TP.nTimeZone + TP.nSummer)
                If CurrentDate.Day = MD.dDate.Day Then
                    JdToZmanHebrew = MD.tText
                Else
                    JdToZmanHebrew = "  "

                End If

            Case "End Kiddush"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                Dim MD As CSS.Date_And_Message = End_Kiddush(Yearha, Monthha, TP, TextLanguage)
                Dim CurrentDate As Date = JdToDate(JD, TP.nTimeZone + TP.nSummer)
                If CurrentDate.Day = MD.dDate.Day Then
                    JdToZmanHebrew = MD.tText
                Else
                    JdToZmanHebrew = "  "
                End If

            Case "End Kiddush 15"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                Dim MD As CSS.Date_And_Message = End_Kiddush_15(Yearha, Monthha, TP, TextLanguage)
                Dim CurrentDate As Date = JdToDate(JD, TP.nTimeZone + TP.nSummer)
                If CurrentDate.Day = MD.dDate.Day Then
                    JdToZmanHebrew = MD.tText
                Else
                    JdToZmanHebrew = "  "
                End If


            Case "Molad"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                Lday = JdToDay(JD, TP.nSummer + TP.nTimeZone)

                ' Shown only on a Saturday from Hebrew day 23 to 29; the molad is that of the
                ' month holding the date 10 days later, and its line breaks become spaces.
                If Dayha >= 23 And Dayha < 30 And Lday = 7 Then
                    NJDTHD(JD + 10, Ls, LSummer, Ly, Lm, Ld, Lhr)
                    JdToZmanHebrew = MoladString(Ly, Lm, 1, False).Replace(vbCrLf, " ")
                Else
                    JdToZmanHebrew = ""
                End If
            Case "Days from Hyear start"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                ' The first day of the Hebrew year at JD's own hour, less one day, so the first
                ' day of the year counts as 1.
                Dim JD_HyearStart As Double = HebDateToJd(HebrewDate(Yearha, 1, 1, Lhr), Ls + LSummer)
                JD_HyearStart -= 1
                JdToZmanHebrew = CInt(JD - JD_HyearStart).ToString
            Case "Day of month"


                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                Dim AddGeresh As Boolean
                If Details.ToLower.Contains("nogeresh") Then
                    AddGeresh = False
                Else
                    AddGeresh = True
                End If
                ' Hebrew and Yiddish get the Gim form, other languages the plain number.
                If TextLanguage = LanguageHebrew Or TextLanguage = cLanguage.Yiddish Then
                    JdToZmanHebrew = Gim(Dayha, AddGeresh)
                Else
                    JdToZmanHebrew = Dayha.ToString
                End If
            Case "Month"
                Dim chaser = Details.ToLower.Contains("chaser")
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)

                Dim LMonth As String = ""
                Select Case TextLanguage
                    ' ASCII apostrophes become the Hebrew geresh character in the Hebrew and
                    ' French names.
                    Case LanguageHebrew, cLanguage.Yiddish : LMonth = HebMonthNameHeb(Yearha, Monthha, chaser).Replace("'", "׳")
                    Case LanguageEnglish : LMonth = HebMonthNameEng(Yearha, Monthha)
                    Case LanguageFrench : LMonth = HebMonthNameFrench(Yearha, Monthha).Replace("'", "׳")
                End Select
                JdToZmanHebrew = LMonth
            Case "Year"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                If TextLanguage = LanguageHebrew Or TextLanguage = cLanguage.Yiddish Then
                    Dim Temp_Str As String = Gim(Yearha, True)

                    ' "chaser" shortens the year by replacing one fixed prefix, and "nogeresh"
                    ' removes both Hebrew punctuation marks.
                    If Details.ToLower().Contains("chaser") Then Temp_Str = Replace(Temp_Str, "ה׳ת", "ת")
                    If Details.ToLower.Contains("nogeresh") Then
                        Temp_Str = Replace(Temp_Str, "׳", "")
                        Temp_Str = Replace(Temp_Str, "״", "")
                    End If
                    JdToZmanHebrew = Temp_Str
                Else
                    JdToZmanHebrew = Yearha.ToString
                End If


            Case "Day && Month"
                ' Mode 1 of HebDate gives day and month; withoutb, chaser and nogeresh set its
                ' three flags.
                Dim BMonth As Boolean = Not Details.ToLower().Contains("withoutb")
                Dim Chaser = Details.ToLower().Contains("chaser")
                Dim AddGeresh As Boolean
                If Details.ToLower.Contains("nogeresh") Then
                    AddGeresh = False
                Else
                    AddGeresh = True
                End If
                JdToZmanHebrew = HebDate(JD, TP, 1, BMonth, Chaser, AddGeresh)

            Case "Day && Month && Year"
                Dim BMonth As Boolean = Not Details.ToLower.ToLower().Contains("withoutb")
                Dim Chaser = Details.ToLower().Contains("chaser")

                Dim AddGeresh As Boolean
                If Details.ToLower.Contains("nogeresh") Then
                    AddGeresh = False
                Else
                    AddGeresh = True
                End If
                ' Mode 0 includes the year, followed by the same prefix replacement as in the
                ' "Year" case.
                Dim tStr As String = HebDate(JD, TP, 0, BMonth, Chaser, AddGeresh)
                tStr = Replace(tStr, "ה׳ת", "ת")
                JdToZmanHebrew = tStr
            Case "Heb Month && Year"
                Dim Chaser = Details.ToLower().Contains("chaser")
                Dim AddGeresh As Boolean
                If Details.ToLower.Contains("nogeresh") Then
                    AddGeresh = False
                Else
                    AddGeresh = True
                End If
                JdToZmanHebrew = Heb_Month_a_Year(JD, TP, Chaser, AddGeresh, False)

            Case "Heb Month && Year Weekly"
                Dim Chaser = Details.ToLower().Contains("chaser")
                Dim AddGeresh As Boolean
                If Details.ToLower.Contains("nogeresh") Then
                    AddGeresh = False
                Else
                    AddGeresh = True
                End If
                JdToZmanHebrew = Heb_Month_a_Year(JD, TP, Chaser, AddGeresh, True)

            Case "Day of week"
                JdToZmanHebrew = WeekDayNameLang(JdToDay(JD, TP.nSummer + TP.nTimeZone), TextLanguage)
            Case "Week Number Heb"
                hd = JdToHebDate(JD, TP.nSummer + TP.nTimeZone)
                JdToZmanHebrew = WeekNumberHeb(hd).ToString
            Case "ChagOrChol"
                JdToZmanHebrew = Chag_Shabat_By_CivilDate_Time_TP(JD, TP)
            Case "Next Parasha If Chag"
                hd = JdToHebDate(JD, TP.nSummer + TP.nTimeZone)
                ' On a holiday or intermediate holiday day the view shows the parasha of the date
                ' one week on; in Hebrew month 1 after day 10 a fixed name is returned instead.
                Dim Tempha = Chag(hd.Year, hd.Month, hd.Day, IsChool(TP))
                If Tempha = "חג" Or Tempha = "חוה^מ" Then
                    JD += 7
                    If hd.Month = 1 And (hd.Day > 10 Or (hd.Day >= 15 And hd.Day <= 21)) Then
                        JdToZmanHebrew = "וזאת הברכה"
                    Else
                        JdToZmanHebrew = JdToZman(JD, TP, "Hebrew/Parasha", TextLanguage, SelNusach, Details, "Closest")

                    End If


                Else
                    JdToZmanHebrew = ""
                End If

            ' Both options share the Hebrew date and weekday set here; "Description" leaves inside
            ' the inner Select with the translated day description plus any daylight-saving change
            ' note.
            Case "Description", "Description && Parasha"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                Lday = JdToDay(JD, TP.nSummer + TP.nTimeZone)
                hd.Day = Dayha
                hd.Hours = Lhr
                hd.Month = Monthha
                hd.Year = Yearha
                Select Case ViewOptionProperty

                    Case "Description"
                        Dim s = ""

                        s = HebDayDescription(hd, Lday, IsChool(TP), SelNusach, Details)
                        s = Translate_Day_Description(s, TextLanguage)
                        s &= SummerTimeChange(JD, TP)
                        JdToZmanHebrew = s.Trim
                        Exit Function

                End Select

                Dim Day As String = ""
                ' On Saturday the view shows the parasha, adding the day description in
                ' parentheses on Hebrew day 1 or 30 outside month 1 with one long phrase
                ' shortened; other days show only the translated description.
                If Lday = 7 Then

                    Day = JdToZman(JD, TP, "Hebrew/Parasha", TextLanguage, SelNusach, Details, "Closest")
                    If (hd.Day = 1 Or hd.Day = 30) And hd.Month > 1 Then
                        Dim s As String = JdToZman(JD, TP, "Hebrew/Description", TextLanguage, SelNusach, Details, "Closest")
                        s = Replace(s, "ראש חודש", "ר״ח")
                        Day &= " (" & s & ")"
                    End If
                    JdToZmanHebrew = Day
                Else
                    Day = JdToZman(JD, TP, "Hebrew/Description", TextLanguage, SelNusach, Details, "Closest")
                    Day = Translate_Day_Description(Day, TextLanguage)

                    JdToZmanHebrew = Day
                End If

            ' Same Hebrew day and month 13 years on; "Before" steps back 7 days, and the parasha
            ' of that date is returned.
            Case "Bar Mitzva Before", "Bar Mitzva After"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                hd.Day = Dayha
                hd.Hours = Lhr
                hd.Month = Monthha
                hd.Year = CShort(Yearha + 13)


                ' Month numbers shift when only one of the two years is leap: from a leap year to
                ' a common one, months above 6 move down one; from a common year to a leap one,
                ' months above 5 move up one. So month 7 of a leap year becomes 6, and month 6 of
                ' a common year becomes 7.
                If SignYear(hd.Year) = "פשוטה" And SignYear(Yearha) = "מעוברת" And Monthha > 6 Then
                    hd.Month = Monthha - 1
                End If
                If SignYear(hd.Year) = "מעוברת" And SignYear(Yearha) = "פשוטה" And Monthha > 5 Then
                    hd.Month = Monthha + 1
                End If


                Dim JD_Bar_Mitzva = HebDateToJd(hd, TP.nSummer + TP.nTimeZone)
                If ViewOptionProperty = "Bar Mitzva Before" Then JD_Bar_Mitzva -= 7
                JdToZmanHebrew = JdToZman(JD_Bar_Mitzva, TP, "Hebrew/Parasha", TextLanguage, SelNusach, Details, "Closest")
            Case "Parasha"

                ' Teimanim is true only when Details equals one fixed Hebrew word exactly.
                Dim Teimanim = Details = "תימני"

                Lday = JdToDay(JD, TP.nSummer + TP.nTimeZone)
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                hd.Day = Dayha
                hd.Hours = Lhr
                hd.Month = Monthha
                hd.Year = Yearha
                Dim par As String = Parasha(hd, IsChool(TP), Teimanim)


                ' Each special-sabbath keyword in the parasha string is swapped for a labelled
                ' form by plain substring replacement.
                Dim ShabatSpecial = True
                If ShabatSpecial Then
                    par = Replace(par, "ואתחנן", "ואתחנן (שבת נחמו)")
                    par = Replace(par, "שובה", "(שבת שובה)")
                    par = Replace(par, "חנוכה", "(שבת חנוכה)")
                    par = Replace(par, "שירה", "(שבת שירה)")
                    par = Replace(par, "שקלים", "(שבת שקלים)")
                    par = Replace(par, "זכור", "(שבת זכור)")
                    par = Replace(par, "פרה", "(שבת פרה)")
                    par = Replace(par, "החודש", "(שבת החודש)")
                    par = Replace(par, "הגדול", "(שבת הגדול)")
                    par = Replace(par, "חזון", "(שבת חזון)")
                End If
                ' English discards the relabelled string and takes ParashaEng instead; languages
                ' other than Hebrew and English keep it as built.
                Select Case TextLanguage

                    Case LanguageHebrew
                        par = ChangeParashaName(par, False)
                    Case LanguageEnglish
                        par = ParashaEng(hd, IsChool(TP))
                End Select
                JdToZmanHebrew = par

            Case "Sefirat Haomer"

                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                ' In a leap year months above 6 move down one, so the range test works in
                ' common-year numbering.
                If IsLeap(Yearha) And Monthha > 6 Then
                    Monthha -= 1

                End If
                Dim lkey = Monthha * 100 + Dayha
                ' The count runs from month 7 day 16 through month 9 day 5: month 7 day 16 gives
                ' 1, month 8 day 1 gives 16, and month 9 day 5 gives 5 + 44 = 49.
                If lkey >= 7 * 100 + 16 And Monthha * 100 + Dayha <= 9 * 100 + 5 Then
                    Dim DaysOmer As Short
                    Select Case Monthha
                        Case 7 : DaysOmer = Dayha - 15
                        Case 8 : DaysOmer = Dayha + 15
                        Case 9 : DaysOmer = Dayha + 15 + 29
                    End Select
                    Select Case TextLanguage
                        Case LanguageEnglish
                            ' Details picks the form of the count; a value not listed leaves the
                            ' result empty.
                            Select Case Details
                                Case "DaysLaomerAsGim"
                                    JdToZmanHebrew = (DaysOmer.ToString & " Baomer")
                                Case "NumOnly"
                                    JdToZmanHebrew = (DaysOmer.ToString)
                                Case "DaysAndWeeksAsWord"
                                    JdToZmanHebrew = (SphiratHaomer(DaysOmer, SelNusach))
                                Case "Sefardi"
                                    Dim Msg = SphiratHaomer(DaysOmer, "ספרדי")
                                    JdToZmanHebrew = Msg & " (" & Sphirot(DaysOmer) & ")"

                            End Select
                        Case Else
                            Select Case Details
                                Case "DaysLaomerAsGim"
                                    JdToZmanHebrew = (Gim(DaysOmer, True) & " לעומר")
                                Case "NumOnly"
                                    JdToZmanHebrew = (DaysOmer.ToString)
                                Case "DaysAndWeeksAsWord"
                                    JdToZmanHebrew = (SphiratHaomer(DaysOmer, SelNusach))
                                Case "Sefardi"
                                    Dim Msg = SphiratHaomer(DaysOmer, "ספרדי")
                                    JdToZmanHebrew = Msg & " (" & Sphirot(DaysOmer) & ")"
                            End Select

                    End Select


                Else
                    JdToZmanHebrew = ""
                End If


            Case "Haftara Ashkenazim"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                hd.Day = Dayha
                hd.Hours = Lhr
                hd.Month = Monthha
                hd.Year = Yearha

                Dim par = Parasha(hd, IsChool(TP), False)

                ' Passuq is set when Details contains one fixed Hebrew word; HaftaraString gets it
                ' with the group name, the IsChool flag and the language.
                Dim Passuq = Details.Contains("פסוקים")
                JdToZmanHebrew = HaftaraString(hd, "אשכנזים", IsChool(TP), TextLanguage, Passuq)


            Case "Haftara Sepharadim"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                hd.Day = Dayha
                hd.Hours = Lhr
                hd.Month = Monthha
                hd.Year = Yearha
                Dim par = Parasha(hd, IsChool(TP), False)


                Dim Passuq = Details.Contains("פסוקים")
                JdToZmanHebrew = HaftaraString(hd, "ספרדים", IsChool(TP), TextLanguage, Passuq)

            ' Options "21" and "22" return fixed filler text.
            Case "21"
                JdToZmanHebrew = "   "
            Case "22"
                JdToZmanHebrew = " --- "
            Case "Mashiv Haruach"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                ' In common-year numbering, month 1 day 22 through month 7 day 15 inclusive shows
                ' the first phrase. Other days show the second phrase, except that a US or Europe
                ' region with the Ashkenazi nusach gets the empty string.
                If IsLeap(Yearha) And Monthha > 6 Then Monthha -= 1
                If (Monthha * 100 + Dayha >= 1 * 100 + 22) And (Monthha * 100 + Dayha <= 7 * 100 + 15) Then
                    JdToZmanHebrew = "משיב הרוח"
                Else
                    If (Trim(TP.sRegion) <> Region_US And Trim(TP.sRegion) <> Region_Europe) Or SelNusach <> "אשכנז" Then
                        JdToZmanHebrew = "מוריד הטל"
                    Else
                        JdToZmanHebrew = ""
                        Exit Function
                    End If

                End If
            Case "Civil Month Title"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                hd.Day = Dayha
                hd.Hours = Lhr
                hd.Month = Monthha
                hd.Year = Yearha

                JdToZmanHebrew = CivilMonthTitleOfHebCalendar(hd, "Hebrew", TextLanguage, True)

            ' Both Tachanun options run this code. The first pass marks days, in common-year
            ' numbering, on which the prayer is omitted; a Saturday on Hebrew day 1 or 30 returns
            ' its own text first, and a marked day returns one text on weekdays and another on
            ' Saturday.
            Case "Tachanun", "Tachanun Mincha"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                If IsLeap(Yearha) And Monthha > 6 Then Monthha -= 1
                Dim Tahanun = True
                Select Case Monthha

                    Case 1
                        Select Case Dayha
                            Case 9, 11 To 14, 23 To 29
                                Tahanun = False
                            Case Else

                        End Select


                    Case 3
                        Select Case Dayha
                            Case 25 To 29
                                Tahanun = False

                        End Select
                    Case 4
                        ' In month 4 the marked days depend on month 3's length: day 2 when it has
                        ' 30 days, days 2 and 3 when it has 29.
                        Select Case HebMonthDaysCount(Yearha, 3)

                            Case 30

                                Select Case Dayha
                                    Case 2
                                        Tahanun = False

                                End Select
                            Case 29

                                Select Case Dayha
                                    Case 2, 3
                                        Tahanun = False

                                End Select


                        End Select
                    Case 5
                        If Dayha = 15 Then
                            Tahanun = False
                        End If
                    Case 6
                        If Dayha = 14 Or Dayha = 15 Then
                            Tahanun = False
                        End If
                    Case 7
                        Select Case Dayha
                            Case 2 To 14
                                Tahanun = False
                            Case 23 To 29
                                Tahanun = False

                        End Select
                    Case 8
                        Select Case Dayha
                            Case 14, 18
                                Tahanun = False
                        End Select

                    Case 9
                        Select Case Dayha
                            Case 2 To 5, 7 To 12
                                Tahanun = False
                        End Select
                    Case 11
                        If Dayha = 15 Or Dayha = 9 Then
                            Tahanun = False
                        End If
                    Case 12
                        If Dayha = 29 Then
                            Tahanun = False
                        End If
                End Select

                Lday = JdToDay(JD, TP.nSummer + TP.nTimeZone)
                If (Dayha = 1 Or Dayha = 30) And Lday = 7 Then
                    JdToZmanHebrew = "ל״א צדקתך"
                Else
                    If Not Tahanun Then
                        If Lday <> 7 Then
                            JdToZmanHebrew = "א״א תחנון"
                        Else
                            JdToZmanHebrew = "א״א צדקתך"
                        End If
                        Exit Function
                    End If

                    ' Second pass, reached only when the first allowed the prayer: it marks days
                    ' on which it is omitted only at the afternoon service, such as day 29 of
                    ' months 2, 4, 5, 6 and 8 to 12, and returns the empty string when none
                    ' applies.
                    Tahanun = True
                    If Dayha = 29 Then

                        Select Case Monthha
                            Case 2, 4, 5, 6
                                Tahanun = False
                            Case 8 To 12
                                Tahanun = False
                        End Select

                    End If

                    Select Case Monthha
                        Case 1
                            Select Case Dayha
                                Case 9

                            End Select
                        Case 3
                            Select Case Dayha
                                Case 24
                                    Tahanun = False
                            End Select

                        Case 5
                            Select Case Dayha
                                Case 14
                                    Tahanun = False
                            End Select
                        Case 6
                            Select Case Dayha
                                Case 13
                                    Tahanun = False
                            End Select
                        Case 7

                        Case 8

                            Select Case Dayha
                                Case 13
                                    ' On month 8 day 13 the three listed nusach values keep the
                                    ' prayer; every other nusach omits it.
                                    Select Case SelNusach

                                        Case "אשכנז", "ספרד", "חבד"
                                            Tahanun = True

                                        Case Else
                                            Tahanun = False

                                    End Select
                                Case 17
                                    Tahanun = False

                            End Select

                        Case 9

                        Case 11
                            ' Month 11 day 8 is marked only when it is not a Friday.
                            If Dayha = 14 Or (Dayha = 8 And (Lday <> 6)) Then
                                Tahanun = False
                            End If
                        Case 12

                    End Select
                    Lday = JdToDay(JD, TP.nSummer + TP.nTimeZone)

                    If Not Tahanun Then
                        If Lday <> 7 Then
                            JdToZmanHebrew = "א״א תחנון במנחה"
                        Else
                            JdToZmanHebrew = "א״א צדקתך"
                        End If
                        Exit Function
                    Else
                        JdToZmanHebrew = ""
                        Exit Function
                    End If

                End If
            Case "Barech Alenu"
                NJDTHD(JD, Ls, LSummer, Yearha, Monthha, Dayha, Lhr)
                ' The rain-request test picks between the two phrases, and the nusach picks which
                ' pair of wordings is used.
                If שאילת_גשמים(Yearha, Monthha, Dayha, Lhr, IsChool(TP)) Then
                    Select Case SelNusach
                        Case "אשכנז", "ספרד", "חבד"
                            JdToZmanHebrew = "ותן טל ומטר"
                        Case Else
                            JdToZmanHebrew = "ברך עלינו"
                    End Select
                Else
                    Select Case SelNusach
                        Case "אשכנז", "ספרד", "חבד"
                            JdToZmanHebrew = "ותן ברכה"
                        Case Else
                            JdToZmanHebrew = "ברכנו"
                    End Select
                End If
                Exit Function

            Case Else

                JdToZmanHebrew = "***"

        End Select

    End Function
    ''' <summary>
    ''' Compares the daylight-saving flag a day earlier with today's: a drop of 1 returns the
    ''' start-of-winter-time text, a rise of 1 the start-of-summer-time text, each with a leading
    ''' space, and no change returns the empty string.
    ''' </summary>
    Private Function SummerTimeChange(JD As Double, TP As CSS.PlaceProperties) As String
        Dim DstYesterday = AutoSummerTime(JD - 1, TP)
        Dim DstToday = AutoSummerTime(JD, TP)
        Select Case DstToday - DstYesterday
            Case -1
                Return " תחילת שעון חורף"

            Case 1
                Return " תחילת שעון קיץ"

        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Serves every "Civil/..." view from the local civil date of JD; unknown names give "***".
    ''' Several views pass Details straight to Ldate as its format string.
    ''' </summary>
    Private Function JdToZmanCivil(JD As Double, TP As CSS.PlaceProperties, ViewOptionProperty As String, Details As String, TextLanguage As Byte) As String

        Dim Ly, Lm, Ld As Short, Lhr, Ls As Single, LSummer As Short
        Ls = TP.nTimeZone : LSummer = CShort(TP.nSummer)

        Select Case ViewOptionProperty
            Case "Fixed Text"

                ' Returns Details verbatim.
                Return Details
            Case "Day of week"
                Return (WeekDayNameLang(JdToDay(JD, TP.nSummer + TP.nTimeZone), LanguageEnglish))
            Case "Day of month"

                ' Ld is a Short and converts implicitly to the String result.
                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                Return Ld

            Case "Month"

                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                Select Case Details
                    Case CDF_WordsShort
                        ' The first three characters of the localized name.
                        Return LangLoaziMonthName(Lm, TextLanguage).Substring(0, 3)
                    Case CDF_WordsLong
                        ' Long names are Hebrew for Hebrew text and English for every other
                        ' language.
                        Select Case TextLanguage
                            Case LanguageHebrew
                                Return (LangLoaziMonthName(Lm, LanguageHebrew))
                        End Select


                        Return LmonthNameEngLong(Lm)

                    Case CDF_Num


                        Return Lm.ToString
                    Case Else
                        Return LangLoaziMonthName(Lm, TextLanguage)
                End Select

            Case "Year"

                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                Return Ly.ToString
            Case "Civil Month && Year"
                ' English uses Ldate with Details as the format, or "mmm-yyyy" when Details is
                ' empty; other languages join the localized month name and the year.
                If TextLanguage = LanguageEnglish Then
                    Dim Tempstr As String
                    If Details <> "" Then
                        Tempstr = Details
                    Else
                        Tempstr = "mmm-yyyy"
                    End If
                    Return Ldate(JD, TP.nTimeZone, TP.nSummer, Tempstr)
                End If
                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)

                Return LangLoaziMonthName(Lm, TextLanguage) & " " & Ly.ToString
            Case "Day && Month && Year"
                Select Case TextLanguage
                    Case LanguageHebrew

                        NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                        Dim d = Ld.ToString
                        Dim m = LangLoaziMonthName(Lm, LanguageHebrew)
                        Dim y = Ly.ToString
                        Return d & " ב" & m & " " & y
                    Case Else
                        Dim Tempstr As String
                        If Details <> "" Then
                            Tempstr = Details
                        Else
                            Tempstr = "dd-mmm-yyyy"
                        End If
                        Return Ldate(JD, TP.nTimeZone, TP.nSummer, Tempstr)
                End Select
            Case "Day && Month"
                Select Case TextLanguage
                    Case LanguageHebrew
                        NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                        Dim d = Ld.ToString
                        Dim m = LangLoaziMonthName(Lm, LanguageHebrew)
                        Dim B = Not Details.ToLower.Contains("withoutb")
                        Dim B1 = If(B, " ב", " ")
                        Return d & B1 & m

                    Case Else
                        Return Ldate(JD, TP.nTimeZone, TP.nSummer, "dd-mmm")

                End Select
            Case "Month && Day && Year"
                If Details.ToLower = "" Then
                    Return Ldate(JD, TP.nTimeZone, TP.nSummer, "mmm-dd-yyyy")
                Else
                    Return Ldate(JD, TP.nTimeZone, TP.nSummer, Details.ToLower)
                End If
            Case "Month && Day"
                Return Ldate(JD, TP.nTimeZone, TP.nSummer, "mmm-dd")
            Case "Days from year start"
                ' Both year-end JDs are built at JD's own hour and offsets, so the differences are
                ' whole days. For 1 January in a common year the result is "364", a tab, a space
                ' and "1": days left to 31 December, then the ordinal day.
                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                Dim JdJan1, JdDec31 As Double
                LDTNJD(JdJan1, Ls, LSummer, Ly, 1, 1, Lhr)
                LDTNJD(JdDec31, Ls, LSummer, Ly, 12, 31, Lhr)

                Return CInt(JdDec31 - JD).ToString & vbTab & " " & CInt(JD - JdJan1 + 1).ToString

            Case "Weeks numbers"
                Dim WeekDate As Date = JdToDate(JD, TP.nTimeZone + TP.nSummer)
                ' FirstFourDayWeek with Sunday as first day, prefixed by Details.
                Dim nWeekNum As Short = myCal.GetWeekOfYear(WeekDate, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Sunday)
                Return Details & " " & nWeekNum.ToString

            Case "2001"
                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)

                Dim NewM, NewD As Short
                ' NewLdate in the b_First direction converts the civil month and day; this view
                ' returns the new day, and "2000" returns the new month's localized name.
                NewLdate(Ly, Lm, Ld, NewM, NewD, True)
                Return NewD
            Case "31"
                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                Dim MyDate = New Date(Ly, Lm, Ld)
                ' Uses the current culture's short date pattern.
                Return Format(MyDate, "Short Date")
            Case "2000" ' חודשים בעברית
                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                Dim NewM, NewD As Short
                NewLdate(Ly, Lm, Ld, NewM, NewD, True)
                Return LangLoaziMonthName(NewM, TextLanguage)

            Case "26"

                NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Lhr)
                Return WeeklyDafYomi(JD, TP, Details)

            Case "27"


                Return (LdateWeekly(JD, TP))

            Case "Julian Day"
                ' The raw JD with up to four decimals.
                Return Format(JD, "##########.####")

            Case Else

                Return "***"
        End Select

    End Function

    ''' <summary>
    ''' Main entry point for views. SelViewOption is "Zone/Event": the zone picks the handler and
    ''' the event is passed on. It returns "" when Password_Is_True is False, when the key has no
    ''' "/", or when JD equals JdNoView; "-" for a JD beyond ±1e50; and "JDtoZman_Error" for any
    ''' exception raised in the handlers.
    ''' </summary>
    Public Function JdToZman(JD As Double, TP As CSS.PlaceProperties, SelViewOption As String, Optional TextLanguage As Byte = LanguageEnglish, _
                             Optional SelNusach As String = "אשכנז", Optional Details As String = "", Optional RoundRule As String = "Closest") As String
        If Password_Is_True = False Then Return ""
        Dim CalcOfZoneRaw As String = ""
        Dim CalcOfEvent As String = ""

        Try


            '---------------------------------------------------------------------------------
            Dim strSplit() As String
            If SelViewOption.Contains("/") = True Then
                strSplit = Split(SelViewOption, "/")
                CalcOfZoneRaw = strSplit(0)

                CalcOfEvent = strSplit(1)

            End If
            If JD = JdNoView Then
                JdToZman = ""
                Exit Function
            End If
            '---------------------------------------------------------------------------------

            JdToZman = ""
            Dim Ls As Single
            Ls = TP.nTimeZone
            Dim LSummer As Short = CShort(TP.nSummer)

            If JD >= 1.0E+50 Or JD <= -1.0E+50 Then
                JdToZman = "-"
                GoTo nextline
            End If


            Select Case CalcOfZoneRaw
                Case "Tokachinsky"
                    Dim Ly, Lm, Ld As Short, Hrs As Single
                    NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Hrs)
                    ' Takes the civil month and day of JD and treats the place as in summer time
                    ' when nSummer equals 1.
                    JdToZman = Tokatzinski(Lm, Ld, (TP.nSummer = 1), CalcOfEvent)
                    GoTo nextline


                Case "Civil"
                    JdToZman = JdToZmanCivil(JD, TP, CalcOfEvent, Details, TextLanguage)

                    GoTo nextline
                Case "Hebrew"

                    JdToZman = JdToZmanHebrew(JD, TP, CalcOfEvent, Details, TextLanguage, SelNusach)

                    GoTo nextline
                Case "Astronomy"
                    Dim TempStrAstro As String
                    Dim L As CSS.Hebrew_Date = JdToHebDate(JD, TP.nSummer + TP.nTimeZone)

                    ' DeltaT is divided by 86400, the seconds in a day, before it is added to JD.
                    ' The altitude passed to the rise and set search is 0.7275 times the moon's
                    ' parallax less 0.5667.
                    Dim JDEnd = (JD + DeltaT(JD) / 86400)
                    Dim Refracha = (0.7275 * MoonParallax(JDEnd, TP))
                    Refracha -= 0.5667
                    Dim TempdDate As Double
                    Select Case CalcOfEvent

                        Case "Moon Rising"

                            ' Moon events put the Hebrew day of the event, in Gim form, before a
                            ' time formatted by a nested "Time/24h Closest minute" call.
                            TempdDate = Set_Rise_JD(JD, TP, "Moon", Refracha, "Rising", "Nearest")
                            TempStrAstro = JdToZman(TempdDate, TP, "Time/24h Closest minute", LanguageEnglish)
                            TempStrAstro = Gim(JdToHebDate(TempdDate, TP.nSummer + TP.nTimeZone).Day, True) & " " & TempStrAstro
                            JdToZman = TempStrAstro
                            GoTo nextline
                        Case "Moon Setting"
                            TempdDate = Set_Rise_JD(JD, TP, "Moon", Refracha, "Setting", "Nearest")
                            TempStrAstro = JdToZman(TempdDate, TP, "Time/24h Closest minute", LanguageEnglish)
                            TempStrAstro = Gim(JdToHebDate(TempdDate, TP.nSummer + TP.nTimeZone).Day, True) & " " & TempStrAstro

                            JdToZman = TempStrAstro
                            GoTo nextline


                        Case "Moon Transit"
                            TempdDate = Transit_JD(JD, TP, "Moon", Refracha <> 0)
                            TempStrAstro = JdToZman(TempdDate, TP, "Time/24h Closest minute", LanguageEnglish)
                            TempStrAstro = Gim(JdToHebDate(TempdDate, TP.nSummer + TP.nTimeZone).Day, True) & " " & TempStrAstro

                            JdToZman = TempStrAstro
                            GoTo nextline


                        Case "Real Tkufa"
                            Dim Lyear, Lm, Ld As Short, Hrs As Single
                            NJDTLD(JD, Ls, LSummer, Lyear, Lm, Ld, Hrs)

                            Dim M As Short
                            ' Only civil months 3, 6, 9 and 12 can hold a tkufa, indexed 0 to 3
                            ' for TkufaReal; the text appears only when the event's civil day
                            ' equals the current day, with the time as HH:mm.
                            Select Case Lm
                                Case 3, 6, 9, 12
                                    Dim s As String = ""
                                    Select Case Lm
                                        Case 3
                                            M = 0
                                            s = "תקופת ניסן"
                                        Case 6
                                            s = "תקופת תמוז"
                                            M = 1
                                        Case 9
                                            s = "תקופת תשרי"
                                            M = 2

                                        Case 12
                                            M = 3
                                            s = "תקופת טבת"

                                    End Select


                                    Dim CurrentTkufa = TkufaReal(Lyear, M, TP)

                                    Dim CivilCulTkufa = JdToDate(CurrentTkufa, TP.nSummer + TP.nTimeZone)
                                    If CivilCulTkufa.Day <> Ld Then JdToZman = "" : GoTo nextline
                                    JdToZman = s & " אמיתית " & Format(CivilCulTkufa, "HH:mm")
                                    GoTo nextline
                                Case Else
                                    JdToZman = ""
                                    GoTo nextline

                            End Select


                    End Select


                Case "Time", "CurrentTime"
                    Dim thistime As New Date(2000, 1, 1)
                    If CalcOfZoneRaw = "Time" Then
                        ' For "Time" the local time of day comes from JD - 0.5 plus the offsets,
                        ' turned into hours and added to 1 January 2000; "CurrentTime" reads the
                        ' clock instead. The events below round thistime and choose the format.
                        Dim Temp_JD = JD - 0.5 + (Ls + LSummer) / 24
                        Temp_JD = Fnw1(Temp_JD) * 24
                        thistime = thistime.AddHours(Temp_JD)
                    Else
                        thistime = Now
                    End If


                    Dim strformat As String = ""
                    Dim SecondTotal As Integer = 0
                    SecondTotal = thistime.Second
                    Dim AddStr As String = ""
                    Dim SecondDiffMinute As Short = 2
                    Dim addon As String = ""


                    Select Case CalcOfEvent

                        Case "Relative Hour"
                            ' One twelfth of the span from sunrise to sunset, shown as a duration
                            ' in H:mm:ss.
                            Dim SunsetJD = CalcBaseTime(JD, TempSunset(), TP)
                            Dim SunriseJD = CalcBaseTime(JD, TempSunrise(), TP)
                            thistime = New Date(2000, 1, 1)
                            thistime = thistime.AddDays((SunsetJD - SunriseJD) / 12)
                            strformat = "H:mm:ss"

                        Case "12h with seconds"
                            strformat = "h:mm:ss"

                        Case "12h Next minute"
                            ' Next-minute rounding goes up only when more than SecondDiffMinute
                            ' (2) seconds remain: 6:14:02 shows 6:14 and 6:14:03 shows 6:15.
                            If SecondTotal > SecondDiffMinute Then
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                thistime = thistime.AddMinutes(1)
                            End If
                            strformat = "h:mm"
                        Case "12h Previous mintue"
                            ' Previous-minute rounding drops the seconds.
                            thistime = thistime.AddSeconds(SecondTotal * (-1))
                            strformat = "h:mm"
                        Case "12h Closest minute"
                            ' Closest-minute rounding: more than 30 seconds goes up, exactly 30
                            ' goes down.
                            If SecondTotal > 30 Then
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                thistime = thistime.AddMinutes(1)
                            Else
                                thistime = thistime.AddSeconds(SecondTotal * (-1))


                            End If
                            strformat = "h:mm"

                        Case "12h ampm with seconds"
                            strformat = "h:mm:ss tt"
                        Case "12h ampm Next minute"
                            If SecondTotal > SecondDiffMinute Then
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                thistime = thistime.AddMinutes(1)
                            End If
                            strformat = "h:mm tt"
                        Case "12h ampm Previous mintue"
                            thistime = thistime.AddSeconds(SecondTotal * (-1))
                            strformat = "h:mm tt"
                        Case "12h ampm Closest minute"
                            If SecondTotal > 30 Then
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                thistime = thistime.AddMinutes(1)
                            Else
                                thistime = thistime.AddSeconds(SecondTotal * (-1))


                            End If
                            strformat = "h:mm tt"
                        Case "12h Closest minute Plus Sign"
                            ' The sign records the rounding direction: "-" after rounding up, "+"
                            ' after rounding down, appended after the time.
                            If SecondTotal > 30 Then
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                thistime = thistime.AddMinutes(1)
                                AddStr = "-"
                            Else
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                AddStr = "+"


                            End If
                            strformat = "h:mm"

                        Case "24h with seconds"
                            strformat = "H:mm:ss"
                        Case "24h Next minute"
                            If SecondTotal > SecondDiffMinute Then
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                thistime = thistime.AddMinutes(1)
                            End If
                            strformat = "H:mm"
                        Case "24h Previous mintue"
                            thistime = thistime.AddSeconds(SecondTotal * (-1))
                            strformat = "H:mm"
                        Case "24h Closest minute"
                            If SecondTotal > 30 Then
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                thistime = thistime.AddMinutes(1)
                            Else
                                thistime = thistime.AddSeconds(SecondTotal * (-1))


                            End If
                            strformat = "H:mm"


                        Case "24h Closest minute Plus Sign"
                            If SecondTotal > 30 Then
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                thistime = thistime.AddMinutes(1)
                                AddStr = "-"
                            Else
                                thistime = thistime.AddSeconds(SecondTotal * (-1))
                                AddStr = "+"
                            End If
                            strformat = "H:mm"

                        Case "24h ¼ ½ ¾", "12h ¼ ½ ¾"
                            If CalcOfEvent = "24h ¼ ½ ¾" Then
                                strformat = "H:mm"
                            ElseIf CalcOfEvent = "12h ¼ ½ ¾" Then
                                strformat = "h:mm"
                            End If
                            thistime = thistime.AddSeconds(SecondTotal * (-1))
                            ' Seconds become quarter-minute marks. With "Closest", 52 falls in the
                            ' 38-to-52 Case because Select Case takes the first match, so only 53
                            ' to 59 move to the next minute; 6:14:40 shows "6:14¾". A RoundRule
                            ' not listed leaves no mark.
                            Select Case RoundRule
                                Case "Closest"
                                    Select Case SecondTotal
                                        Case 0 To 7 : AddStr = ""
                                        Case 8 To 22 : AddStr = "¼"
                                        Case 23 To 37 : AddStr = "½"
                                        Case 38 To 52 : AddStr = "¾"
                                        Case 52 To 59
                                            AddStr = ""
                                            thistime = thistime.AddMinutes(1)


                                    End Select
                                Case "Previos"
                                    Select Case SecondTotal
                                        Case 0 To 14 : AddStr = ""
                                        Case 15 To 29 : AddStr = "¼"
                                        Case 30 To 44 : AddStr = "½"
                                        Case 45 To 59 : AddStr = "¾"
                                    End Select

                                Case "Next"
                                    Select Case SecondTotal
                                        Case 0 : AddStr = ""
                                        Case 1 To 15 : AddStr = "¼"
                                        Case 16 To 30 : AddStr = "½"
                                        Case 31 To 45 : AddStr = "¾"
                                        Case 46 To 59
                                            AddStr = ""
                                            thistime = thistime.AddMinutes(1)
                                    End Select
                            End Select
                        Case "24h 15 30 45", "12h 15 30 45"
                            If CalcOfEvent = "24h 15 30 45" Then
                                strformat = "H:mm"
                            ElseIf CalcOfEvent = "12h 15 30 45" Then
                                strformat = "h:mm"
                            End If
                            thistime = thistime.AddSeconds(SecondTotal * (-1))
                            ' Same buckets written as seconds: 6:14:40 with "Closest" shows
                            ' "6:14:45".
                            Select Case RoundRule
                                Case "Closest"
                                    Select Case SecondTotal
                                        Case 0 To 7 : AddStr = ":00"
                                        Case 8 To 22 : AddStr = ":15"
                                        Case 23 To 37 : AddStr = ":30"
                                        Case 38 To 52 : AddStr = ":45"
                                        Case 52 To 59
                                            AddStr = ":00"
                                            thistime = thistime.AddMinutes(1)


                                    End Select
                                Case "Previos"
                                    Select Case SecondTotal
                                        Case 0 To 14 : AddStr = ":00"
                                        Case 15 To 29 : AddStr = ":15"
                                        Case 30 To 44 : AddStr = ":30"
                                        Case 45 To 59 : AddStr = ":45"
                                    End Select

                                Case "Next"
                                    Select Case SecondTotal
                                        Case 0 : AddStr = ":00"
                                        Case 1 To 15 : AddStr = ":15"
                                        Case 16 To 30 : AddStr = ":30"
                                        Case 31 To 45 : AddStr = ":45"
                                        Case 46 To 59
                                            AddStr = ":00"
                                            thistime = thistime.AddMinutes(1)
                                    End Select

                            End Select


                    End Select


                    JdToZman = Format(thistime, strformat) & AddStr & addon
                Case "Limudim"
                    Dim Ly, Lm, Ld As Short, Hrs As Single
                    NJDTLD(JD, Ls, LSummer, Ly, Lm, Ld, Hrs)
                    Select Case CalcOfEvent
                        Case "Otiyot_Hayom"
                            ' Study views work from the Hebrew date or JD with the place's
                            ' offsets; both Halacha Yomit views take the Hebrew date at the zone
                            ' without the summer offset.
                            Dim TP_Date = JdToHebDate(JD, TP.nSummer + TP.nTimeZone)
                            Dim Leyom = JdToDay(JD, TP.nSummer + TP.nTimeZone)
                            JdToZman = OtiyotHayom(TP_Date, Leyom)
                            GoTo nextline
                        Case "Halacha Yomit"
                            JdToZman = Halacha_Yomit(JdToHebDate(JD, TP.nTimeZone), Details.Trim)
                            GoTo nextline
                        Case "Halacha Yomit Weekly"
                            JdToZman = Halacha_Yomit_Weekly(JdToHebDate(JD, TP.nTimeZone), TP.nTimeZone, Details.Trim)
                            GoTo nextline

                        Case "Pirke Avot"
                            JdToZman = PirkeAvotLang(JD, TP.nTimeZone + TP.nSummer, Details.Contains("Ashkenazi"), TextLanguage, "Pirke Avoth", Not IsChool(TP))
                            GoTo nextline

                        Case "Rambam 3 pereq"
                            JdToZman = Rambam3pereq(JD, TP)
                            GoTo nextline
                        Case "Rambam daily pereq"
                            JdToZman = Rambam1pereq(JD, TP)
                            GoTo nextline
                        Case "Rambam 613"
                            JdToZman = Rambam613(JD, TP)


                            GoTo nextline
                        Case "Mishna Yomit"
                            JdToZman = DailyMishnaYomit(JD, TP.nTimeZone + TP.nSummer, Details.Trim, True)
                            GoTo nextline

                        Case "Weekly Mishna Yomit"
                            JdToZman = WeeklyMishnaYomit(JD, False, TP.nTimeZone + TP.nSummer, Details.Trim)
                            GoTo nextline

                        Case "Weekly Daf Yomi"
                            JdToZman = WeeklyDafYomi(JD, TP, Details)
                            GoTo nextline

                        Case "Daf Yomi Bably"
                            ' Details narrows the text to the tractate only or the page only; the
                            ' values "-" and one fixed Hebrew word are returned as they are.
                            Dim Daf = DafYomi(JD, TP, True, TextLanguage)
                            Select Case Details.Trim
                                Case "מסכת בלבד"
                                    JdToZman = Daf.Str
                                Case "דף בלבד"
                                    If Daf.Str <> "-" And Daf.Str <> "לא נהג" Then

                                        If TextLanguage = LanguageHebrew Then
                                            JdToZman = Gim(Daf.Num, False)
                                        Else
                                            JdToZman = Daf.Num.ToString
                                        End If
                                    Else
                                        JdToZman = Daf.Str
                                    End If

                                Case Else
                                    If Daf.Str <> "-" And Daf.Str <> "לא נהג" Then

                                        If TextLanguage = LanguageHebrew Then
                                            JdToZman = Daf.Str & " " & Gim(Daf.Num, True)
                                        Else
                                            JdToZman = Daf.Str & " " & Daf.Num.ToString
                                        End If
                                    Else
                                        JdToZman = Daf.Str
                                    End If


                            End Select


                            GoTo nextline
                        Case "Daf Yerushalmi"
                            Dim Daf = DafYomiJerusalme(JD, TP, TextLanguage)
                            If Daf.Str <> "-" And Daf.Str <> "לא נהג" Then

                                If TextLanguage = LanguageHebrew Then
                                    JdToZman = Daf.Str & " " & Gim(Daf.Num, True)
                                Else
                                    JdToZman = Daf.Str & " " & Daf.Num.ToString
                                End If
                            Else
                                JdToZman = Daf.Str
                            End If

                            GoTo nextline
                    End Select


            End Select
nextline:
        Catch ex As Exception
            ex = ex
            Return "JDtoZman_Error"
        End Try


    End Function
    ''' <summary>
    ''' Describes the Sunday-to-Saturday week holding JD with Hebrew civil month names. Step 6 gives
    ''' i = 1 and 7, Sunday and Saturday, stored at Int(1/6) = 0 and Int(7/6) = 1. Within one month
    ''' the text is Saturday's day, " - ", Sunday's day and the month, so 3 to 9 March gives "9 - 3"
    ''' and the month name; otherwise each end carries its own day and month. Splitting at the space
    ''' works because each of the twelve Hebrew month names is one word.
    ''' </summary>
    Friend Function LdateWeekly(JD As Double, TP As CSS.PlaceProperties) As String
        Dim Lday As Integer = JdToDay(JD, TP.nSummer + TP.nTimeZone)

        Dim ArrMonths(1) As String
        Dim Lyear, Lm, Ld As Short, Hrs As Single
        For i As Integer = 1 To 7 Step 6
            NJDTLD(JD + i - Lday, TP.nTimeZone, 0, Lyear, Lm, Ld, Hrs)
            ArrMonths(Int(i / 6)) = LmonthNameHeb(Lm) & " " & Trim(Str(Ld))
        Next
        Dim FirstMonth() As String = Split(ArrMonths(0), " ")
        Dim SecondMonth() As String = Split(ArrMonths(1), " ")
        If FirstMonth(0) = SecondMonth(0) Then
            Return SecondMonth(1) & " - " & FirstMonth(1) & " " & FirstMonth(0)
        Else
            Return FirstMonth(1) & " " & FirstMonth(0) & " - " & SecondMonth(1) & " " & SecondMonth(0)
        End If
    End Function

    ''' <summary>
    ''' Returns its argument unchanged.
    ''' </summary>
    Public Function GG(Str As String) As String
        Return Str
    End Function

    ''' <summary>
    ''' Replaces each caret with a double-quote character, Chr(34).
    ''' </summary>
    Public Function GM(Str As String) As String
        Return Replace(Str, "^", Chr(34))
    End Function

    ''' <summary>
    ''' Weekday of JD at the given offset, 1 for Sunday to 7 for Saturday. JD 2451545.0 at zone 0
    ''' gives Int(2451544.5) = 2451544, and (2451544 - 4) Mod 7 = 0, mapped to 7: Saturday 1 January
    ''' 2000.
    ''' </summary>
    Public Function JdToDay(ByVal JD As Double, ByVal TimeZone As Double) As Short
        Dim LDay As Integer = CInt(Int(JD - 0.5 + TimeZone / 24))
        JdToDay = CShort((LDay - 4) Mod 7)
        If JdToDay = 0 Then JdToDay = 7
    End Function

    ''' <summary>
    ''' Same numbering as JdToDay from a different shift: Int(JD + 2.5) equals Int(JD - 0.5) + 3,
    ''' and adding 3 matches subtracting 4 modulo 7. The floored remainder LDay - 7 × Int(LDay / 7)
    ''' stays within 0 to 6.
    ''' </summary>
    Public Function NjdToDay(ByRef JD As Double, ByVal TP As CSS.PlaceProperties) As Short
        Dim LDay As Integer
        LDay = CInt(Int(JD + 0.5 + 2.0 + (TP.nTimeZone + TP.nSummer) / 24.0F))
        NjdToDay = CShort(LDay - 7 * Int(LDay / 7))
        If NjdToDay = 0 Then NjdToDay = 7
    End Function
    ''' <summary>
    ''' True for any place whose trimmed region is not "Israel"; the Hebrew-calendar views pass it
    ''' on to their reading, holiday and study routines.
    ''' </summary>
    Public Function IsChool(TP As CSS.PlaceProperties) As Boolean
        If Trim(TP.sRegion) = Region_Israel Then Return False Else Return True
    End Function


End Module
