' Builds display text for Hebrew calendar items: weekly portion names with their suffixes removed,
' Chanukah reading layouts, molad times, Omer counting sentences, the start and end of the window
' for sanctifying the moon, and a civil-month title for a Hebrew month. JdMolad and MoladLuah
' count elapsed months the same way: 235 per whole 19-year cycle, plus 12 or 13 for each earlier
' year of the current cycle. Each count is then multiplied by the mean month length. The Kiddush
' functions start from JdMolad and subtract MoladotTimeHef for SelMoladotTimeMode. They then step
' a fixed number of days and compare the local hour with sunset and sunrise from Set_Rise_JD.
Partial Public Module ModHebDate


    Private Function ParashaPereqToEnglish(ByVal str As String) As String
        Dim pereqnumberpos As Short = str.IndexOf("(")
        Dim pereqcharpos As Short = str.IndexOf(")")
        Return ""
    End Function

    ''' <summary>
    ''' Strips the suffix words from the Parasha text and cuts joined double portions down to their
    ''' first name, so that one portion is named; for example "ויקהל פקודי" becomes "ויקהל". Only
    ''' then is the text passed to ChangeParashaName, with the flag chosen by TextLang.
    ''' </summary>
    Public Function OnlyOneParasha(Hdate As CSS.Hebrew_Date, Chool As Boolean, TextLang As Byte) As String
        Dim ts As String = ""
        ' Both public portion functions call Parasha with False as its third argument and work
        ' only on the returned text.
        ts = Parasha(Hdate, Chool, False)
        ts = ts.Replace(" זכור", "")
        ts = ts.Replace(" שקלים", "")
        ts = ts.Replace(" פרה", "")
        ts = ts.Replace(" החודש", "")
        ts = ts.Replace(" הגדול", "")
        ts = ts.Replace("בה״ב", "בהר")
        ts = ts.Replace("ויקהל פקודי", "ויקהל")
        ts = ts.Replace("חוקת בלק", "חוקת")
        ts = ts.Replace("מטות מסעי", "מטות")
        ts = ts.Replace("נצבים וילך", "נצבים")
        ts = ts.Replace("תז״מ", "תזריע")
        ts = ts.Replace("אח״ק", "אח״מ")
        ts = ts.Replace(" שובה", "")

        ' A TextLang that is neither Hebrew nor English returns the stripped Hebrew text without
        ' passing it to ChangeParashaName.
        Select Case TextLang
            Case cLanguage.Hebrew
                ts = ChangeParashaName(ts, False)
            Case cLanguage.English
                ts = ChangeParashaName(ts, True)
        End Select

        Return ts
    End Function

    ''' <summary>
    ''' Removes the same suffix words as OnlyOneParasha but leaves joined double portions intact.
    ''' Hebrew returns the stripped text as it is, and only English goes through ChangeParashaName.
    ''' </summary>
    Public Function ParashaNoAddition(Hdate As CSS.Hebrew_Date, Chool As Boolean, TextLang As Byte) As String
        Dim ts As String = ""
        ts = Parasha(Hdate, Chool, False)
        ts = ts.Replace(" זכור", "")
        ts = ts.Replace(" שקלים", "")
        ts = ts.Replace(" פרה", "")
        ts = ts.Replace(" החודש", "")
        ts = ts.Replace(" הגדול", "")
        ts = ts.Replace(" שובה", "")

        Select Case TextLang
            Case cLanguage.Hebrew
            Case cLanguage.English
                ts = ChangeParashaName(ts, True)
                ' Strips "/Shuvah" from the translated name, in the same way that " שובה" was
                ' removed from the Hebrew text before translation.
                ts = ts.Replace("/Shuvah", "")
        End Select
        Return ts
    End Function

    ''' <summary>
    ''' Lays out the scrolls for a Chanukah reading, one per line. On a plain weekday CholKriaa is
    ''' returned unchanged. Wd 7 puts the weekly portion first as scroll A. Day 30 or 1 inserts the
    ''' Bamidbar 28,1 reading, which gives three scrolls on Wd 7 and two otherwise. For example, Day
    ''' 1 with Wd 3 gives the Bamidbar line followed by CholKriaa as scroll B. EngState selects the
    ''' English labels.
    ''' </summary>
    Private Function ChanukaKriaa(CholKriaa As String, Wd As Short, Hdate As CSS.Hebrew_Date, Chool As Boolean, EngState As Boolean) As String
        Dim ts As String = CholKriaa
        If Wd = 7 Then
            ' The " חנוכה" suffix is removed from the Parasha text so that the scroll A line shows
            ' only the portion.
            ts = "ספר א' - " & Parasha(Hdate, Chool, False).Replace(" חנוכה", "")
            ts = ts & vbCrLf & "ספר ב' - " & CholKriaa
            If EngState = True Then
                ' The English branch overwrites the Hebrew text built just above rather than
                ' adding to it.
                ts = "Sefer A - " & ParashaEng(Hdate, Chool)
                ts = ts & vbCrLf & "Sefer B - " & CholKriaa
            End If
        End If
        ' This block rebuilds ts from the start, so on Day 30 or 1 the Wd 7 result above is
        ' replaced, not extended.
        If Hdate.Day = 30 Or Hdate.Day = 1 Then
            If Wd = 7 Then
                If EngState = True Then
                    ts = "Sefer A - " & ParashaEng(Hdate, Chool)
                    ts = ts & vbCrLf & "Sefer B - Tzav Et Bne Israel"
                    ts = ts & "(Bamidbar 28,1)"
                    ts = ts & vbCrLf & "Sefer C - " & CholKriaa
                Else
                    ts = "ספר א' - " & Parasha(Hdate, Chool, False).Replace(" חנוכה", "")
                    ts = ts & vbCrLf & "ספר ב' - צו את בני ישראל"
                    ts = ts & "(במדבר כח,א)"
                    ts = ts & vbCrLf & "ספר ג' - " & CholKriaa
                End If
            Else
                If EngState = True Then
                    ts = "Sefer A - Tzav Et Bne Israel"
                    ts = ts & "(Bamidbar 28,1)"
                    ts = ts & vbCrLf & "Sefer B - " & CholKriaa
                Else
                    ts = "ספר א' - צו את בני ישראל"
                    ts = ts & "(במדבר כח,א)"
                    ts = ts & vbCrLf & "ספר ב' - " & CholKriaa
                End If
            End If
        End If
        Return ts
    End Function

    ''' <summary>
    ''' Returns the mean molad of month Hm in year Hy as a day number: Molad1 plus the elapsed
    ''' months times avgMonthLength. For example, Hy=20 and Hm=1 give cykle 1 and metonMonth 0, so
    ''' the loop is skipped and monthCount is 235. Hm counts from 1, so Hm=1 adds no months.
    ''' </summary>
    Public Function JdMolad(Hy As Short, Hm As Short) As Double
        Dim cykle, metonMonth, y As Short, monthCount As Integer
        Const Molad1 As Double = 347997.38287037
        Const avgMonthLength As Double = 29.53059413580247
        ' Int floors the division. Hy=19 gives cykle 0 and metonMonth 18, while Hy=20 gives cykle
        ' 1 and metonMonth 0.
        cykle = CShort(Int((Hy - 1) / 19))
        metonMonth = Hy - 1 - (cykle * 19)
        monthCount = 0
        For y = 1 To metonMonth
            monthCount += 12
            ' IsLeap receives the year's position within the current cycle, from 1 to metonMonth.
            If IsLeap(CDbl(y)) = True Then monthCount += 1
        Next y
        monthCount += (cykle * 235) + Hm - 1
        Return Molad1 + (monthCount * avgMonthLength)
    End Function

    ''' <summary>
    ''' Counts months exactly as JdMolad does, but builds DaysF1 from zero with a fixed offset
    ''' instead of from Molad1. It then splits the result into weekday, hour and parts at 1080 per
    ''' hour, all returned through the ByRef arguments. The routine never assigns to Hy or Hm.
    ''' </summary>
    Public Sub MoladLuah(ByRef Hy As Short, ByRef Hm As Short, ByRef DayMol As Short, ByRef HoursMol As Short, ByRef HelekMol As Short, ByRef DaysF1 As Double)
        Dim cykle, metonMonth, y As Short, monthCount As Integer
        cykle = CShort(Int((Hy - 1) / 19))
        metonMonth = Hy - 1 - (cykle * 19)
        monthCount = 0
        For y = 1 To metonMonth
            monthCount += 12
            If IsLeap(y) = True Then monthCount += 1
        Next y
        monthCount += (cykle * 235) + Hm - 1
        Const avgMonthLength As Double = 29.53059413580247
        ' The offset is 5 hours plus 204 parts, with parts turned into days through 25920, which
        ' is 24 × 1080.
        DaysF1 = (monthCount * avgMonthLength) + 1 / 24 * 5 + 204 / 25920
        ' ----------------------------------------------------
        Dim PPlace As CSS.PlaceProperties = Nothing
        ' The weekday is computed for a fixed zone of 2 with no summer time, regardless of the
        ' caller's location.
        PPlace.nTimeZone = 2
        PPlace.nSummer = 0
        DayMol = JdToDay(DaysF1 + 1.41666666 - 2, PPlace.nSummer + PPlace.nTimeZone)
        Dim fr As Double = Fnw1(DaysF1)
        ' fr is used as a fraction of a day. Its whole 24ths give the hour, and the remainder
        ' becomes parts at 1080 per hour; for example, fr 0.5 gives hour 12 and 0 parts.
        HoursMol = Int(fr * 24)
        ' Assigning the Double to a Short rounds it, which can give exactly 1080. The carry below
        ' turns that into the next hour.
        HelekMol = ((fr - HoursMol / 24) * 24) * 1080
        If HelekMol = 1080 Then
            HelekMol = 0
            HoursMol += 1
        End If
        ' Carries run from parts to hour and from hour to day, and DayMol 8 wraps back to 1.
        If HoursMol = 24 Then
            HoursMol = 0
            DayMol += 1
        End If
        If DayMol = 8 Then DayMol = 1
    End Sub

    ''' <summary>
    ''' Maps Omer day Num to two names from array a: first the day within its week, then the week.
    ''' For example, Num=10 gives week Int(9/7)+1 = 2 and dayInWeek 3, so the result is a(3) &amp; "
    ''' שב" &amp; a(2).
    ''' </summary>
    Public Function Sphirot(Num As Short) As String
        If Num = 0 Or Num > 49 Then Return ""
        Dim a() As String = {"", "חסד", "גבורה", "תפארת", "נצח", "הוד", "יסוד", "מלכות"}
        Dim week As Short = Int((Num - 1) / 7) + 1
        Dim dayInWeek As Short = Num Mod 7
        ' Mod 7 gives 0 on the seventh day of each week. Mapping that to 7 keeps the index within
        ' 1..7.
        If dayInWeek = 0 Then dayInWeek = 7
        Return a(dayInWeek) & " שב" & a(week)
    End Function

    ''' <summary>
    ''' Builds the counting sentence for day Num in the layout chosen by נוסח. hts holds the day
    ''' count; ht2 and ht3 hold the weeks-and-days part, which is added from day 7 on. Counts below
    ''' 20 come whole from d. From 20 on, the tens come from s and the units from u, joined with
    ''' "ו". For example, Num=23 gives tens "עשרים", units "ושלושה", weeks 3 and days 2, so ht3 is
    ''' "שלשה שבועות ושני ימים ".
    ''' </summary>
    Public Function SphiratHaomer(Num As Short, נוסח As String) As String
        Dim res As String = ""
        If Num = 0 Then Return ""
        If Num > 49 Then Return ""
        Dim w() As String = {"", "שבוע אחד", "שני שבועות", "שלשה שבועות", "ארבעה שבועות", "חמשה שבועות", "ששה שבועות", "שבעה שבועות"}
        Dim d() As String = {"", "יום אחד", "שני ימים", "שלשה ימים", "ארבעה ימים", "חמשה ימים", "ששה ימים", "שבעה ימים",
                             "שמנה ימים", "תשעה ימים", "עשרה ימים", "אחד עשר יום", "שנים עשר יום", "שלשה עשר יום",
                             "ארבעה עשר יום", "חמשה עשר יום", "ששה עשר יום", "שבעה עשר יום", "שמונה עשר יום", "תשעה עשר יום"}
        Dim s() As String = {"", "עשר", "עשרים", "שלושים", "ארבעים"}
        Dim u() As String = {"", "אחד", "שנים", "שלושה", "ארבעה", "חמשה", "ששה", "שבעה", "שמונה", "תשעה"}
        Dim weeks, days, i As Short
        Dim hts, ht2, ht3, hts1 As String
        hts = "" : ht2 = "" : ht3 = "" : hts1 = " "

        ' Int floors Num/7. For example, Num=13 gives weeks 1 and days 6.
        weeks = Int(Num / 7)
        days = Num Mod 7
        hts = "היום "
        If Num < 20 Then
            hts = hts & d(Num)
        Else
            hts = hts & hts1 & s(Int(Num / 10))
            i = Num Mod 10
            If i > 0 Then hts = hts & hts1 & "ו" & u(i)
            hts = hts & hts1 & "יום"
        End If
        If Num > 6 Then
            ht2 = "שהם" & hts1
            ht3 = w(weeks) & hts1
            ' When Num is a whole number of weeks, days is 0 and the "and days" part is left out.
            If days > 0 Then
                ht3 = ht3 & "ו" & d(days) & hts1
            End If
        End If
        ' A נוסח that matches none of the listed constants leaves res empty.
        Select Case נוסח
            Case Nusach_Sefarad, Nusach_Chabad
                res = hts & hts1 & ht2 & ht3 & hts1 & "לעומר"
            Case Nusach_Ashkanz : res = hts & hts1 & ht2 & ht3 & hts1 & "בעומר"
            ' This layout puts "לעומר" before the weeks part instead of ending the sentence with
            ' it.
            Case Nusach_Sefaradi : res = hts & hts1 & "לעומר" & hts1 & ht2 & hts1 & ht3
        End Select
        ' The pieces carry their own trailing spaces and are also joined with hts1, so runs of two
        ' or three spaces appear. Triples must go first, because one pass of the double replace
        ' turns "   " into "  ".
        res = res.Replace("   ", " ") : res = res.Replace("  ", " ")
        Return res
    End Function


    ''' <summary>
    ''' Formats the result of MoladLuah. In that result HoursMol counts from 18:00 of the evening
    ''' before, so values 0..5 map to clock hours 18..23 and higher values map to HoursMol-6.
    ''' HelekMol is split into minutes of 18 parts plus leftover parts; for example, 500 gives 27
    ''' minutes and 14 parts. HoursMol 6 maps to 24, which AddHours carries over to show as 0:00.
    ''' CivilDayMol steps DayMol back one weekday with wraparound, so DayMol 1 gives (1+5) Mod 7 + 1
    ''' = 7.
    ''' </summary>
    Function MoladString(Hy As Short, Hm As Short, MyLanguage As Byte, Optional ucDaily As Boolean = False) As String
        Dim moladText As String
        Dim DayMol, HoursMol, HelekMol As Short
        Dim DaysF1 As Double
        MoladLuah(Hy, Hm, DayMol, HoursMol, HelekMol, DaysF1)
        Dim moladTime As Date
        Dim chal_18 As Short = Int(HelekMol / 18)
        Dim chal_1 As Short = HelekMol - (chal_18 * 18)
        Dim hour_24 As Short = IIf(HoursMol > 6, HoursMol - 6, HoursMol + 18)
        Dim DayNight As String = IIf(HoursMol < 12, "ליל", "יום")
        ' From 18:00 to midnight the Hebrew weekday is the next civil day, so the languages with no
        ' night word name the civil weekday, the day before.
        Dim CivilDayMol As Short = IIf(HoursMol < 6, (DayMol + 5) Mod 7 + 1, DayMol)
        ' HoursMol is overwritten with the clock hour only after DayNight and CivilDayMol have
        ' read the original value, so this line must stay below them.
        HoursMol = hour_24
        ' ucDaily selects the sentence layout with "בשעה" or "will be on" instead of the short
        ' line.
        If ucDaily = False Then
            moladText = "המולד "
            Select Case MyLanguage
                Case cLanguage.Hebrew, cLanguage.Yiddish
                    moladText &= DayNight & " " & WeekDayNameLang(DayMol, MyLanguage)
                Case Else
                    moladText &= WeekDayNameLang(CivilDayMol, MyLanguage) & vbCrLf
            End Select
            ' The fixed base date only lets Format print the hour and minutes; its date part is
            ' never shown.
            moladTime = New DateTime(2000, 1, 1)
            moladTime = moladTime.AddHours(HoursMol)
            moladTime = moladTime.AddMinutes(chal_18)
            moladText &= Format(moladTime, " H:mm")
            moladText &= "  " & chal_1 & " חלק'"
        Else
            moladText = "המולד "
            Select Case MyLanguage
                Case cLanguage.Hebrew, cLanguage.Yiddish
                    moladText &= DayNight & " " & WeekDayNameLang(DayMol, MyLanguage) & " "
                Case Else
                    moladText &= "will be on " & WeekDayNameLang(CivilDayMol, MyLanguage) & " "
            End Select
            moladTime = New DateTime(2000, 1, 1)
            moladTime = moladTime.AddHours(HoursMol)
            moladTime = moladTime.AddMinutes(chal_18)
            Select Case MyLanguage
                Case cLanguage.Hebrew, cLanguage.Yiddish
                    moladText &= vbCrLf & "בשעה" & Format(moladTime, " H:mm") & " "
                    moladText &= "ו - " & chal_1 & " חלקים"
                Case Else
                    moladText &= Format(moladTime, "H:mm") & "o'clock "
                    moladText &= chal_1 & " chalakim"
            End Select
        End If
        Return moladText
    End Function

    ''' <summary>
    ''' Shifts the mean molad by MoladotTimeHef and converts it to a local civil date and hour using
    ''' the place's zone and summer flag. The message shows that hour with seconds.
    ''' </summary>
    Function Molad_0(Hy As Short, Hm As Short, TP As CSS.PlaceProperties, MyLanguage As Byte) As CSS.Date_And_Message
        Dim mollad_0 As CSS.Date_And_Message
        Dim Mds As Double = JdMolad(Hy, Hm)
        Mds = Mds - MoladotTimeHef(Mds, SelMoladotTimeMode)
        Dim y, m, d As Short
        Dim hs As Single
        NJDTLD(Mds, TP.nTimeZone, TP.nSummer, y, m, d, hs)
        mollad_0.dDate = CivilDate(y, m, d, hs)
        mollad_0.tText = "שעת מולד הלבנה" & Format(HoursToDate(hs), " H:mm:ss")
        Return mollad_0
    End Function

    ''' <summary>
    ''' Looks for the earliest moment from molad plus 3 days. On each pass the moment is pushed one
    ''' day if it falls on weekday 6, or if Hag marks the Hebrew date one day later as "חג"; Flag
    ''' records either push. If the moment is before local sunset, or was pushed, the plain evening
    ''' message is used. Otherwise, if moonset comes after the moment, the message includes the
    ''' start hour. If neither holds, the moment moves half a day and the checks repeat.
    ''' </summary>
    Function Begin_Kiddush_3(Hy As Short, Hm As Short, TP As CSS.PlaceProperties, MyLanguage As Byte) As CSS.Date_And_Message
        Dim kiddushStart As CSS.Date_And_Message
        Dim DayM As Double = JdMolad(Hy, Hm)
        DayM = DayM - MoladotTimeHef(DayM, SelMoladotTimeMode)
        DayM = DayM + 3
        Dim wd, cy, cm, cd As Short
        Dim hs As Single
        Dim ts As String
        Dim Rise, [Set] As Double, SetHrs As Single
        Const sun As Single = -0.833
        Dim Flag As Boolean
        Do
            wd = JdToDay(DayM, TP.nSummer + TP.nTimeZone)
            Flag = False
            ' Both pushes can apply in the same pass: first the weekday push, then the holiday
            ' test on the moved date.
            If wd = 6 Then DayM += 1 : Flag = True
            Dim y, m, d As Short
            NJDTHD(DayM + 1, TP.nTimeZone, TP.nSummer, y, m, d, hs)
            ts = Hag(y, m, d, IsChool(TP))
            If ts = "חג" Then DayM += 1 : Flag = True
            ' Convert after the pushes so that hs reflects the shifted moment. SetHrs receives the
            ' local sunset hour.
            NJDTLD(DayM, TP.nTimeZone, TP.nSummer, cy, cm, cd, hs)
            kiddushStart.dDate = CivilDate(cy, cm, cd, hs)
            Rise = Set_Rise_JD(DayM, TP, "Sun", sun, "Rising", "Nearest")
            [Set] = Set_Rise_JD(DayM, TP, "Sun", sun, "Setting", "Nearest")
            Dim ah, am, ays As Short
            NJDTLD([Set], TP.nTimeZone, TP.nSummer, ah, am, ays, SetHrs)
            If hs < SetHrs Or Flag = True Then
                kiddushStart.tText = "מברכין הלבנה בערב"
                Exit Do
            Else
                Dim moonSet As Double, moonSetAlt As Single
                ' The moonset altitude is computed from MoonParallax at DayM, while the sun uses
                ' the fixed -0.833.
                moonSetAlt = 0.7275 * MoonParallax(DayM, TP) - 0.5667
                moonSet = Set_Rise_JD(DayM, TP, "Moon", moonSetAlt, "Setting", "Nearest")
                If moonSet > DayM Then
                    If Flag = True Then
                        kiddushStart.tText = "מברכין הלבנה בערב"
                    Else
                        kiddushStart.tText = "מברכין הלבנה בערב החל מ-" & Format(HoursToDate(hs), "H:mm")
                    End If
                    Exit Do
                End If
            End If
            ' Each retry lands twelve hours later. The loop ends only through one of its Exit Do
            ' branches.
            DayM = DayM + 0.5
        Loop
        Return kiddushStart
    End Function

    ''' <summary>
    ''' Applies the same weekday and holiday pushes as one pass of Begin_Kiddush_3, at molad plus 7
    ''' days, with no loop and no moonset check.
    ''' </summary>
    Function Begin_Kiddush_7(Hy As Short, Hm As Short, TP As CSS.PlaceProperties, MyLanguage As Byte) As CSS.Date_And_Message
        Dim kiddushStart As CSS.Date_And_Message
        Dim DayM As Double = JdMolad(Hy, Hm)
        DayM = DayM - MoladotTimeHef(DayM, SelMoladotTimeMode)
        DayM = DayM + 7
        Dim wd, cy, cm, cd As Short
        Dim hs As Single
        Dim ts As String
        wd = JdToDay(DayM, TP.nSummer + TP.nTimeZone)
        Dim Rise, [Set] As Double, SetHrs As Single
        Const sun As Single = -0.833
        Dim Flag As Boolean = False
        ' Flag records that the date was moved, and it keeps the hour out of the message.
        If wd = 6 Then DayM += 1 : Flag = True
        Dim y, m, d As Short
        NJDTHD(DayM + 1, TP.nTimeZone, TP.nSummer, y, m, d, hs)
        ts = Hag(y, m, d, IsChool(TP))
        If ts = "חג" Then DayM += 1 : Flag = True
        NJDTLD(DayM, TP.nTimeZone, TP.nSummer, cy, cm, cd, hs)
        kiddushStart.dDate = CivilDate(cy, cm, cd, hs)
        Rise = Set_Rise_JD(DayM, TP, "Sun", sun, "Rising", "Nearest")
        [Set] = Set_Rise_JD(DayM, TP, "Sun", sun, "Setting", "Nearest")
        Dim ah, am, ays As Short
        NJDTLD([Set], TP.nTimeZone, TP.nSummer, ah, am, ays, SetHrs)
        If hs < SetHrs Then
            kiddushStart.tText = "מברכין הלבנה בערב"
        Else
            If Flag = True Then
                kiddushStart.tText = "מברכין הלבנה בערב"
            Else
                kiddushStart.tText = "מברכין הלבנה בערב החל מ-" & Format(HoursToDate(hs), "H:mm")
            End If
        End If
        Return kiddushStart
    End Function

    ''' <summary>
    ''' Sets the limit at molad plus half the mean month and compares its local hour with that day's
    ''' sunset and sunrise. After sunset the hour is shown, except on weekday 6, where the whole
    ''' night counts and the date moves back one day. Before sunrise the hour is shown with "לפנות
    ''' בוקר", except on weekday 7, which moves back two days. wd is read before any date shift.
    ''' </summary>
    Function End_Kiddush(Hy As Short, Hm As Short, TP As CSS.PlaceProperties, MyLanguage As Byte) As CSS.Date_And_Message
        Dim DayM As Double = JdMolad(Hy, Hm)
        DayM = DayM + 29.53059413580247 / 2
        ' Here MoladotTimeHef is evaluated at the mid-month moment, whereas the start functions
        ' evaluate it at the molad.
        DayM = DayM - MoladotTimeHef(DayM, SelMoladotTimeMode)
        Dim wd, cy, cm, cd As Short
        wd = JdToDay(DayM, TP.nSummer + TP.nTimeZone)
        Dim hs As Single
        NJDTLD(DayM, TP.nTimeZone, TP.nSummer, cy, cm, cd, hs)
        Dim Rise, [Set] As Double, SetHrs As Single
        Const sun As Single = -0.833
        Rise = Set_Rise_JD(DayM, TP, "Sun", sun, "Rising", "Nearest")
        [Set] = Set_Rise_JD(DayM, TP, "Sun", sun, "Setting", "Nearest")
        Dim ah, am, ays, ah1, ah2, ah3 As Short
        Dim RiseHrs As Single
        NJDTLD([Set], TP.nTimeZone, TP.nSummer, ah, am, ays, SetHrs)
        NJDTLD(Rise, TP.nTimeZone, TP.nSummer, ah1, ah2, ah3, RiseHrs)
        ' hs and SetHrs are both local hours of the same civil date, so they are compared
        ' directly.
        If hs > SetHrs Then
            If wd = 6 Then
                End_Kiddush.tText = "ס^ז קידוש לבנה כל הלילה"
                DayM = DayM - 1
            Else
                End_Kiddush.tText = Format(HoursToDate(hs), "H:mm") & " ס^ז קידוש לבנה"
            End If
        Else
            ' A limit after sunrise (RiseHrs) falls in daytime, so the night before counts in full
            ' and the date moves back one day, or two on weekday 7.
            If hs > RiseHrs Then
                End_Kiddush.tText = "ס^ז קידוש לבנה כל הלילה"
                If wd = 7 Then DayM = DayM - 2 Else DayM = DayM - 1
            Else
                If wd = 7 Then
                    DayM = DayM - 2
                    End_Kiddush.tText = "ס^ז קידוש לבנה כל הלילה"
                Else
                    End_Kiddush.tText = Format(HoursToDate(hs), "H:mm") & " לפנות בוקר ס^ז קידוש לבנה"
                End If
            End If
        End If
        ' The date is converted again after DayM moves, so dDate shows the shifted day while the
        ' text keeps the original hour.
        NJDTLD(DayM, TP.nTimeZone, TP.nSummer, cy, cm, cd, hs)
        End_Kiddush.dDate = CivilDate(cy, cm, cd, hs)
        ' Every branch writes "^" as a placeholder, which is swapped for "״" once here.
        End_Kiddush.tText = End_Kiddush.tText.Replace("^", "״")

        Return End_Kiddush
    End Function

    ''' <summary>
    ''' Uses the same decision tree as End_Kiddush, but the limit is molad plus 15 whole days, with
    ''' MoladotTimeHef evaluated at the molad.
    ''' </summary>
    Function End_Kiddush_15(Hy As Short, Hm As Short, TP As CSS.PlaceProperties, MyLanguage As Byte) As CSS.Date_And_Message
        Dim DayM As Double = JdMolad(Hy, Hm)
        DayM = DayM - MoladotTimeHef(DayM, SelMoladotTimeMode)
        DayM = DayM + 15
        Dim wd, cy, cm, cd As Short
        wd = JdToDay(DayM, TP.nSummer + TP.nTimeZone)
        Dim hs As Single
        NJDTLD(DayM, TP.nTimeZone, TP.nSummer, cy, cm, cd, hs)
        Dim Rise, [Set] As Double, SetHrs As Single
        Const sun As Single = -0.833
        Rise = Set_Rise_JD(DayM, TP, "Sun", sun, "Rising", "Nearest")
        [Set] = Set_Rise_JD(DayM, TP, "Sun", sun, "Setting", "Nearest")
        Dim ah, am, ays, ah1, ah2, ah3 As Short
        Dim RiseHrs As Single
        NJDTLD([Set], TP.nTimeZone, TP.nSummer, ah, am, ays, SetHrs)
        NJDTLD(Rise, TP.nTimeZone, TP.nSummer, ah1, ah2, ah3, RiseHrs)
        If hs > SetHrs Then
            If wd = 6 Then
                End_Kiddush_15.tText = "ס^ז קידוש לבנה כל הלילה"
                DayM = DayM - 1
            Else
                End_Kiddush_15.tText = Format(HoursToDate(hs), "H:mm") & " ס^ז קידוש לבנה"
            End If
        Else
            If hs > RiseHrs Then
                End_Kiddush_15.tText = "ס^ז קידוש לבנה כל הלילה"
                If wd = 7 Then DayM = DayM - 2 Else DayM = DayM - 1
            Else
                If wd = 7 Then
                    DayM = DayM - 2
                    End_Kiddush_15.tText = "ס^ז קידוש לבנה כל הלילה"
                Else
                    End_Kiddush_15.tText = Format(HoursToDate(hs), "H:mm") & " לפנות בוקר ס^ז קידוש לבנה"
                End If
            End If
        End If
        NJDTLD(DayM, TP.nTimeZone, TP.nSummer, cy, cm, cd, hs)
        End_Kiddush_15.dDate = CivilDate(cy, cm, cd, hs)
        End_Kiddush_15.tText = End_Kiddush_15.tText.Replace("^", "״")
        Return End_Kiddush_15
    End Function


    ''' <summary>
    ''' Converts the first and last days of the selected Hebrew month, both set to hour 12.0, into
    ''' civil dates and names their civil months. For MonthType "Hebrew" it returns the range built
    ''' by Compare2Dates. Any other value returns only the first civil month, with its year if
    ''' withYear is set.
    ''' </summary>
    Public Function CivilMonthTitleOfHebCalendar(selHebDate As CSS.Hebrew_Date, MonthType As String, selLanguage As Byte, withYear As Boolean) As String
        Dim tmpDate As CSS.Hebrew_Date = selHebDate
        tmpDate.Day = 1
        tmpDate.Hours = 12.0
        Dim cStartDate As CSS.Civil_Date = HebDateToCivilDate(tmpDate, 0)

        tmpDate = selHebDate
        tmpDate.Hours = 12.0
        ' HebMonthDaysCount supplies the last day, so the range covers the month's actual length.
        tmpDate.Day = HebMonthDaysCount(selHebDate.Year, selHebDate.Month)
        Dim cEndDate As CSS.Civil_Date = HebDateToCivilDate(tmpDate, 0)

        Dim FirstMonth As String = ModCivilDate.LangLoaziMonthName(cStartDate.Month, selLanguage)
        Dim FirstYear As String = cStartDate.Year.ToString()
        Dim LastMonth As String = ModCivilDate.LangLoaziMonthName(cEndDate.Month, selLanguage)
        Dim LastYear As String = cEndDate.Year.ToString()

        Select Case MonthType
            Case "Hebrew"
                Return Compare2Dates(FirstMonth, LastMonth, FirstYear, LastYear, withYear)
        End Select

        If withYear Then
            Return FirstMonth & " " & FirstYear
        Else
            Return FirstMonth
        End If
    End Function
    ''' <summary>
    ''' Joins the month names with "-" when they differ. With AddYear, a differing last year is
    ''' shortened; for example, "2023" and "2024" give "2023-24" through Substring(2, 2). A
    ''' two-character last year is appended whole.
    ''' </summary>
    Private Function Compare2Dates(FirstMonth As String, LastMonth As String, FirstYear As String, LastYear As String, AddYear As Boolean) As String
        Dim ts As String
        If FirstMonth = LastMonth Then
            ts = FirstMonth
        Else
            ts = FirstMonth & "-" & LastMonth
        End If

        If AddYear Then
            If FirstYear = LastYear Then
                ts = ts & " " & FirstYear
            Else
                If LastYear.Length = 2 Then
                    ts = ts & " " & FirstYear & "-" & LastYear.Substring(0, 2)
                Else
                    ts = ts & " " & FirstYear & "-" & LastYear.Substring(2, LastYear.Length - 2).Replace("״", "")
                End If
            End If
        End If
        Return ts
    End Function


End Module


''' <summary>
''' Provides three text constants for other code to use and a loader that reads a spreadsheet file
''' into a DataTable.
''' </summary>
Module modHilulot

    Public Const Hl_HebDay As String = "יום עברי"
    Public Const Hl_HebMonth As String = "חודש עברי"
    Public Const Hl_TzadikName As String = "שם הצדיק"

    ''' <summary>
    ''' Passes the filename to ModFiles.ImportFromExcel and returns its table as is.
    ''' </summary>
    Public Function OpenHilulotFile(filename As String) As DataTable
        Return ModFiles.ImportFromExcel(filename, "")
    End Function


End Module
