' Classifies a date as weekday, Shabbat, festival, Chol HaMoed, fast, Rosh Chodesh, Chanuka, Erev
' Pesach, Erev Shabbat, Erev Chag or Bahab, and uses those flags to decide whether a filtered item
' is shown. Civil dates are converted to Hebrew_Date using the place's zone plus its summer
' offset. Most tests come in pairs: a pure calendar test, and a time-aware wrapper that also
' claims the evening before. In the time-aware form, the Shabbat start and end hours from
' cShabatTimes mark where one day ends and the next begins. DayProprties collects the flags into
' Day_Properties, and IsVisible matches them against a Day_Request of three-state choices, which
' can be stored as a string. CheckTodayTomorrow and IsDayKind run the same tests, selected by the
' SpDay_ codes of modDllPublics.
Imports System.Globalization
Imports CSS
Public Module modDayProperties
    ''' <summary>
    ''' Texts that Chag returns for a festival, a plain weekday and Chol HaMoed. Every festival test
    ''' here compares Chag's result with these by equality, so they must match its output exactly.
    ''' </summary>
    Friend Const Hg_Chag As String = "חג"
    Friend Const Hg_Chol As String = "חול"
    Friend Const Hg_CholHamoed As String = "חוה^מ"
    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"
    Private myHebCal As HebrewCalendar = New HebrewCalendar
    ''' <summary>
    ''' Result of matching one requested flag. Relevant is False when the request is Indeterminate,
    ''' Expected holds the requested value, and Val is True when the day agrees with the request.
    ''' </summary>
    Structure ThreeBoolean
        Dim Relevant As Boolean
        Dim Val As Boolean
        Dim Expected As Boolean
    End Structure
    ''' <summary>
    ''' Holds one three-state choice per day kind. Checked asks for that kind, Unchecked excludes
    ''' it, and Indeterminate ignores it, as IsVisible applies them.
    ''' </summary>
    Structure Day_Request
        Dim YomChol As System.Windows.Forms.CheckState
        Dim CholHaMoed As System.Windows.Forms.CheckState
        Dim Shabbath As System.Windows.Forms.CheckState
        Dim YomTov As System.Windows.Forms.CheckState
        Dim Tzom As System.Windows.Forms.CheckState
        Dim RoshChodesh As System.Windows.Forms.CheckState
        Dim ErevPesach As System.Windows.Forms.CheckState
        Dim ErevShabat As System.Windows.Forms.CheckState
        Dim ErevChag As System.Windows.Forms.CheckState
        Dim Chanuka As System.Windows.Forms.CheckState
        Dim Bahab As System.Windows.Forms.CheckState
        ''' <summary>
        ''' Hour from which Erev Shabbat and Erev Chag count, stored as a letter made by
        ''' HoursToChar.
        ''' </summary>
        Dim ErevShabbat_Start_Time As Char
    End Structure

    ''' <summary>
    ''' Writes one digit per CheckState (0 Unchecked, 1 Checked, 2 Indeterminate) in a fixed field
    ''' order, then the start-time letter and a trailing 2. Example: all Indeterminate with hour 12
    ''' gives 22222222222M2. String_To_Day_Request reads the same positions, so the order here must
    ''' stay in step with it.
    ''' </summary>
    Public Function Day_Request_To_String(ByVal Sel_Day_Request As Day_Request) As String
        Dim str As String = ""
        str += CShort(Sel_Day_Request.CholHaMoed).ToString
        str += CShort(Sel_Day_Request.ErevChag).ToString
        str += CShort(Sel_Day_Request.ErevPesach).ToString
        str += CShort(Sel_Day_Request.ErevShabat).ToString
        str += CShort(Sel_Day_Request.RoshChodesh).ToString
        str += CShort(Sel_Day_Request.Shabbath).ToString
        str += CShort(Sel_Day_Request.Tzom).ToString
        str += CShort(Sel_Day_Request.YomChol).ToString
        str += CShort(Sel_Day_Request.YomTov).ToString
        str += CShort(Sel_Day_Request.Chanuka).ToString
        str += CShort(Sel_Day_Request.Bahab).ToString
        str += Sel_Day_Request.ErevShabbat_Start_Time
        str += "2"
        Return str
    End Function


    Public Function String_To_Day_Request(ByVal str As String) As Day_Request
        Dim D As Day_Request = New Day_Request
        ' A string shorter than 9 characters becomes all-Indeterminate. A 9-character string gets
        ' Chanuka and Bahab appended as Indeterminate.
        If str.Length < 9 Then str = "22222222222" Else If str.Length = 9 Then str += "22" '  Needed for previous versions.
        ' Without a stored letter, the start time defaults to hour 12, the letter M.
        If str.Length < 12 Then str += HoursToChar(12)


        ' Val turns each digit character back into its CheckState number. Positions 0 to 10 follow
        ' the order written by Day_Request_To_String, and the trailing 2 at position 12 is not
        ' read.
        D.CholHaMoed = CType(Val(str.Chars(0)), System.Windows.Forms.CheckState)
        D.ErevChag = CType(Val(str.Chars(1)), System.Windows.Forms.CheckState)
        D.ErevPesach = CType(Val(str.Chars(2)), System.Windows.Forms.CheckState)
        D.ErevShabat = CType(Val(str.Chars(3)), System.Windows.Forms.CheckState)
        D.RoshChodesh = CType(Val(str.Chars(4)), System.Windows.Forms.CheckState)
        D.Shabbath = CType(Val(str.Chars(5)), System.Windows.Forms.CheckState)
        D.Tzom = CType(Val(str.Chars(6)), System.Windows.Forms.CheckState)
        D.YomChol = CType(Val(str.Chars(7)), System.Windows.Forms.CheckState)
        D.YomTov = CType(Val(str.Chars(8)), System.Windows.Forms.CheckState)
        D.Chanuka = CType(Val(str.Chars(9)), System.Windows.Forms.CheckState)
        D.Bahab = CType(Val(str.Chars(10)), System.Windows.Forms.CheckState)
        D.ErevShabbat_Start_Time = str(11)
        Return D
    End Function


    ''' <summary>
    ''' Encodes an hour as a capital letter counted from A, so 0 is A and 12 is M. CharToHours
    ''' reverses it.
    ''' </summary>
    Public Function HoursToChar(ByVal Hours As Short) As Char
        Return Chr(65 + Hours)
    End Function

    Public Function CharToHours(ByVal letter As Char) As Short
        Return Asc(letter) - 65
    End Function
    ''' <summary>
    ''' Without time, the result is the calendar day's status from Chag. With time, a festival day
    ''' followed by another is True all day, a last festival day is True only before EndHour, and
    ''' the day before a festival is True only after StartHour. Example: StartHour 16:30 is 16.5
    ''' hours, so at 17 hours on the eve the result is True.
    ''' </summary>
    Private Function IsChag(ByVal SelHebDate As Hebrew_Date, ByVal IsChool As Boolean, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        Dim NextHebDate As Hebrew_Date
        Dim hgStr As String, NexthgStr As String
        NextHebDate = AddDaysToHebrewDate(SelHebDate, 1)
        hgStr = Chag(SelHebDate.Year, SelHebDate.Month, SelHebDate.Day, IsChool)
        NexthgStr = Chag(NextHebDate.Year, NextHebDate.Month, NextHebDate.Day, IsChool)

        If ConsiderTime Then
            If hgStr = Hg_Chag Then
                If NexthgStr = Hg_Chag Then Return True
                Return SelHebDate.Hours < EndHour.TotalHours
            Else
                If NexthgStr = Hg_Chag Then
                    Return SelHebDate.Hours > StartHour.TotalHours
                End If
                Return False
            End If
        Else
            Return hgStr = Hg_Chag
        End If

    End Function
    ''' <summary>
    ''' Uses the same evening-before window as IsChag, but a Chol HaMoed day is checked only against
    ''' EndHour, whatever the next day is.
    ''' </summary>
    Private Function IsCholHamoed(ByVal SelHebDate As Hebrew_Date, ByVal IsChool As Boolean, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        Dim NextHebDate As Hebrew_Date
        Dim hgStr As String, NexthgStr As String
        NextHebDate = AddDaysToHebrewDate(SelHebDate, 1)
        hgStr = Chag(SelHebDate.Year, SelHebDate.Month, SelHebDate.Day, IsChool)
        NexthgStr = Chag(NextHebDate.Year, NextHebDate.Month, NextHebDate.Day, IsChool)
        If ConsiderTime Then
            If hgStr = Hg_CholHamoed Then
                Return SelHebDate.Hours < EndHour.TotalHours
            Else
                If NexthgStr = Hg_CholHamoed Then Return SelHebDate.Hours > StartHour.TotalHours
                Return False
            End If
        Else
            Return hgStr = Hg_CholHamoed
        End If
    End Function
    ''' <summary>
    ''' Day 7 is Shabbat. With time, Shabbat covers day 6 after StartHour and day 7 before EndHour.
    ''' </summary>
    Private Function IsShabat(ByVal SelHebDate As Hebrew_Date, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        If ConsiderTime Then
            Select Case SelHebDate.DayOfWeek
                Case 7
                    Return SelHebDate.Hours < EndHour.TotalHours
                Case 6
                    Return SelHebDate.Hours > StartHour.TotalHours
                Case Else
                    Return False
            End Select
        Else
            Return SelHebDate.DayOfWeek = 7
        End If
    End Function
    ''' <summary>
    ''' A weekday here means neither Shabbat nor festival under the same time rule, so Chol HaMoed
    ''' days count as weekdays; IsDayKind separates them where needed.
    ''' </summary>
    Private Function IsChol(ByVal SelHebDate As Hebrew_Date, ByVal IsChool As Boolean, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        Dim Shabat As Boolean = IsShabat(SelHebDate, StartHour, EndHour, ConsiderTime)
        Dim Hg As Boolean = IsChag(SelHebDate, IsChool, StartHour, EndHour, ConsiderTime)
        Return (Not Shabat) And (Not Hg)
    End Function
    ''' <summary>
    ''' Today must be a weekday or Chol HaMoed and tomorrow a festival. With time, only the hours
    ''' before StartHour count, because from StartHour onward IsChag already treats the evening as
    ''' the festival.
    ''' </summary>
    Public Function IsErevChag(ByVal SelHebDate As Hebrew_Date, ByVal IsChool As Boolean, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        Dim NextHebDate As Hebrew_Date, hgStr As String, NexthgStr As String
        hgStr = Chag(SelHebDate.Year, SelHebDate.Month, SelHebDate.Day, IsChool)
        NextHebDate = AddDaysToHebrewDate(SelHebDate, 1)
        NexthgStr = Chag(NextHebDate.Year, NextHebDate.Month, NextHebDate.Day, IsChool)
        If ConsiderTime Then
            Return ((hgStr = Hg_Chol) Or (hgStr = Hg_CholHamoed)) And (NexthgStr = Hg_Chag) And (SelHebDate.Hours < StartHour.TotalHours)
        Else
            Return ((hgStr = Hg_Chol) Or (hgStr = Hg_CholHamoed)) And (NexthgStr = Hg_Chag)
        End If
    End Function
    ''' <summary>
    ''' Rosh Chodesh with the same evening-before window as IsChag; the calendar test is
    ''' IsRoshChodesh_Not_Consider_Time.
    ''' </summary>
    Private Function IsRoshChodesh(ByVal SelHebDate As Hebrew_Date, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean

        If ConsiderTime Then
            Dim NextHebDate As Hebrew_Date
            Dim X As Boolean
            X = IsRoshChodesh_Not_Consider_Time(SelHebDate)
            If X Then
                Return SelHebDate.Hours < EndHour.TotalHours
            Else
                NextHebDate = AddDaysToHebrewDate(SelHebDate, 1)
                X = IsRoshChodesh_Not_Consider_Time(NextHebDate)
                If X Then
                    Return SelHebDate.Hours > StartHour.TotalHours
                End If
            End If
            Return False
        Else
            Return IsRoshChodesh_Not_Consider_Time(SelHebDate)
        End If

    End Function
    ''' <summary>
    ''' The hour is checked here too, through CheckBahabHour. A listed day falling on weekday 2 or 5
    ''' counts before 12, and a listed day on weekday 1 or 4 counts after 20. Only adjusted months 2
    ''' and 8 can match. Example: month 2, weekday 2, day 5 at 9 hours gives True, and at 14 hours
    ''' gives False.
    ''' </summary>
    Private Function IsBahab_Not_Consider_Time(ByVal SelHebDate As Hebrew_Date) As Boolean

        Dim D As Short = SelHebDate.Day
        Dim M As Short = SelHebDate.Month
        Dim Y As Short = SelHebDate.Year
        Dim wd As Short = SelHebDate.DayOfWeek
        Dim hrs As Single = SelHebDate.Hours

        ' In a leap year, months from 6 onward are shifted down by one, so the later months share
        ' numbers with a common year.
        If IsLeap(Y) And (M >= 6) Then
            M -= 1
        End If
        ' The day lists differ between month 2 and month 8. A weekday other than 1, 2, 4 or 5
        ' finds no case and ends in False.
        Select Case M
            Case 2
                Select Case wd
                    Case 1
                        Select Case D
                            Case 4, 5, 7, 9
                                Return CheckBahabHour(hrs, False)
                            Case 11, 12, 14, 16
                                Return CheckBahabHour(hrs, False)
                            Case Else
                                Return False
                        End Select
                    Case 2
                        Select Case D
                            Case 5, 6, 8, 10
                                Return CheckBahabHour(hrs, True)
                            Case 12, 13, 15, 17
                                Return CheckBahabHour(hrs, True)
                            Case Else
                                Return False
                        End Select
                    Case 4
                        Select Case D
                            Case 7, 8, 10, 12
                                Return CheckBahabHour(hrs, False)
                            Case Else
                                Return False
                        End Select
                    Case 5
                        Select Case D
                            Case 8, 9, 11, 13
                                Return CheckBahabHour(hrs, True)
                            Case Else
                                Return False
                        End Select

                End Select
            Case 8
                Select Case wd
                    Case 1
                        Select Case D
                            Case 4, 6, 7, 9
                                Return CheckBahabHour(hrs, False)
                            Case 11, 13, 14, 16
                                Return CheckBahabHour(hrs, False)
                            Case Else
                                Return False
                        End Select
                    Case 2
                        Select Case D
                            Case 5, 7, 8, 10
                                Return CheckBahabHour(hrs, True)
                            Case 12, 14, 15, 17
                                Return CheckBahabHour(hrs, True)
                            Case Else
                                Return False
                        End Select
                    Case 4
                        Select Case D
                            Case 7, 9, 10, 12
                                Return CheckBahabHour(hrs, False)
                            Case Else
                                Return False
                        End Select
                    Case 5
                        Select Case D
                            Case 8, 10, 11, 13
                                Return CheckBahabHour(hrs, True)
                            Case Else
                                Return False
                        End Select

                End Select
            Case Else
                Return False
        End Select
        Select Case wd
            Case 2
                Select Case D
                    Case 5, 6, 8, 10
                        Return True
                    Case 12, 13, 15, 17
                        Return True
                End Select

            Case 5
                Select Case D
                    Case 8, 9, 11, 13
                        Return True
                End Select
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Today selects the morning of the day, before 12; otherwise the evening, after 20.
    ''' </summary>
    Private Function CheckBahabHour(ByVal hrs As Single, ByVal Today As Boolean) As Boolean

        If Today Then
            Return hrs < 12
        Else
            Return hrs > 20
        End If
    End Function

    ''' <summary>
    ''' Day 30 counts in every month; day 1 counts in every month except month 1.
    ''' </summary>
    Private Function IsRoshChodesh_Not_Consider_Time(ByVal SelHebDate As Hebrew_Date) As Boolean
        Select Case SelHebDate.Day
            Case 1
                If SelHebDate.Month > 1 Then
                    Return True
                Else
                    Return False
                End If
            Case 30
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' True in month 3 from day 25 onward, and in the first days of month 4: days 1 to 3 when
    ''' Siman_Year returns -1, otherwise days 1 and 2. The empty Case Is &lt;&gt; -1 drops through
    ''' to the two-day return.
    ''' </summary>
    Private Function IsChanuka_Not_Consider_Time(ByVal SelHebDate As Hebrew_Date) As Boolean
        Select Case SelHebDate.Month
            Case 3
                Return SelHebDate.Day >= 25
            Case 4
                Dim Siman As Short = Siman_Year(SelHebDate.Year)
                Select Case Siman
                    Case Is <> -1
                    Case Else
                        Return SelHebDate.Day <= 3
                End Select
                Return SelHebDate.Day <= 2

        End Select
        Return False
    End Function
    ''' <summary>
    ''' Chanuka with the same evening-before window as IsChag.
    ''' </summary>
    Private Function IsChanuka(ByVal SelHebDate As Hebrew_Date, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        If ConsiderTime Then
            Dim NextHebDate As Hebrew_Date
            Dim X As Boolean
            X = IsChanuka_Not_Consider_Time(SelHebDate)
            If X Then
                Return SelHebDate.Hours < EndHour.TotalHours
            Else
                NextHebDate = AddDaysToHebrewDate(SelHebDate, 1)
                X = IsChanuka_Not_Consider_Time(NextHebDate)
                If X Then
                    Return SelHebDate.Hours > StartHour.TotalHours
                End If
            End If
            Return False
        Else
            Return IsChanuka_Not_Consider_Time(SelHebDate)
        End If

    End Function
    ''' <summary>
    ''' Fast day with the same evening-before window as IsChag.
    ''' </summary>
    Private Function Is_Tzom(ByVal SelHebDate As Hebrew_Date, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        If ConsiderTime Then
            Dim NextHebDate As Hebrew_Date
            Dim X As Boolean
            X = Is_Tzom_Not_Consider_Time(SelHebDate)
            If X Then
                Return SelHebDate.Hours < EndHour.TotalHours
            Else
                NextHebDate = AddDaysToHebrewDate(SelHebDate, 1)
                X = Is_Tzom_Not_Consider_Time(NextHebDate)
                If X Then
                    Return SelHebDate.Hours > StartHour.TotalHours
                End If
            End If
            Return False
        Else
            Return Is_Tzom_Not_Consider_Time(SelHebDate)
        End If
    End Function

    ''' <summary>
    ''' Fixed fast dates, shifted by weekday. In months 1, 10 and 11 the date is skipped when it
    ''' falls on day 7, and the next date counts when that falls on day 1. In month 6, day 13 is
    ''' skipped on day 7, and day 11 counts when it falls on weekday 5. Month 4 day 10 counts on any
    ''' weekday. Example: month 10 day 18 on weekday 1 gives True.
    ''' </summary>
    Private Function Is_Tzom_Not_Consider_Time(ByVal SelHebDate As Hebrew_Date) As Boolean
        Dim D As Short = SelHebDate.Day
        Dim M As Short = SelHebDate.Month
        Dim Y As Short = SelHebDate.Year
        Dim wd As Short = SelHebDate.DayOfWeek

        ' Same leap-year shift as in IsBahab_Not_Consider_Time, so month 7 of a leap year is
        ' tested as month 6.
        If IsLeap(Y) And (M >= 6) Then M -= 1
        Dim X As Boolean = False

        Select Case M
            Case 1
                If wd <> 7 Then
                    If D = 3 Then X = True
                End If
                If wd = 1 Then
                    If D = 4 Then X = True
                End If
            Case 4
                If D = 10 Then X = True
            Case 6
                If wd <> 7 Then
                    If D = 13 Then X = True
                End If
                If wd = 5 Then
                    If D = 11 Then X = True
                End If
            Case 10
                If wd <> 7 Then
                    If D = 17 Then X = True
                End If
                If wd = 1 Then
                    If D = 18 Then X = True
                End If
            Case 11
                If wd <> 7 Then
                    If D = 9 Then X = True
                End If
                If wd = 1 Then
                    If D = 10 Then X = True
                End If
        End Select
        Return X
    End Function

    ''' <summary>
    ''' Returns False at once while Password_Is_True is False. Past that check, weekday 6 qualifies
    ''' and 7 does not. On other days the hour parameters are ignored, and the day qualifies when it
    ''' is not a festival but the next day is, so the second day of a two-day festival does not
    ''' qualify.
    ''' </summary>
    Private Function Is_Candle_Light_Day(ByVal SelHebDate As Hebrew_Date, ByVal IsChool As Boolean, ByVal wd As Short, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        If Password_Is_True = False Then Return False
        'This function returns true only if the Candle Light
        'to be lit specifically on this day

        Select Case wd
            Case 7
                Return False
            Case 6
                Return True
        End Select
        Dim NextHebDate As Hebrew_Date
        Dim hgStr As String, NexthgStr As String
        NextHebDate = AddDaysToHebrewDate(SelHebDate, 1)

        hgStr = Chag(SelHebDate.Year, SelHebDate.Month, SelHebDate.Day, IsChool)
        NexthgStr = Chag(NextHebDate.Year, NextHebDate.Month, NextHebDate.Day, IsChool)
        Return (hgStr <> Hg_Chag) And (NexthgStr = Hg_Chag)
    End Function
    ''' <summary>
    ''' The form that ModCalculateZmanim calls: the civil date is converted at TimeZone and the
    ''' test above decides for the whole day.
    ''' </summary>
    Friend Function Is_Candle_Light_Day(ByVal SelDate As Civil_Date, ByVal IsChool As Boolean, ByVal TimeZone As Single) As Boolean
        Dim D As Hebrew_Date = CivilDateToHebrew_Date(SelDate, TimeZone)
        ' Zero hours with ConsiderTime False make the answer depend only on the calendar date.
        Return Is_Candle_Light_Day(D, IsChool, D.DayOfWeek, TimeSpan.Zero, TimeSpan.Zero, False)
    End Function
    ''' <summary>
    ''' True on the day that ends a holy day: Shabbat itself, or a festival day whose next day is
    ''' not a festival.
    ''' </summary>
    Friend Function Is_Motzae_Day(ByVal SelDate As Civil_Date, ByVal IsChool As Boolean, ByVal TimeZone As Single) As Boolean
        Return Is_Motzae_Day(CivilDateToHebrew_Date(SelDate, TimeZone), IsChool)
    End Function
    ''' <summary>
    ''' Calendar-only: both IsChag calls pass ConsiderTime False, so hours never change the result.
    ''' </summary>
    Private Function Is_Motzae_Day(ByVal D As Hebrew_Date, ByVal IsChool As Boolean) As Boolean
        If D.DayOfWeek = 7 Then Return True
        Return IsChag(D, IsChool, TimeSpan.Zero, TimeSpan.Zero, False) And Not IsChag(AddDaysToHebrewDate(D, 1), IsChool, TimeSpan.Zero, TimeSpan.Zero, False)
    End Function
    ''' <summary>
    ''' The zmanim table's day filter: True when the day of SelDate is of kind TodayIs and the next
    ''' day is of kind TomorrowIs, each an SpDay_ code of modDllPublics. With ConsiderTime the
    ''' Shabbat start and end of the place bound the days, as in DayProprties.
    ''' </summary>
    Friend Function CheckTodayTomorrow(ByVal TodayIs As Byte, ByVal TomorrowIs As Byte, ByVal SelDate As Civil_Date, ByVal TP As PlaceProperties, ByVal JD As Double, Optional ByVal ConsiderTime As Boolean = False) As Boolean
        ' Without ConsiderTime both spans stay at zero, which the tests do not read in that mode.
        ' The start and end times are computed once for SelDate and reused for the next day's test
        ' as well.
        Dim StartHour, EndHour As TimeSpan
        If ConsiderTime Then
            Dim ST As New cShabatTimes
            StartHour = ST.ShabatStartTime(SelDate, TP)
            EndHour = ST.ShabatEndTime(SelDate, TP)
        End If
        ' The place's zone plus its summer offset is the shift for the conversion, as in
        ' DayProprties.
        Dim D As Hebrew_Date = CivilDateToHebrew_Date(SelDate, TP.nTimeZone + TP.nSummer)
        ' Both kinds must hold, and And evaluates both calls.
        Return IsDayKind(TodayIs, D, IsChool(TP), StartHour, EndHour, ConsiderTime) And
            IsDayKind(TomorrowIs, AddDaysToHebrewDate(D, 1), IsChool(TP), StartHour, EndHour, ConsiderTime)
    End Function
    ''' <summary>
    ''' Maps an SpDay_ code to one of the tests above. Codes without a case, including
    ''' SpDay_EveryDay, fall through to True.
    ''' </summary>
    Private Function IsDayKind(ByVal Kind As Byte, ByVal D As Hebrew_Date, ByVal Chool As Boolean, ByVal StartHour As TimeSpan, ByVal EndHour As TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        Dim Chol As Boolean = IsChol(D, Chool, StartHour, EndHour, ConsiderTime)
        Select Case Kind
            ' Chol alone includes Chol HaMoed, so it is removed here; SpDay_CholOrCholHamoed and
            ' SpDay_No_YomTovOrShabbat keep it.
            Case SpDay_Chol
                Return Chol And Not IsCholHamoed(D, Chool, StartHour, EndHour, ConsiderTime)
            Case SpDay_CholHamoed
                Return IsCholHamoed(D, Chool, StartHour, EndHour, ConsiderTime)
            Case SpDay_CholOrCholHamoed, SpDay_No_YomTovOrShabbat
                Return Chol
            Case SpDay_Shabbath
                Return IsShabat(D, StartHour, EndHour, ConsiderTime)
            Case SpDay_Chag
                Return IsChag(D, Chool, StartHour, EndHour, ConsiderTime)
            ' The complement of Chol, meaning Shabbat or festival under the same time rule.
            Case SpDay_ShabbathOrChag
                Return Not Chol
            Case SpDay_Tzom
                Return Is_Tzom(D, StartHour, EndHour, ConsiderTime)
            Case SpDay_IsCandleLightDay
                Return Is_Candle_Light_Day(D, Chool, D.DayOfWeek, StartHour, EndHour, ConsiderTime)
            Case SpDay_ErevPesach
                Return IsErevPeshach(D, StartHour, EndHour, ConsiderTime)
            Case SpDay_RoshChodesh
                Return IsRoshChodesh(D, StartHour, EndHour, ConsiderTime)
            Case SpDay_TzomOrRoshChodesh
                Return Is_Tzom(D, StartHour, EndHour, ConsiderTime) Or IsRoshChodesh(D, StartHour, EndHour, ConsiderTime)
            Case SpDay_Sunday
                Return D.DayOfWeek = 1
            Case SpDay_Special
                Return IsChag(D, Chool, StartHour, EndHour, ConsiderTime) Or IsCholHamoed(D, Chool, StartHour, EndHour, ConsiderTime) Or
                    Is_Tzom(D, StartHour, EndHour, ConsiderTime) Or IsRoshChodesh(D, StartHour, EndHour, ConsiderTime) Or IsChanuka(D, StartHour, EndHour, ConsiderTime)
            Case SpDay_IsMotzaeiDay
                ' Is_Motzae_Day and Mevarchin ignore the time parameters.
                Return Is_Motzae_Day(D, Chool)
            Case SpDay_Mevarchin
                Return Mevarchin(D, D.DayOfWeek, "") <> ""
            Case SpDay_FirstShabbat
                ' A Shabbat that falls on days 1 to 7 of the Hebrew month.
                Return D.DayOfWeek = 7 And D.Day <= 7
        End Select
        Return True
    End Function
    ''' <summary>
    ''' The kind of the day as one of the SpDayStr_ texts; a festival on Shabbat is a festival.
    ''' </summary>
    Friend Function GetDayType(ByVal SelDate As Civil_Date, ByVal Chool As Boolean, ByVal TimeZone As Single) As String
        ' Checks run in priority order: festival, Shabbat, Chol HaMoed, fast, then weekday. The
        ' first match wins, so a fast date falling on Shabbat reports Shabbat.
        Dim D As Hebrew_Date = CivilDateToHebrew_Date(SelDate, TimeZone)
        Dim hgStr As String = Chag(D, Chool)
        If hgStr = Hg_Chag Then Return SpDayStr_Chag
        If D.DayOfWeek = 7 Then Return SpDayStr_Shabbath
        If hgStr = Hg_CholHamoed Then Return SpDayStr_CholHamoed
        If Is_Tzom_Not_Consider_Time(D) Then Return SpDayStr_Tzom
        Return SpDayStr_Chol
    End Function
    ''' <summary>
    ''' In a leap year the target month is one higher: day 14 of month 7 in a common year, month 8
    ''' in a leap year. The hours are not used.
    ''' </summary>
    Private Function IsErevPeshach(ByVal SelHebDate As Hebrew_Date, ByVal StartHour As System.TimeSpan, ByVal EndHour As System.TimeSpan, ByVal ConsiderTime As Boolean) As Boolean
        Dim NN As Short = 0
        Dim D As Short = SelHebDate.Day
        Dim M As Short = SelHebDate.Month
        Dim Y As Short = SelHebDate.Year
        If IsLeap(Y) Then NN = 1
        Return (M - NN = 7) And (D = 14)
    End Function

    ''' <summary>
    ''' Indeterminate flags are skipped, every Unchecked flag must be false for the day, and at
    ''' least one Checked flag must be true; with no Checked flag, that last condition passes.
    ''' Example: with Shabbath and YomTov Checked and Tzom Unchecked, a Shabbat that is not a fast
    ''' is visible, but a weekday fast is not.
    ''' </summary>
    Public Function IsVisible(ByVal sel_Day_Request As Day_Request, ByVal SelDate As Civil_Date, ByVal selShabatTimes As cShabatTimes, ByVal TP As PlaceProperties, ByVal ConsiderTime As Boolean) As Boolean
        Dim tr As Boolean = True
        Dim SelDayProperties As Day_Properties
        ' The stored letter sets the hour after which Erev Shabbat and Erev Chag count.
        SelDayProperties = DayProprties(SelDate, selShabatTimes, TP, ConsiderTime, CharToHours(sel_Day_Request.ErevShabbat_Start_Time))
        Dim D() As ThreeBoolean
        ' Eleven entries, indexes 0 to 10, one per requested flag.
        ReDim D(10)

        D(0) = isLike(sel_Day_Request.CholHaMoed, SelDayProperties.CholHaMoed)
        D(1) = isLike(sel_Day_Request.ErevChag, SelDayProperties.ErevChag)
        D(2) = isLike(sel_Day_Request.ErevPesach, SelDayProperties.ErevPesach)
        D(3) = isLike(sel_Day_Request.ErevShabat, SelDayProperties.ErevShabbat)
        D(4) = isLike(sel_Day_Request.RoshChodesh, SelDayProperties.RoshChodesh)
        D(5) = isLike(sel_Day_Request.Shabbath, SelDayProperties.Shabbath)
        D(6) = isLike(sel_Day_Request.Tzom, SelDayProperties.Tzom)
        D(7) = isLike(sel_Day_Request.YomChol, SelDayProperties.YomChol)
        D(8) = isLike(sel_Day_Request.YomTov, SelDayProperties.YomTov)
        D(9) = isLike(sel_Day_Request.Chanuka, SelDayProperties.Chanuka)
        D(10) = isLike(sel_Day_Request.Bahab, SelDayProperties.Bahab)

        Dim HasPositiveOne As Boolean = False
        Dim AllNegative As Boolean = True
        Dim Results As Boolean = False

        For I As Short = 0 To D.Length - 1
            If D(I).Relevant Then

                Select Case D(I).Expected
                    Case False
                        AllNegative = AllNegative And D(I).Val
                    ' tr is True, so this is the Checked case.
                    Case tr
                        Results = Results Or D(I).Val
                        HasPositiveOne = True
                End Select
            End If
        Next
        ' With no Checked flag nothing positive was asked for, so only the Unchecked exclusions
        ' decide.
        If Not (HasPositiveOne) Then Results = True
        Return Results And AllNegative

    End Function

    ''' <summary>
    ''' Indeterminate gives Relevant False. Checked sets Val to the day's flag and Unchecked sets it
    ''' to the negation, so for a relevant entry Val means the day agrees with the request.
    ''' </summary>
    Private Function isLike(ByVal Request3 As System.Windows.Forms.CheckState, ByVal Bool As Boolean) As ThreeBoolean
        isLike.Relevant = True
        isLike.Val = True
        Select Case Request3
            Case Windows.Forms.CheckState.Indeterminate
                isLike.Relevant = False
                isLike.Expected = False
            Case Windows.Forms.CheckState.Checked
                isLike.Relevant = True
                isLike.Expected = True
                isLike.Val = Bool
            Case Windows.Forms.CheckState.Unchecked
                isLike.Relevant = True
                isLike.Expected = False
                isLike.Val = Not (Bool)
        End Select

    End Function

    Private Function isNegative(ByVal Request3 As System.Windows.Forms.CheckState) As Boolean
        Select Case Request3
            Case Windows.Forms.CheckState.Indeterminate
                isNegative = False
            Case Windows.Forms.CheckState.Checked
                isNegative = False
            Case Windows.Forms.CheckState.Unchecked
                isNegative = True
            Case Else
                isNegative = True
        End Select

    End Function


    ''' <summary>
    ''' Calendar flags for one date as filled by DayProprties; all False when no cShabatTimes is
    ''' given.
    ''' </summary>
    Structure Day_Properties
        Dim CholHaMoed As Boolean
        Dim ErevChag As Boolean
        Dim ErevPesach As Boolean
        Dim ErevShabbat As Boolean
        Dim RoshChodesh As Boolean
        Dim Shabbath As Boolean
        Dim Tzom As Boolean
        Dim YomTov As Boolean
        Dim YomChol As Boolean
        Dim Chanuka As Boolean
        Dim Bahab As Boolean

    End Structure
    ''' <summary>
    ''' Shabbath, YomTov and YomChol follow the caller's ConsiderTime. Bahab always checks the hour,
    ''' and Erev Shabbat and Erev Chag always use the time window. The other flags are
    ''' calendar-only.
    ''' </summary>
    Public Function DayProprties(ByVal SelDate As Civil_Date, ByVal selShabatTimes As cShabatTimes, ByVal TP As PlaceProperties, ByVal ConsiderTime As Boolean, ByVal ErevShabbatHours As Short) As Day_Properties
        Dim DP As Day_Properties
        ' Without Shabbat times no flag can be computed, so the default structure, with every flag
        ' False, is returned.
        If selShabatTimes Is Nothing Then Return DP
        Dim D As Hebrew_Date = CivilDateToHebrew_Date(SelDate, TP.nTimeZone + TP.nSummer)


        Dim SelHebDate As Hebrew_Date = AddDaysToHebrewDate(D, 0)

        Dim ShabatTimeStart As System.TimeSpan = selShabatTimes.ShabatStartTime(SelDate, TP)
        Dim SunSetTime1 As System.TimeSpan = selShabatTimes.SunSetTime(SelDate, TP)
        Dim ShabatTimeEnd As System.TimeSpan = selShabatTimes.ShabatEndTime(SelDate, TP)
        Dim ConsiderTime_Is_False As Boolean = False
        Dim ConsiderTime_Is_True As Boolean = True

        DP.CholHaMoed = IsCholHamoed(SelHebDate, IsChool(TP), ShabatTimeStart, ShabatTimeEnd, ConsiderTime_Is_False)
        DP.ErevPesach = IsErevPeshach(SelHebDate, ShabatTimeStart, ShabatTimeEnd, ConsiderTime_Is_False)
        ' Erev Shabbat is weekday 6, after ErevShabbatHours of the civil time and while still a
        ' weekday, which with time ends at the Shabbat start. Example: with hour 12 and a start of
        ' 16.5, 14 hours gives True, while 17 or 10 hours gives False.
        DP.ErevShabbat = (SelHebDate.DayOfWeek = 6) And IsChol(SelHebDate, IsChool(TP), ShabatTimeStart, ShabatTimeEnd, ConsiderTime_Is_True) And (SelDate.Hours > ErevShabbatHours)
        ' Erev Chag is before the festival start, via IsErevChag with time, and after
        ' ErevShabbatHours, the same window as Erev Shabbat.
        DP.ErevChag = IsErevChag(SelHebDate, IsChool(TP), ShabatTimeStart, ShabatTimeEnd, ConsiderTime_Is_True) And (SelDate.Hours > ErevShabbatHours)
        DP.RoshChodesh = IsRoshChodesh(SelHebDate, ShabatTimeStart, ShabatTimeEnd, ConsiderTime_Is_False)
        DP.Shabbath = IsShabat(D, ShabatTimeStart, ShabatTimeEnd, ConsiderTime)
        DP.Tzom = Is_Tzom(SelHebDate, ShabatTimeStart, ShabatTimeEnd, ConsiderTime_Is_False)
        DP.YomTov = IsChag(D, IsChool(TP), ShabatTimeStart, ShabatTimeEnd, ConsiderTime)

        DP.Chanuka = IsChanuka(SelHebDate, ShabatTimeStart, ShabatTimeEnd, ConsiderTime_Is_False)
        DP.Bahab = IsBahab_Not_Consider_Time(SelHebDate)

        DP.YomChol = IsChol(SelHebDate, IsChool(TP), ShabatTimeStart, ShabatTimeEnd, ConsiderTime)

        Return DP
    End Function
End Module
