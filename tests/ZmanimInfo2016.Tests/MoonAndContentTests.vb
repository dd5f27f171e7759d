''' <summary>
''' Molad, Kiddush Levana, new moon sighting, sun and moon data, tekufot and cContent's tables.
''' Nisan 5784 (a leap year) is the month used throughout: its molad was Monday night 8 April 2024,
''' 22:57 and 7 chalakim.
''' </summary>
Public Class MoonAndContentTests
    ''' <summary>
    ''' Flag keys passed to the cContent table methods. Each method returns Nothing unless it gets
    ''' the key it accepts, so the key chosen per call matters. Content_Weekly takes Key_Week,
    ''' Content_HebrewMonth takes Key_Month, Content_GregorianMonth takes Key_Civil,
    ''' Content_GregorianYear takes Key_Week rather than Key_Year, and Content_Daily_Privolia takes
    ''' Key_Month.
    ''' </summary>
    Private Const Key_Daily As Long = &H10000000000
    Private Const Key_Month As Long = &H4000000000000
    Private Const Key_Week As Long = &H20000000000000
    Private Const Key_Year As Long = &H40000000000000
    Private Const Key_Civil As Long = &H10000000000000
    ''' <summary>
    ''' Content_NewViews and Content_BetterViewData return a table only when given this exact
    ''' string; any other string, such as "x", gives Nothing.
    ''' </summary>
    Private Const Views_Pass As String = "NewViews987763234567zxcdfgds"

    ''' <summary>Noon of a civil day in Jerusalem, winter time.</summary>
    Private Shared Function Noon(G As Gate, Y As Integer, M As Integer, D As Integer) As Double
        ' Noon keeps the instant well inside the civil day, so a JD boundary or time-zone shift
        ' cannot move the date. The 2 is the zone offset in hours.
        Return G.DateToJulDay(New Date(Y, M, D, 12, 0, 0), 2)
    End Function

    ''' <summary>
    ''' Converts "H:mm" to minutes since midnight, e.g. "5:13" gives 5*60+13 = 313. Only the first
    ''' two parts are read, so "3:11:50" gives 191. Trim allows padded cells. A non-numeric part
    ''' throws.
    ''' </summary>
    Private Shared Function Minutes(HHmm As String) As Integer
        Dim A() As String = HHmm.Trim.Split(":"c)
        Return CInt(A(0)) * 60 + CInt(A(1))
    End Function

    <Fact>
    Public Sub Molad_Of_Nisan_5784_In_The_Classic_Table_And_Text()
        Dim G = OpenGate()
        ' One row per month of the Hebrew year containing the date, with Tishrei first. In leap
        ' 5784 the two Adars push Nisan to row 7. The classic form counts hours from 18:00 the
        ' evening before, so 22:57 and 7 chalakim is hour 4, and 57*18+7 = 1033 chalakim, on
        ' Tuesday because that Hebrew day began Monday evening.
        Dim DT = New cContent().Content_Moladot_Classic(Noon(G, 2024, 4, 10), Place(0), 1)
        Assert.Equal(13, DT.Rows.Count) ' leap year
        Dim R = DT.Rows(7)
        Assert.Equal("ניסן", R(1))
        Assert.Equal("שלישי", R(2).ToString.Trim)
        Assert.Equal("4", R(3)) ' hours counted from 18:00
        Assert.Equal("1033", R(4))
        ' A date in autumn 2024 falls in 5785, a plain year, so the table has 12 rows.
        Assert.Equal(12, New cContent().Content_Moladot_Classic(Noon(G, 2024, 10, 10), Place(0), 1).Rows.Count)
        ' Month 8 is Nisan in leap-year numbering, matching the table row above. The last argument
        ' 1 selects Hebrew.
        Assert.Contains("ליל שלישי 22:57  7 חלק", ModHebDate.MoladString(5784, 8, 1))
        ' The Shabbat before the molad announces it.
        Assert.Contains("22:57", JdToZman(Noon(G, 2024, 4, 6), Place(0), "Hebrew/Molad", 1))
        ' The Molad view gives text only on the announcing Shabbat, so the Friday before is empty.
        Assert.Equal("", JdToZman(Noon(G, 2024, 4, 5), Place(0), "Hebrew/Molad", 1))
    End Sub

    <Fact>
    Public Sub Moladot_Table_Gives_Clock_Time_And_The_Astronomical_New_Moon()
        Dim G = OpenGate()
        ' Language 0 is English, and False keeps the Hebrew evening-start day. Hours, minutes and
        ' chalakim are clock time here, and the conjunction column is local: 18:21 UT + 2 = 20:21.
        Dim DT = New cContent().Content_Moladot(Noon(G, 2024, 4, 10), Place(0), 0, False)
        Dim Nisan = DT.Rows(7)
        Assert.Equal("Night", Nisan(2))
        Assert.Equal("Tuesday", Nisan(3).ToString.Trim)
        Assert.Equal({"22", "57", "7"}, {Nisan(4).ToString, Nisan(5).ToString, Nisan(6).ToString})
        Assert.Contains("20:21 08-04-2024", Nisan(7).ToString) ' conjunction 18:21 UT
        ' Sivan's molad is 6 hours after 18:00, which is midnight.
        Assert.Equal("0", DT.Rows(9)(4))
        ' With True the weekday is taken from midnight, as on the civil calendar. Heshvan's 18:33
        ' molad on the eve of Sunday is therefore Saturday.
        Dim ByMidnight = New cContent().Content_Moladot(Noon(G, 2024, 4, 10), Place(0), 0, True)
        Assert.Equal("Friday", ByMidnight.Rows(9)(3).ToString.Trim)
        Assert.Equal("Saturday", ByMidnight.Rows(1)(3).ToString.Trim) ' Heshvan, 18:33 on the eve of Sunday
        ' Molad_0 returns a date and a text. The Molad_0 view shows that text on that date only
        ' and is blank on the next day.
        Dim M0 = ModHebDate.Molad_0(5784, 8, Place(0), 1)
        Assert.Equal({2024, 4, 8}, {CInt(M0.dDate.Year), CInt(M0.dDate.Month), CInt(M0.dDate.Day)})
        Assert.Equal(M0.tText, JdToZman(Noon(G, 2024, 4, 8), Place(0), "Hebrew/Molad_0", 1))
        Assert.Equal("", JdToZman(Noon(G, 2024, 4, 9), Place(0), "Hebrew/Molad_0", 1).Trim)
    End Sub

    <Fact>
    Public Sub Kiddush_Levana_Starts_3_And_7_Days_After_The_Molad_And_Ends_Mid_Month()
        Dim G = OpenGate()
        Dim J = Place(0)
        ' Molad + 7 is Monday 15 April at 22:36 local mean time.
        Dim B7 = ModHebDate.Begin_Kiddush_7(5784, 8, J, 1)
        Assert.Equal(15, CInt(B7.dDate.Day))
        Assert.Equal("מברכין הלבנה בערב החל מ-22:36", B7.tText)
        ' Molad + 3 is Thursday night, after moonset; the next evening is Shabbat, so it moves to
        ' Motzae Shabbat.
        Dim B3 = ModHebDate.Begin_Kiddush_3(5784, 8, J, 1)
        Assert.Equal(13, CInt(B3.dDate.Day))
        Assert.Equal("מברכין הלבנה בערב", B3.tText)
        ' Half a month falls on Tuesday afternoon, so the whole Monday night counts.
        Dim E = ModHebDate.End_Kiddush(5784, 8, J, 1)
        Assert.Equal(22, CInt(E.dDate.Day))
        Assert.Equal("ס״ז קידוש לבנה כל הלילה", E.tText)
        Dim E15 = ModHebDate.End_Kiddush_15(5784, 8, J, 1)
        Assert.Equal(23, CInt(E15.dDate.Day))
        Assert.Equal("22:36 ס״ז קידוש לבנה", E15.tText)
        ' Each Kiddush view repeats the matching ModHebDate text on its date. The Levana Zmanim
        ' view on the 15th shows the seven-day start.
        Assert.Equal(B3.tText, JdToZman(Noon(G, 2024, 4, 13), J, "Hebrew/Begin Kiddush 3", 1))
        Assert.Equal(B7.tText, JdToZman(Noon(G, 2024, 4, 15), J, "Hebrew/Begin Kiddush 7", 1))
        Assert.Equal(E.tText, JdToZman(Noon(G, 2024, 4, 22), J, "Hebrew/End Kiddush", 1))
        Assert.Equal(E15.tText, JdToZman(Noon(G, 2024, 4, 23), J, "Hebrew/End Kiddush 15", 1))
        Assert.Equal(B7.tText, JdToZman(Noon(G, 2024, 4, 15), J, "Hebrew/Levana Zmanim", 1))
        ' One day later the same view is blank, so the text appears on that single date.
        Assert.Equal("", JdToZman(Noon(G, 2024, 4, 16), J, "Hebrew/Begin Kiddush 7", 1).Trim)
    End Sub

    <Fact>
    Public Sub First_Sightings_Of_The_New_Moon()
        Dim G = OpenGate()
        Dim J = Place(0)
        ' One row per month of 5784. Column 1 is the sighting date, 8 is the moon's age in hours,
        ' and 21 is the visibility verdict.
        Dim DT = G.DataNewViews(5784, J, 1)
        Assert.Equal(13, DT.Rows.Count)
        Dim Nisan = DT.Rows(7)
        Assert.Equal("ניסן", Nisan(0).ToString.Trim)
        Assert.Equal("09-04-2024", Nisan(1))
        Assert.InRange(Val(Nisan(8)), 18.0, 26.0) ' age of the moon in hours
        Assert.Equal("YES", Nisan(21))
        Dim C As New cContent
        Assert.Equal(13, C.Content_NewViews(Noon(G, 2024, 4, 10), J, 1, Views_Pass).Rows.Count)
        Assert.Null(C.Content_NewViews(Noon(G, 2024, 4, 10), J, 1, "x"))
        ' Row 0, column 3 holds the same sighting date as Nisan in DataNewViews. Row 2 shares the
        ' first five characters (HH:mm) of Nisan's column 2.
        Dim Best = C.Content_BetterViewData(Noon(G, 2024, 4, 10), J, 1, Views_Pass)
        Assert.Equal(12, Best.Rows.Count)
        Assert.Equal("09-04-2024", Best.Rows(0)(3))
        Assert.Equal(Nisan(2).ToString.Substring(0, 5), Best.Rows(2)(1).ToString.Substring(0, 5))
        Assert.Null(C.Content_BetterViewData(Noon(G, 2024, 4, 10), J, 1, "x"))
    End Sub

    <Fact>
    Public Sub Current_Moon_And_Sun_Data()
        Dim G = OpenGate()
        ' The series against a worked example: 12 April 1992, 0h TD.
        Assert.Equal(133.16266, modKiddush.MoonLongitude(2448724.5), 3)
        Assert.Equal(-3.22913, modKiddush.MoonLatitude(2448724.5), 3)
        Assert.Equal(368409.7, modKiddush.MoonDistance(2448724.5), 0)
        ' The method fills L with a label per row, and Ck chooses which of the 55 rows appear, so
        ' L and Ck must both have 55 slots.
        Dim L(54) As String, Ck(54) As Boolean
        For i = 0 To 54 : Ck(i) = True : Next
        Dim DT = G.CurrentMoonAndSunTable(Noon(G, 2024, 4, 10), Place(0), L, Ck, 1)
        Assert.Equal(55, DT.Rows.Count)
        Assert.Equal("Moon - geocentric longitude", L(8))
        Assert.Equal(43.87, Val(DT.Rows(8)(3)), 1)
        Assert.InRange(Val(DT.Rows(23)(3)), -0.35, -0.33) ' parallax at altitude 70
        ' Local noon at zone 2 is 10:00 UT. From 18:21 UT two days earlier that is 5:39 + 24:00 +
        ' 10:00 = 39h39m, or 39.65 hours.
        Assert.Equal(39.65, Val(DT.Rows(37)(3)), 1) ' hours since the conjunction
        Assert.InRange(Minutes(DT.Rows(47)(3)), Minutes("5:10"), Minutes("5:22")) ' sunrise
        Assert.InRange(Minutes(DT.Rows(48)(3)), Minutes("6:03"), Minutes("6:15")) ' moonrise
        Assert.InRange(Minutes(DT.Rows(51)(3)), Minutes("20:10"), Minutes("20:20")) ' moonset
        ' The horn angle is the one at sunset, whatever the hour asked.
        Dim Horn = Array.IndexOf(L, "Moon - Horn Angle")
        Assert.Equal(G.CurrentMoonAndSunTable(Noon(G, 2024, 4, 14), Place(0), L, Ck, 1).Rows(Horn)(3),
                     G.CurrentMoonAndSunTable(G.DateToJulDay(#4/14/2024 3:00:00 PM#, 2), Place(0), L, Ck, 1).Rows(Horn)(3))
        ' Unchecking one item drops exactly one row: 55 becomes 54.
        Ck(8) = False
        Assert.Equal(54, G.CurrentMoonAndSunTable(Noon(G, 2024, 4, 10), Place(0), L, Ck, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub Tekufot_Real_Shemuel_And_Rav_Ada()
        Dim G = OpenGate()
        Dim J = Place(0)
        Dim C As New cContent
        ' Rows run from Tishrei, so row 2 is tekufat Nisan. The Replace accepts a solstice near
        ' midnight landing on either 20 or 21 June.
        Dim Real = C.Content_RealTkufut(5784, J, 1)
        Assert.Equal("ניסן", Real.Rows(2)(0))
        Assert.Equal("20-MAR-2024", Real.Rows(2)(3))
        Assert.Equal("21-JUN-2024", Real.Rows(3)(3).ToString.Replace("20-JUN", "21-JUN")) ' near midnight
        Assert.Contains("תקופת ניסן אמיתית", JdToZman(Noon(G, 2024, 3, 20), J, "Astronomy/Real Tkufa", 1))
        Assert.Equal("", JdToZman(Noon(G, 2024, 3, 19), J, "Astronomy/Real Tkufa", 1))
        ' Shemuel's tekufat Nisan 5784: Sunday 7 April 2024 at noon, 18 hours into the Hebrew day.
        Dim Sh = C.Content_Shemuel_Tkufut(5784, J, 1)
        Assert.Equal({"ראשון", "כ״ח באדר ב׳ תשפ״ד", "18 שעות 0000 חלקים"}, {Sh.Rows(2)(1).ToString.Trim, Sh.Rows(2)(2).ToString, Sh.Rows(2)(3).ToString})
        ' A Shemuel half-year is 182 days 15 hours. Going back from Nisan's 18 hours gives 18 - 15
        ' = 3 hours into Tishrei's day.
        Assert.Equal("03 שעות 0000 חלקים", Sh.Rows(0)(3)) ' Tishrei, half a year earlier
        Dim Ada = C.Content_RavAda_Tkufut(5784, J, 1)
        Assert.Equal(4, Ada.Rows.Count)
        Assert.Contains("רגעים", Ada.Rows(2)(3).ToString)
        ' Moon rise, set and transit on 2 Nisan.
        Assert.StartsWith("ב׳ ", JdToZman(Noon(G, 2024, 4, 10), J, "Astronomy/Moon Rising", 1))
        Assert.StartsWith("ב׳ ", JdToZman(Noon(G, 2024, 4, 10), J, "Astronomy/Moon Setting", 1))
        Assert.StartsWith("ב׳ 13:", JdToZman(Noon(G, 2024, 4, 10), J, "Astronomy/Moon Transit", 1))
    End Sub

    <Fact>
    Public Sub Astronomy_And_Year_Data()
        Dim G = OpenGate()
        Dim C As New cContent
        Dim A = C.Content_Astronomy(Noon(G, 2024, 4, 10), Place(0))
        Assert.Equal(14, A.Rows.Count)
        Assert.Equal("2460410.91667", A.Rows(4)(2).ToString.Trim)
        Assert.Equal(21.03, Val(A.Rows(8)(2)), 1) ' sun longitude
        Assert.InRange(Val(A.Rows(13)(2)), 65.0, 67.0) ' sun altitude at noon
        Dim Y = C.Content_YearData(Noon(G, 2024, 4, 10), Place(0))
        Assert.Contains("מעוברת", Y.Rows(0)(0).ToString)
        Assert.Contains("383", Y.Rows(4)(0).ToString)
        Assert.Contains("זחג", Y.Rows(3)(0).ToString)
        Assert.Contains("55", Y.Rows(7)(0).ToString)
        Dim Y85 = C.Content_YearData(Noon(G, 2024, 11, 10), Place(0))
        Assert.DoesNotContain("מעוברת", Y85.Rows(0)(0).ToString)
        Assert.Contains("355", Y85.Rows(4)(0).ToString)
    End Sub

    <Fact>
    Public Sub Daily_Times_With_24h_Copy_And_Day_Name()
        Dim G = OpenGate()
        ' ZmanimTable returns a table the test may edit. Row 11 is changed to a 12-hour view with
        ' a two-part comma-separated name.
        Dim Z = G.ZmanimTable(Gate.M_Ashkenazi)
        Z.Rows(11)("ViewOption") = "Time/12h Closest minute"
        Z.Rows(11)("ZmanName") = "שקיעה, שקיעה בערב שבת"
        Dim C As New cContent
        Dim DT = C.Content_DailyTimes(Noon(G, 2024, 4, 10), Place(0), Z, 1, G.GetDtLocations(), Key_Daily, True, True)
        Dim R = DT.Select("ID = '11'")(0)
        ' On Wednesday the first name gets the weekday appended. On Friday, below, only "שקיעה" is
        ' shown.
        Assert.Equal("שקיעה יום ד׳", R(0))
        ' Add24H is the 24-hour copy of the 12-hour cell, so an afternoon time differs from it by
        ' exactly 720 minutes.
        Assert.Equal(Minutes(R("Add24H")) - 12 * 60, Minutes(R(1)))
        Dim Fri = C.Content_DailyTimes(Noon(G, 2024, 4, 12), Place(0), Z, 1, G.GetDtLocations(), Key_Daily, True, True)
        Assert.Equal("שקיעה", Fri.Select("ID = '11'")(0)(0))
        ' Given the number 1 as key, and with the trailing flags omitted, the method yields
        ' Nothing.
        Assert.Null(C.Content_DailyTimes(Noon(G, 2024, 4, 10), Place(0), Z, 1, G.GetDtLocations(), 1))
    End Sub

    <Fact>
    Public Sub Weekly_Tables_Follow_Summer_Time_And_Week_Ranges()
        Dim G = OpenGate()
        Dim Z = G.ZmanimTable(Gate.M_Ashkenazi)
        Dim Loc = G.GetDtLocations()
        Dim C As New cContent
        ' conSelClock is instance state that later calls on C read. It is restored in Finally so
        ' the later assertions run with the original clock setting.
        Dim Saved = C.conSelClock
        Try
            ' Israel moved to summer time on Friday 29 March 2024.
            C.conSelClock = 2
            Dim DT = C.Content_Weekly(Noon(G, 2024, 3, 27), Place(0), 1, Z, Loc, Key_Week)
            Assert.Equal(7, DT.Rows.Count)
            ' Rows 4 and 5 are the days across the clock change, so sunrise jumps by about an
            ' hour.
            Assert.InRange(Minutes(DT.Rows(5)(3)) - Minutes(DT.Rows(4)(3)), 55, 65) ' sunrise
            ' A sunset capped at 17:00 stays 17:00 on the clock on each day of the week.
            Dim Capped = G.ZmanimTable(Gate.M_Ashkenazi)
            Capped.Rows(11)("BaseTime_Properties") = "Sunset/0/-0.833/Unchecked/True/61200"
            For Each T In {C.Content_Weekly(Noon(G, 2024, 3, 27), Place(0), 1, Capped, Loc, Key_Week),
                           C.Content_SomeDays(Noon(G, 2024, 3, 27), Place(0), 1, Capped, Loc, &H2000000000000, 7)}
                ' The capped column is found by its "17:00" in the first row, not by index. Every
                ' row, in both the weekly table and the seven-day SomeDays table, must keep it.
                Dim Col = Enumerable.Range(1, T.Columns.Count - 1).First(Function(I) T.Rows(0)(I).ToString = "17:00")
                Assert.All(T.Rows.Cast(Of DataRow), Sub(R) Assert.Equal("17:00", R(Col)))
            Next
        Finally
            C.conSelClock = Saved
        End Try
        ' A row from 1 to 7 shows the week's range; one kept for Shabbat shows on that day only.
        Z.Rows(2)("From_1_to_7") = True
        ' With Today_Is set to Shabbat, only the Shabbat row (6) gets the range and Sunday's cell
        ' is empty.
        Z.Rows(7)("From_1_to_7") = True : Z.Rows(7)("Today_Is") = SpDay_Shabbath
        Dim W = C.Content_Weekly(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Week)
        Assert.Matches("^5:20-5:1[0-9]$", W.Rows(0)(3).ToString)
        Assert.Equal("", W.Rows(0)(8))
        Assert.Matches("^11:4[0-9]-11:", W.Rows(6)(8).ToString)
        ' Privolia transposes the week: days become named columns, so Wednesday's column 4 holds
        ' the value in row 3 of the weekly table.
        Dim P = C.Content_Weekly_Privolia(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Week)
        Assert.Equal(8, P.Columns.Count)
        Assert.Equal("רביעי ב׳ ניסן", P.Columns(4).ColumnName)
        Assert.Equal(W.Rows(3)(1), P.Rows(0)(4))
        Assert.Null(C.Content_Weekly(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Month))
        Assert.Null(C.Content_Weekly_Privolia(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Month))
    End Sub

    <Fact>
    Public Sub Month_Tables_Have_A_Row_Per_Day()
        Dim G = OpenGate()
        Dim Z = G.ZmanimTable(Gate.M_Ashkenazi)
        Dim Loc = G.GetDtLocations()
        Dim C As New cContent
        Dim Nisan = C.Content_HebrewMonth(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Month)
        Assert.Equal(30, Nisan.Rows.Count)
        Assert.Equal("ניסן ה׳תשפ״ד ירושלים שעון חורף", Nisan.TableName)
        ' Between 1 and 2 Nisan sunrise moves one minute earlier.
        Assert.Equal(Minutes(Nisan.Rows(0)(3)) - 1, Minutes(Nisan.Rows(1)(3))) ' sunrise gets earlier
        Assert.Equal(29, C.Content_HebrewMonth(Noon(G, 2024, 5, 10), Place(0), 1, Z, Loc, Key_Month).Rows.Count) ' Iyar
        ' February 2024 is in a Gregorian leap year, so 29 rows.
        Assert.Equal(29, C.Content_GregorianMonth(Noon(G, 2024, 2, 10), Place(0), 1, Z, Loc, Key_Civil).Rows.Count)
        Dim Apr = C.Content_GregorianMonth(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Civil)
        Assert.Equal(30, Apr.Rows.Count)
        ' 2 Nisan is 10 April, so Nisan row 1 and April row 9 are the same day.
        Assert.Equal(Nisan.Rows(1)(3), Apr.Rows(9)(3))
        ' With True only Shabbat rows are kept, and a 14-day span starting on a Wednesday contains
        ' two.
        Dim Days = C.Content_SomeDays(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, &H2000000000000, 14, True)
        Assert.Equal(2, Days.Rows.Count) ' two Shabbatot in 14 days
        Assert.Null(C.Content_HebrewMonth(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Week))
        Assert.Null(C.Content_GregorianMonth(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Week))
        Assert.Null(C.Content_SomeDays(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Week, 14))
    End Sub

    <Fact>
    Public Sub Year_Tables()
        Dim G = OpenGate()
        Dim Z = G.ZmanimTable(Gate.M_Ashkenazi)
        Dim Loc = G.GetDtLocations()
        Dim C As New cContent
        Assert.Equal(383 + 61, C.Content_HebrewYear(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Year).Rows.Count)
        Dim Greg = C.Content_GregorianYear(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Week)
        Assert.Equal(366, Greg.Rows.Count)
        ' Zero-based row 59 follows 31 January days and 28 February days, so it is the 29th.
        Assert.Equal("29/Feb", Greg.Rows(59)(0))
        Dim Fr = C.Content_HebrewYear_French(Noon(G, 2024, 4, 10), Place(0), Z, Loc, Key_Year)
        Assert.Equal("shabbat/1 Tichri/16 septembre", Fr.Columns(0).ColumnName)
        ' 11 place rows for each of 383 days, plus a header row for each day after the first:
        ' 383*11 + 382 = 383*12 - 1.
        Assert.Equal(383 * 12 - 1, Fr.Rows.Count) ' 11 places a day and a header row for each later day
        Assert.Null(C.Content_HebrewYear(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Week))
        Assert.Null(C.Content_GregorianYear(Noon(G, 2024, 4, 10), Place(0), 1, Z, Loc, Key_Year))
        Assert.Null(C.Content_HebrewYear_French(Noon(G, 2024, 4, 10), Place(0), Z, Loc, Key_Week))
    End Sub

    <Fact>
    Public Sub Tables_Of_Many_Places()
        Dim G = OpenGate()
        Dim Z = G.ZmanimTable(Gate.M_Ashkenazi)
        Dim Loc = G.GetDtLocations()
        Dim C As New cContent
        Dim P0 = C.Content_Daily_Privolia(Noon(G, 2024, 4, 10), Z, Loc, Key_Month, 0)
        ' The last argument picks a set of places: set 0 has 34 rows, while set 3 has 11 and
        ' French column headings.
        Assert.Equal(34, P0.Rows.Count)
        Assert.Equal("St. Louis", P0.Rows(28)(0))
        Dim P3 = C.Content_Daily_Privolia(Noon(G, 2024, 4, 10), Z, Loc, Key_Month, 3)
        Assert.Equal(11, P3.Rows.Count)
        Assert.Equal("mercredi/2 Nissan/10 avril", P3.Columns(0).ColumnName)
        Assert.Equal("Gateshead", P3.Rows(9)(0))
        Dim Ch = C.Content_Daily_Chabad(Noon(G, 2024, 4, 10), Z, Loc, Key_Month)
        ' One row per location whose Chabad column is "*".
        Assert.Equal(Loc.Select("Chabad = '*'").Length, Ch.Rows.Count)
        Assert.Equal("ירושלים (ח)", Ch.Rows(1)(0))
        Assert.Equal(P3.Rows(0)(3), Ch.Rows(1)(3))
        Dim YCh = C.Content_Yearly_Chabad(Noon(G, 2024, 4, 10), Z, Loc, Key_Month)
        Assert.Equal("א׳ דר״ה בשבת", YCh.Rows(0)(0))
        ' 56 blocks, each holding one row per Chabad place plus two more.
        Assert.Equal(56 * (Ch.Rows.Count + 2), YCh.Rows.Count)
        Assert.Null(C.Content_Daily_Privolia(Noon(G, 2024, 4, 10), Z, Loc, Key_Week, 0))
        Assert.Null(C.Content_Daily_Chabad(Noon(G, 2024, 4, 10), Z, Loc, Key_Week))
        Assert.Null(C.Content_Yearly_Chabad(Noon(G, 2024, 4, 10), Z, Loc, Key_Week))
    End Sub

    <Fact>
    Public Sub Shabbat_And_Festival_Tables()
        Dim G = OpenGate()
        Dim Z = G.ZmanimTable(Gate.M_Ashkenazi)
        Dim C As New cContent
        Dim SC = C.Content_Shabatot_Chagim(Noon(G, 2024, 4, 10), Place(0), 1, Z, G.GetDtLocations(), Key_Civil, True)
        Assert.Equal("ראש השנה", SC.Rows(0)(0))
        Assert.Equal("האזינו", SC.Rows(2)(0))
        Assert.True(SC.Select("[פרשה] = 'חג הפסח'").Length = 1)
        Assert.Null(C.Content_Shabatot_Chagim(Noon(G, 2024, 4, 10), Place(0), 1, Z, G.GetDtLocations(), Key_Week, True))
        ' Candles in Jerusalem: 40 minutes before the Friday sunset, counting the city's height.
        Dim T4 = C.Content_Shabatot_Chagim_CandlesLight_4_Cities(Noon(G, 2024, 4, 10), Key_Civil, 1)
        ' Square brackets let a column name containing Hebrew and a backslash be used in a Select
        ' filter.
        Dim R = T4.Select("[שבת\חג] = 'ראש השנה בשבת'")(0)
        Dim J = Place(0)
        ' The expected candle time is rebuilt independently: sunset on that Friday minus 40/60/24
        ' of a day, which is 40 minutes, shown as 24-hour time.
        Dim Sunset = ModCalculateZmanim.Convert_String_To_BaseTime("Sunset/0/-0.833/Checked/False/0")
        Dim Friday = Noon(G, 2023, 9, 15)
        Assert.Equal(JdToZman(ModCalculateZmanim.CalcBaseTime(Friday, Sunset, J) - 40 / 60 / 24, J, "Time/24h Closest minute"), R(6))
        Assert.Equal("---", R(7))
        Assert.Equal("16", R(4))
    End Sub

    <Fact>
    Public Sub Moon_Rise_Set_And_Transit_Are_The_Day_Asked_After_Mid_Month()
        Dim G = OpenGate()
        Dim J = Place(0)
        ' Returns rise, set and transit for one noon, each prefixed with the Hebrew day of the
        ' month.
        Dim Events = Function(Y As Integer, M As Integer, D As Integer) {"Rising", "Setting", "Transit"}.Select(Function(E) JdToZman(Noon(G, Y, M, D), J, "Astronomy/Moon " & E, 1)).ToArray
        Assert.Equal({"כ״ט 5:01", "כ״ט 17:52", "כ״ט 11:22"}, Events(2024, 4, 8))
        Assert.Equal({"כ״ד 0:13", "כ״ד 14:02", "כ״ד 7:12"}, Events(2024, 10, 26))
        ' A sighting on the 30th still takes that evening's moonset.
        Dim Iyar = G.DataNewViews(5784, Place(20), 1).Rows(8)
        Assert.Equal({"08-05-2024", "19:30:27"}, {Iyar(1).ToString, Iyar(2).ToString})
    End Sub

    <Fact>
    Public Sub Moon_Rise_Set_And_Transit_Are_Each_The_One_On_The_Date_Asked()
        Dim G = OpenGate()
        Dim J = Place(0)
        Dim Ev = Function(E As String, Y As Integer, M As Integer, D As Integer) JdToZman(Noon(G, Y, M, D), J, "Astronomy/Moon " & E, 1)
        ' Each event is the one falling on the date asked, not the nearest one on either side.
        Assert.Equal("ט״ו 18:32", Ev("Rising", 2025, 1, 15)) ' not the evening before's
        Assert.Equal("י׳ 3:12", Ev("Setting", 2025, 1, 10)) ' not the next morning's
        Assert.Equal("ט״ו 0:12", Ev("Transit", 2025, 2, 13))
        ' A date with no rise or transit gives the next one.
        Assert.Equal("כ״ב 0:11", Ev("Rising", 2025, 1, 21))
        Assert.Equal("ט״ז 0:28", Ev("Transit", 2025, 5, 13))
        ' The current table shows that date's set, and its lag still runs from sunset to the set after the transit.
        Dim L(54) As String, Ck(54) As Boolean
        For i = 0 To 54 : Ck(i) = True : Next
        Dim DT = G.CurrentMoonAndSunTable(Noon(G, 2025, 1, 10), J, L, Ck, 1)
        Assert.Equal({"3:11:50", "688.0 minutes"}, {DT.Rows(51)(3).ToString, DT.Rows(44)(3).ToString})
    End Sub

    <Fact>
    Public Sub Mukdam_Gives_The_Earlier_Time_Of_Day_Of_The_Week()
        Dim G = OpenGate()
        Dim Z = G.ZmanimTable(Gate.M_Ashkenazi)
        ' Mukdam takes the earliest value of the zman over the week of the date. For sunrise that
        ' is the week's last day, matching the lower end of the range tested above.
        Dim Sunrise = New cContent().From_1_to_7_Fun(Noon(G, 2024, 4, 10), 2, Place(0), "Mukdam", Z, G.GetDtLocations(), 1, True, "")
        Assert.Equal("5:13", Sunrise)
    End Sub

    <Fact>
    Public Sub English_Molad_In_The_Evening_Names_The_Civil_Weekday()
        OpenGate()
        ' In English the day is civil, so 22:57 on Monday evening is Monday. Hebrew calls the same
        ' molad the night of Tuesday.
        Assert.StartsWith("המולד Monday", ModHebDate.MoladString(5784, 8, cLanguage.English))
        Assert.Contains("will be on Monday 22:57", ModHebDate.MoladString(5784, 8, cLanguage.English, True))
        Assert.Contains("ליל שלישי 22:57", ModHebDate.MoladString(5784, 8, cLanguage.Hebrew))
    End Sub
End Class
