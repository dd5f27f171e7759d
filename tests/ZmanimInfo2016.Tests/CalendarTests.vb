''' <summary>
''' Calendar texts, day kinds, the view formatter and helpers. 1 Tishrei 5785 is 3 October 2024.
''' </summary>
Public Class CalendarTests
    ''' <summary>
    ''' H builds a Hebrew_Date with Hours fixed at 12, so every Hebrew date in these tests names
    ''' midday; the other fields keep their default values.
    ''' </summary>
    Private Shared Function H(Y As Short, M As Short, D As Short) As Hebrew_Date
        Return New Hebrew_Date With {.Year = Y, .Month = M, .Day = D, .Hours = 12}
    End Function

    ''' <summary>
    ''' Ymd joins year, month and day with hyphens and no zero padding, so 1 Tishrei 5785 reads
    ''' "5785-1-1". One assertion then checks all three parts at once.
    ''' </summary>
    Private Shared Function Ymd(D As Hebrew_Date) As String
        Return D.Year & "-" & D.Month & "-" & D.Day
    End Function

    ''' <summary>
    ''' Hrs defaults to 12. Callers pass another hour only where the time of day decides the result,
    ''' as in Day_Properties_And_Filter.
    ''' </summary>
    Private Shared Function Civil(Y As Short, M As Short, D As Short, Optional Hrs As Double = 12) As Civil_Date
        Return New Civil_Date With {.Year = Y, .Month = M, .Day = D, .Hours = Hrs}
    End Function

    ''' <summary>
    ''' Zman turns a local Date into a JD with the place's zone plus summer offset and hands it to
    ''' JdToZman. JdToZman adds the same offset back, so the view shows the entered local time. The
    ''' defaults are English, Ashkenaz, no details and the "Closest" rounding rule.
    ''' </summary>
    Private Shared Function Zman(D As Date, TP As PlaceProperties, View As String, Optional Lang As Byte = cLanguage.English, Optional Nusach As String = "אשכנז", Optional Details As String = "", Optional Rule As String = "Closest") As String
        Return JdToZman(DateToJD(D, TP.nTimeZone + TP.nSummer), TP, View, Lang, Nusach, Details, Rule)
    End Function

    <Fact>
    Public Sub HebrewDate_Object()
        OpenGate()
        Dim C As New cHebrewDate("")
        ' Unlock is called after the cHebrewDate is created and before any property is set;
        ' Day_Description uses the same order.
        Unlock()
        ' A valid date is set first so the rejected assignments below have a date to keep.
        C.HebDate = H(5785, 1, 1)
        ' An invalid day, month (13 in a common year) or year is rejected and the date kept.
        C.HebDate = H(5785, 1, 31) : C.HebDate = H(5785, 13, 1) : C.HebDate = H(0, 1, 1)
        Assert.Equal("5785-1-1", Ymd(C.HebDate))
        ' The Hebrew form uses geresh and gershayim. The English form spells the month "Tichri",
        ' unlike DateToHebDateStr's "Tishre".
        Assert.Equal("א׳ תשרי תשפ״ה", C.DateString(cLanguage.Hebrew))
        Assert.Equal("1-Tichri-5785", C.DateString(cLanguage.English))
        Assert.Equal("השא", C.YearSimanStr)
        Assert.Equal("חג", C.Chag(False))
        ' Place(0) is the place every test here names Jer.
        Assert.Equal(SpDayStr_Chag, C.GetDayTypeString(False, Place(0)))
        ' CivilDate(2) reads the date at offset 2 and returns 3 October at 12:00, the Hours set by
        ' H. JD(2) matches DateToJD for the same instant to six places.
        Assert.Equal(#10/3/2024 12:00#, C.CivilDate(2))
        Assert.Equal(DateToJD(#10/3/2024 12:00#, 2), C.JD(2), 6)
        ' The setter converts back: 12 November 2024 is 11 of month 2 (Cheshvan) in 5785.
        C.CivilDate(2) = #11/12/2024 10:00#
        Assert.Equal("5785-2-11", Ymd(C.HebDate))
    End Sub

    <Fact>
    Public Sub Gate_Converts_Dates()
        Dim G = OpenGate()
        ' JD 2451545.0 is noon on 1 January 2000 at offset 0. The conversion is checked in both
        ' directions.
        Assert.Equal(2451545.0, G.DateToJulDay(#1/1/2000 12:00#, 0), 6)
        Assert.Equal(#1/1/2000 12:00#, G.JulDayToDate(2451545.0, 0))
        Assert.Equal("5785-1-1", Ymd(G.DateToHebDate(#10/3/2024#, 2)))
        ' A Thursday gives 5, so Sunday counts as 1.
        Assert.Equal(5, G.DateToHebrew_Date(#10/3/2024#, 2).DayOfWeek)
        Assert.StartsWith("<Table Name:>Day_Description", G.GetDayNamesString())
        Assert.Equal("8", G.VersionMajor())
    End Sub

    <Fact>
    Public Sub Date_Strings_Titles_And_Month_Names()
        OpenGate()
        ' The second argument picks the style: 1 is Hebrew with the thousands prefix, 0 is
        ' English, and 3 is the short hyphen form, with the year dropped by the False argument.
        Assert.Equal("א׳ תשרי ה׳תשפ״ה", DateToHebDateStr(#10/3/2024#, 1))
        Assert.Equal("1 Tishre 5785", DateToHebDateStr(#10/3/2024#, 0))
        Assert.Equal("1-Tichri", DateToHebDateStr(#10/3/2024#, 3, False))
        ' The range runs from Elul 5784, month 13 in a leap year, to Tishrei 5785, so both years
        ' are joined in one title.
        Assert.Equal("אלול - תשרי תשפ״ד-פ״ה", HebrewMonthTitle(H(5784, 13, 1), H(5785, 1, 1), True))
        ' Tishrei 5785 runs from 3 October into November, so its civil title names both months.
        Assert.Equal("אוקטובר-נובמבר 2024", CivilMonthTitleOfHebCalendar(H(5785, 1, 1), "Hebrew", cLanguage.Hebrew, True))
        ' A leap year has two Adars, so Nisan moves to 8.
        Assert.Equal("אדר|ניסן", HebMonthNameHeb(5785, 6) & "|" & HebMonthNameHeb(5785, 7))
        ' In leap year 5784, months 6 and 7 are the two Adars and Nisan is 8.
        Assert.Equal("אדר א׳|אדר ב׳|ניסן", HebMonthNameHeb(5784, 6) & "|" & HebMonthNameHeb(5784, 7) & "|" & HebMonthNameHeb(5784, 8))
        ' In English, month 7 of a leap year is "Adar B" and month 13 is Elul.
        Assert.Equal("Adar B|Elul", HebMonthNameEng(5784, 7) & "|" & HebMonthNameEng(5784, 13))
    End Sub

    <Fact>
    Public Sub Year_Facts()
        OpenGate()
        Assert.True(IsLeap(5784)) : Assert.False(IsLeap(5785))
        ' 5785 is a common year of 355 days; 5784 is a leap year of 383 days.
        Assert.Equal(355, YearDaysCount(5785)) : Assert.Equal(383, YearDaysCount(5784))
        Assert.Equal("השא", YearSimanString(5785)) : Assert.Equal("זחג", YearSimanString(5784))
        Assert.Equal(30, HebMonthDaysCount(5785, 3))
        ' 1 Cheshvan is day 31 because Tishrei always has 30 days.
        Assert.Equal(31, DayOfHebYear(H(5785, 2, 1), 2))
        ' Rosh Hashana 5785 is a Thursday: Shabbat ends week 1 and Sunday the 4th starts week 2.
        Assert.Equal(1, WeekNumberHeb(H(5785, 1, 3))) : Assert.Equal(2, WeekNumberHeb(H(5785, 1, 4)))
    End Sub

    <Fact>
    Public Sub Festivals_And_Sabbaths()
        OpenGate()
        ' Chool keeps a second festival day; a leap year's Sivan is 10.
        Assert.Equal("חוה^מ", Chag(5785, 1, 16, False)) : Assert.Equal("חג", Chag(5785, 1, 16, True))
        ' Hag takes the same arguments as Chag. With the flag False, 7 Sivan (month 10 in 5784) is
        ' an ordinary day.
        Assert.Equal("חג", ModChangesFunctions.Hag(5784, 10, 6, False)) : Assert.Equal("חול", ModChangesFunctions.Hag(5784, 10, 7, False))
        Dim Jer = Place(0)
        ' 24 Tishrei 5785 is Saturday 26 October 2024.
        Assert.Equal("שבת", Chag_Shabat(H(5785, 1, 24), Jer))
        Dim Friday = #10/25/2024 10:00#
        ' The date-only check gives the combined constant for a Friday. The time-aware check
        ' separates 10:00 (chol) from 18:00 (Shabbat).
        Assert.Equal(Ch_Chol_Chag_Shabat, Chag_Shabat_By_CivilDate(DateToJD(Friday, 2), Jer))
        Assert.Equal("חול", Chag_Shabat_By_CivilDate_Time_TP(DateToJD(Friday, 2), Jer))
        Assert.Equal("שבת", Chag_Shabat_By_CivilDate_Time_TP(DateToJD(Friday.AddHours(8), 2), Jer))
        ' 16 Nisan 5784 is month 8 of a leap year. True asks for second-day naming.
        Assert.Equal("ב׳ דפסח", HagNameByDate(H(5784, 8, 16), True))
        ' 9 Av 5782 (a leap year) was a Shabbat, so the fast is named on Sunday the 10th.
        Assert.Equal("אין", HagNameByDate(H(5782, 12, 9), False))
        Assert.Equal("צום תשעה באב", HagNameByDate(H(5782, 12, 10), False))
    End Sub

    <Fact>
    Public Sub Day_Description()
        OpenGate()
        ' S serialises the chosen description options, and each HebDayDescription call below
        ' receives it.
        Dim S = DayNameProToString(New CSS.DayNamePro With {.Hilulot = True, .Zioni = True, .ShabatMevarchin = True})
        ' The second argument is the weekday with Sunday as 1. 12 November 2024 was a Tuesday, so
        ' it is 3.
        Assert.Contains("יום פטירת רחל אמנו", HebDayDescription(H(5785, 2, 11), 3, False, "אשכנז", S))
        ' 3 Tishrei 5785 is a Shabbat, so the fast of Gedalia moves to Sunday.
        Assert.Equal("צום גדליה נדחה", HebDayDescription(H(5785, 1, 4), 1, False, "אשכנז", S))
        ' 16 Tishrei fell on a Friday (6). True selects the second-festival-day name.
        Assert.Equal("ב׳ דסוכות", HebDayDescription(H(5785, 1, 16), 6, True, "אשכנז", S))
        ' 1 Tevet 5785 (month 4) is a Wednesday. The Chanukah day and Rosh Chodesh are joined in
        ' one string.
        Assert.Equal("ז׳ דחנוכה ראש חודש", HebDayDescription(H(5785, 4, 1), 4, False, "אשכנז", S))
        ' 24 Tishrei 5785 is the Shabbat before Rosh Chodesh Cheshvan.
        Assert.Equal("מברכין החודש", HebDayDescription(H(5785, 1, 24), 7, False, "אשכנז", S))
        Dim C As New cHebrewDate("")
        Unlock()
        ' Zioni adds the Israeli days: 27 Nisan 5785 was a Friday, so Yom Hashoah fell on
        ' Thursday the 26th.
        C.HebDate = H(5785, 7, 26)
        Assert.Equal("יום הזכרון לשואה ולגבורה", C.Description(2, False, True))
        ' The third argument turns the Zioni days on or off; with it False the same date has no
        ' description.
        Assert.Equal("", C.Description(2, False, False))
        C.HebDate = H(5785, 7, 27)
        Assert.Equal("", C.Description(2, False, True))
        ' The first row in sort order translates too; unknown text is kept.
        Dim First = dvDescriptionDictionary(0)
        Assert.Equal(First("English").ToString.Trim, Translate_Day_Description(First("Source").ToString, cLanguage.English))
        ' Surrounding spaces are trimmed from text the dictionary lacks.
        Assert.Equal("Fast", Translate_Day_Description(" Fast ", cLanguage.English))
    End Sub

    <Fact>
    Public Sub Eruv_Mevarchin_Hilulot_Otiyot()
        OpenGate()
        ' Erev Rosh Hashana 5785 was a Wednesday, with Yom Tov running into Shabbat.
        Assert.Equal("עירוב תבשילין", EruvTavshilin(H(5784, 13, 29), 4, False, ""))
        ' A non-empty existing text is kept in front, joined with ", ".
        Assert.Equal("x, עירוב תבשילין", EruvTavshilin(H(5785, 7, 20), 5, False, "x"))
        ' 24 Elul 5784 is the Shabbat before Tishrei, and that Shabbat gives an empty string.
        Assert.Equal("", Mevarchin(H(5784, 13, 24), 7, ""))
        Assert.Equal("יום פטירת רחל אמנו", Hilulot(H(5785, 2, 11), 3, ""))
        ' 7 Adar in 5784 falls in month 7, the second Adar.
        Assert.Equal("הילולת משה רבינו זיע״א", Hilulot(H(5784, 7, 7), 6, ""))
        Assert.Equal("אלד", OtiyotHayom(H(5785, 1, 1), 3))
        ' OtiyotHayomGim gives a digit string for the same day that OtiyotHayom gives letters for.
        Assert.Equal("35", OtiyotHayomGim(H(5785, 1, 1), 3))
        ' A leap year's Nisan (8) has month 7's letter.
        Assert.Equal(OtiyotHayom(H(5785, 7, 1), 1), OtiyotHayom(H(5784, 8, 1), 1))
    End Sub

    <Fact>
    Public Sub Prayer_Inserts()
        OpenGate()
        Dim Jer = Place(0)
        ' 15 Nisan 5784 is month 8 of a leap year. For Ashkenaz it returns the dew insertion said
        ' in Musaf.
        Assert.Equal("מוריד הטל במוסף", משיב_הרוח(5784, 8, 15, "אשכנז", False))
        Assert.Equal("משיב הרוח", Zman(#12/1/2024 10:00#, Jer, "Hebrew/Mashiv Haruach"))
        ' Israel asks for rain from 7 Cheshvan, abroad only in December.
        Dim Ch7 = #11/8/2024 10:00#
        ' 8 November 2024 is 7 Cheshvan, the first day Israel asks for rain.
        Assert.Equal("ותן טל ומטר", Zman(Ch7, Jer, "Hebrew/Barech Alenu"))
        Assert.Equal("ברך עלינו", Zman(Ch7, Jer, "Hebrew/Barech Alenu", Nusach:="ספרדי"))
        ' 20 Nisan 5784, in a leap year, is past the rain season.
        Assert.Equal("ותן ברכה", Zman(#4/28/2024 10:00#, Jer, "Hebrew/Barech Alenu"))
        ' 11 Tishrei, 24 Kislev (Mincha), Shabbat Rosh Chodesh, an ordinary day.
        Assert.Equal("א״א תחנון", Zman(#10/13/2024 10:00#, Jer, "Hebrew/Tachanun"))
        ' 25 December 2024 is 24 Kislev, and only the Mincha view omits Tachanun on it.
        Assert.Equal("א״א תחנון במנחה", Zman(#12/25/2024 10:00#, Jer, "Hebrew/Tachanun Mincha"))
        ' 2 November 2024 is Shabbat Rosh Chodesh Cheshvan.
        Assert.Equal("ל״א צדקתך", Zman(#11/2/2024 10:00#, Jer, "Hebrew/Tachanun"))
        ' 13 November 2024 is an ordinary weekday, so the Tachanun view is empty.
        Assert.Equal("", Zman(#11/13/2024 10:00#, Jer, "Hebrew/Tachanun"))
    End Sub

    <Fact>
    Public Sub Formatter_Time_Rounding_Rules()
        OpenGate()
        ' Zman converts and JdToZman converts back with the same offset, so the clock times typed
        ' below come back as entered.
        Dim U = Place(0) : U.nTimeZone = 0
        ' The four instants differ only in seconds (40, 20, 2, 55), placing each on one side of a
        ' rounding threshold.
        Dim T40 = #10/3/2024 14:05:40#, T20 = #10/3/2024 14:05:20#, T02 = #10/3/2024 14:05:02#, T55 = #10/3/2024 14:05:55#
        Assert.Equal("14:05:40|2:05:40 PM", Zman(T40, U, "Time/24h with seconds") & "|" & Zman(T40, U, "Time/12h ampm with seconds"))
        ' Closest rounds up past 30 seconds, Next past 2 seconds, Previous never.
        Assert.Equal("2:05", Zman(T55, U, "Time/12h Previous mintue"))
        Assert.Equal("2:06|14:05", Zman(T40, U, "Time/12h Closest minute") & "|" & Zman(T20, U, "Time/24h Closest minute"))
        ' Under Next, 2 seconds is not past the threshold, so 14:05:02 stays 14:05, while 20
        ' seconds moves to 2:06.
        Assert.Equal("14:05|2:06 PM", Zman(T02, U, "Time/24h Next minute") & "|" & Zman(T20, U, "Time/12h ampm Next minute"))
        ' The sign shows where the true time lies: "-" after a minute rounded up, "+" after one
        ' rounded down.
        Assert.Equal("14:06-|2:05+", Zman(T40, U, "Time/24h Closest minute Plus Sign") & "|" & Zman(T20, U, "Time/12h Closest minute Plus Sign"))
        ' Quarter minutes by the round rule.
        Assert.Equal("14:05¾|14:06", Zman(T40, U, "Time/24h ¼ ½ ¾") & "|" & Zman(T55, U, "Time/24h ¼ ½ ¾"))
        ' With "Previos", 40 seconds drops to ½ (30 seconds). With "Next", 2 seconds rises to ¼.
        Assert.Equal("2:05½|14:05¼", Zman(T40, U, "Time/12h ¼ ½ ¾", Rule:="Previos") & "|" & Zman(T02, U, "Time/24h ¼ ½ ¾", Rule:="Next"))
        ' This view writes quarters as seconds: 40 becomes 45, and 55 under Next becomes 14:06:00.
        Assert.Equal("14:05:45|14:06:00", Zman(T40, U, "Time/24h 15 30 45") & "|" & Zman(T55, U, "Time/24h 15 30 45", Rule:="Next"))
        ' The zone and summer hour are added to the JD's time.
        Dim S = U : S.nTimeZone = 2 : S.nSummer = 1
        ' The JD is 14:05:40 at offset 0. Zone 2 plus summer 1 adds three hours, giving 17:05:40.
        Assert.Equal("17:05:40", JdToZman(DateToJD(T40, 0), S, "Time/24h with seconds"))
    End Sub

    <Fact>
    Public Sub Formatter_Civil_Views()
        OpenGate()
        Dim Jer = Place(0)
        ' 01:30 local is still 2 October in UT.
        Dim D = #10/3/2024 1:30#
        ' Day, month number and year are still read from the local 3 October.
        Assert.Equal("3|10|2024", Zman(D, Jer, "Civil/Day of month") & "|" & Zman(D, Jer, "Civil/Month", Details:=CDF_Num) & "|" & Zman(D, Jer, "Civil/Year"))
        ' Without Details the month is abbreviated; CDF_WordsLong writes it in full, in the chosen
        ' language.
        Assert.Equal("October|אוקטובר|Oct", Zman(D, Jer, "Civil/Month", Details:=CDF_WordsLong) & "|" & Zman(D, Jer, "Civil/Month", cLanguage.Hebrew, Details:=CDF_WordsLong) & "|" & Zman(D, Jer, "Civil/Month"))
        ' The weekday name stays English even when Hebrew is asked for.
        Assert.Equal("Thursday", Zman(D, Jer, "Civil/Day of week", cLanguage.Hebrew))
        Assert.Equal("3 באוקטובר 2024|3-OCT-2024", Zman(D, Jer, "Civil/Day && Month && Year", cLanguage.Hebrew) & "|" & Zman(D, Jer, "Civil/Day && Month && Year"))
        Assert.Equal("3-OCT|OCT-3|OCT-3-2024", Zman(D, Jer, "Civil/Day && Month") & "|" & Zman(D, Jer, "Civil/Month && Day") & "|" & Zman(D, Jer, "Civil/Month && Day && Year"))
        ' 3 October is day 277 of leap year 2024, leaving 366 − 277 = 89 days. The view writes the
        ' remaining days, a tab, then the day number.
        Assert.Equal("89" & vbTab & " 277", Zman(D, Jer, "Civil/Days from year start"))
        Assert.Equal("Week 40", Zman(D, Jer, "Civil/Weeks numbers", Details:="Week"))
        Assert.Equal(40, GetWeekNumber(Civil(2024, 10, 3), Globalization.CalendarWeekRule.FirstFourDayWeek))
        ' 1 January 2022 is a Saturday, so under FirstFullWeek it belongs to week 52 of 2021.
        Assert.Equal(52, GetWeekNumber(Civil(2022, 1, 1), Globalization.CalendarWeekRule.FirstFullWeek))
    End Sub

    <Fact>
    Public Sub Formatter_Hebrew_Astronomy_Limudim()
        OpenGate()
        Dim Jer = Place(0)
        Dim D = #10/3/2024 10:00#, He = cLanguage.Hebrew
        Assert.Equal("א׳|1", Zman(D, Jer, "Hebrew/Day of month", He) & "|" & Zman(D, Jer, "Hebrew/Day of month"))
        ' "chaser nogeresh" drops both the thousands letter and the gershayim.
        Assert.Equal("תשפה|5785", Zman(D, Jer, "Hebrew/Year", He, Details:="chaser nogeresh") & "|" & Zman(D, Jer, "Hebrew/Year"))
        Assert.Equal("א׳ בתשרי תשפ״ה", Zman(D, Jer, "Hebrew/Day && Month && Year", He))
        ' The week of Thursday 3 October began on Sunday 29 September, 26 Elul 5784, so the title
        ' spans both months and years.
        Assert.Equal("אלול - תשרי תשפ״ד - תשפ״ה", Zman(D, Jer, "Hebrew/Heb Month && Year Weekly", He))
        ' 25 April 2024 is 17 Nisan 5784, the second day of the Omer.
        Assert.Equal("ב׳ לעומר", Zman(#4/25/2024 10:00#, Jer, "Hebrew/Sefirat Haomer", He, Details:="DaysLaomerAsGim"))
        Assert.Equal("אלד", Zman(#10/8/2024 10:00#, Jer, "Limudim/Otiyot_Hayom"))
        ' The autumn equinox of 2024, about 12:40 UT, shows on its own day only.
        Assert.Matches("^תקופת תשרי אמיתית 14:[34]\d$", Zman(#9/22/2024 10:00#, Jer, "Astronomy/Real Tkufa"))
        Assert.Equal("", Zman(#9/21/2024 10:00#, Jer, "Astronomy/Real Tkufa"))
    End Sub

    <Fact>
    Public Sub Civil_Date_Helpers()
        OpenGate()
        Dim JD = DateToJD(#3/5/2016 12:00#, 0)
        ' "mmm" gives an upper-case month name with the day unpadded. The empty format gives
        ' dd-mm-yyyy with zero padding.
        Assert.Equal("5-MAR-2016|2016-3-5|05-03-2016", Ldate(JD, 0, 0, "dd-mmm-yyyy") & "|" & Ldate(JD, 0, 0, "yyyy-mm-dd") & "|" & Ldate(JD, 0, 0, ""))
        ' Index L is the language number; languages 1, 2 and 4 all give the Hebrew name.
        Dim Names = {"Sunday", "ראשון", "ראשון", "dimanche", "ראשון", "זונטאג", "یکشنبه", "Domingo"}
        For L As Byte = 0 To 7
            Assert.Equal(Names(L), WeekDayNameLang(1, L))
        Next
        Assert.Equal("Dec|décembre|March", LmonthNameEng(12) & "|" & LangLoaziMonthName(12, cLanguage.French) & "|" & LmonthNameEngLong(3))
        Assert.Equal("אוקטובר - נובמבר", CivilMonthTitle(Civil(2024, 10, 3), Civil(2024, 11, 1)))
        ' 2024 is a leap year, so 28 February plus one day is the 29th.
        Dim A = AddDaysToCivilDate(Civil(2024, 2, 28, 10), 1)
        Assert.Equal("2024-2-29", A.Year & "-" & A.Month & "-" & A.Day)
        ' Three months on from November crosses into the next year.
        Dim M = AddMonthsToCivilDate(Civil(2024, 11, 3), 3)
        Assert.Equal("2025-2-3", M.Year & "-" & M.Month & "-" & M.Day)
        ' Century years are leap only when divisible by 400, so 1900 has 28 days in February and
        ' 2000 is leap.
        Assert.Equal(29, MonthDays(2024, 2)) : Assert.Equal(28, MonthDays(1900, 2))
        Assert.True(IsLeapCivil(2000)) : Assert.False(IsLeapCivil(1900))
    End Sub

    <Fact>
    Public Sub Summer_Time_By_Region()
        OpenGate()
        Dim Jer = Place(0), Lon = Place(17), NY = Place(20)
        ' DST converts local noon with the standard offset Z, without a summer hour, and returns
        ' AutoSummerTime's 0 or 1 for that place.
        Dim DST = Function(D As Date, Z As Single, TP As PlaceProperties) AutoSummerTime(DateToJD(D, Z), TP)
        ' 2024: Israel from Friday 29 March, Europe 31 March, the US 10 March to 3 November.
        Assert.Equal(0, DST(#3/28/2024 12:00#, 2, Jer))
        Assert.Equal(1, DST(#3/29/2024 12:00#, 2, Jer))
        Assert.Equal(1, DST(#3/31/2024 12:00#, 0, Lon))
        Assert.Equal(1, DST(#3/10/2024 12:00#, -5, NY))
        ' On 3 November the US change has already happened by noon, so the result is 0.
        Assert.Equal(0, DST(#11/3/2024 12:00#, -5, NY))
    End Sub

    <Fact>
    Public Sub Day_Properties_And_Filter()
        OpenGate()
        Dim Jer = Place(0)
        Dim ST As New cShabatTimes
        ' Every call uses the same cShabatTimes, the Jerusalem place and the trailing 12; T says
        ' whether the hour of the Civil_Date counts.
        Dim DP = Function(C As Civil_Date, T As Boolean) DayProprties(C, ST, Jer, T, 12)
        ' Friday 25 October 2024 at 14:00 is erev Shabbat; at 20:00 Shabbat if the time counts.
        Dim P = DP(Civil(2024, 10, 25, 14), True)
        ' At 14:00 on Friday, erev Shabbat and an ordinary weekday both hold.
        Assert.True(P.ErevShabbat) : Assert.False(P.Shabbath) : Assert.True(P.YomChol)
        Assert.True(DP(Civil(2024, 10, 25, 20), True).Shabbath)
        ' With the time ignored, 20:00 on Friday is still Friday.
        Assert.False(DP(Civil(2024, 10, 25, 20), False).Shabbath)
        ' Erev Pesach 5784; the erev-chag window opens at 12:00.
        Dim EP = DP(Civil(2024, 4, 22, 10), False)
        ' ErevPesach holds all day, while ErevChag waits for the window.
        Assert.True(EP.ErevPesach) : Assert.False(EP.ErevChag)
        Assert.True(DP(Civil(2024, 4, 22, 15), False).ErevChag)
        ' 10 Tevet 5785 is a fast; 1 Tevet is Rosh Chodesh in Chanukah.
        Dim Tv = DP(Civil(2025, 1, 10, 10), False)
        Assert.True(Tv.Tzom)
        Dim RC = DP(Civil(2025, 1, 1, 10), False)
        Assert.True(RC.RoshChodesh) : Assert.True(RC.Chanuka)
        ' Filter: Shabbat wanted, fasts excluded; an empty filter passes every day.
        Dim R = String_To_Day_Request("")
        R.Shabbath = Windows.Forms.CheckState.Checked
        R.Tzom = Windows.Forms.CheckState.Unchecked
        Assert.True(IsVisible(R, Civil(2024, 10, 26), ST, Jer, False))
        Assert.False(IsVisible(R, Civil(2024, 10, 24), ST, Jer, False))
        Dim Str = Day_Request_To_String(R)
        ' Each digit is a CheckState value (0 unchecked, 1 checked, 2 indeterminate). Shabbath is
        ' 1, Tzom is 0, and "M" encodes hour 12.
        Assert.Equal("22222102222M2", Str)
        Assert.Equal(R, String_To_Day_Request(Str))
        ' A nine-box string from an earlier version still reads.
        Assert.Equal(Windows.Forms.CheckState.Checked, String_To_Day_Request("222221222").Shabbath)
        ' Hours map to letters from 'A' for 0, so 12 is 'M' and 20 is 'U'.
        Assert.Equal("M"c, HoursToChar(12)) : Assert.Equal(20, CharToHours("U"c))
        ' Erev Sukkot counts until the start hour when the time is considered.
        Dim T11 = TimeSpan.FromHours(11)
        Assert.True(IsErevChag(H(5785, 1, 14), False, T11, T11, False))
        ' With the final flag True, 11:00 is no longer counted as erev chag.
        Assert.False(IsErevChag(H(5785, 1, 14), False, T11, T11, True))
    End Sub

    <Fact>
    Public Sub Hebrew_Numerals()
        ' The False argument drops both the geresh marks and the gershayim.
        Assert.Equal("ה׳תשפ״ה|התשפה", Gim(5785) & "|" & Gim(5785, False))
        ' 15 is written ט״ו, and 10000 or more gives "####".
        Assert.Equal("ט״ו|ה׳|תתק״ט|####", Gim(15) & "|" & Gim(5) & "|" & Gim(909) & "|" & Gim(10000))
        Assert.Equal(5785, ArcGim("ה׳תשפ״ה")) : Assert.Equal(15, ArcGimNoElef("ט״ו"))
        ' The True argument adds gershayim between letters, but the single letter for 10 gets no
        ' mark.
        Assert.Equal("כ״ג|טז|י", Gim_0_to_99(23, True) & "|" & Gim_0_to_99(16, False) & "|" & Gim_0_to_99(10, True))
        Assert.Equal("۱۲۳", ParsiNumbers(123))
    End Sub

    <Fact>
    Public Sub String_Helpers()
        Assert.Equal(New TimeSpan(5, 30, 0), StringToTimeSpan("5:30"))
        ' "½" after the minutes adds 30 seconds.
        Assert.Equal(New TimeSpan(5, 30, 30), StringToTimeSpan("5:30½"))
        Assert.Equal("01:02:03", TimeSpanToString(New TimeSpan(1, 2, 3)))
        Assert.True(IsTimeAmPm("5:30 PM"))
        Assert.Equal(New TimeSpan(19, 30, 0), TimeStrToTimeSpan("7:30 pm"))
        ' 12 pm stays at noon and 12 am becomes hour 0.
        Assert.Equal(New TimeSpan(12, 30, 0), TimeStrToTimeSpan("12:30 pm"))
        Assert.Equal(New TimeSpan(0, 15, 0), TimeStrToTimeSpan("12:15 am"))
        ' The output holds four characters per input character.
        Assert.Equal(4 * 40000, UnicodeToHexEnecryption(New String("א"c, 40000), {1, 2, 3}).Length)
        ' The default order is day-month-year with a two-digit year; "ymd" reverses it.
        Assert.Equal(#3/5/2024#, ConvertStrToDate("05-03-24")) : Assert.Equal(#3/5/2024#, ConvertStrToDate("24-03-05", "ymd"))
        Assert.Equal("05-03-24|24-03-05", ConvertDateToStr(#3/5/2024#) & "|" & ConvertDateToStr(#3/5/2024#, "ymd"))
        ' Each code point is written in hex, right-aligned in a field of four characters.
        Assert.Equal(" 5D0  41", StringsFunctions.UnicodeToHex("אA")) : Assert.Equal("אA", StringsFunctions.HexToUnicode(" 5D0  41"))
        Assert.Equal("אA", ModChangesFunctions.HexToUnicode(ModChangesFunctions.UnicodeToHex("אA")))
        Dim A = "", B = "", C = ""
        ' The first word lands in A, the second in B, and the rest in C. Extra spaces between the
        ' first words are dropped, while the remainder keeps its inner space.
        StringsFunctions.LongTo3("  one   two  three four ", C, B, A)
        Assert.Equal("one|two|three four", A & "|" & B & "|" & C)
        ModChangesFunctions.LongTo3("1 2 3 4", C, B, A)
        Assert.Equal("1|2|3 4", A & "|" & B & "|" & C)
        Assert.True(IsValidEmail("a.b@example.com")) : Assert.False(IsValidEmail("a@b"))
        ' 8 is written as six binary digits.
        Assert.Equal("001000", Binary(8))
        Assert.Equal("cba", ReverseString("abc"))
    End Sub

    <Fact>
    Public Sub Rtf_Converts_To_Html()
        Dim Html = Rtf_to_Html("{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs24 a {\b b}<\par c}")
        ' The space becomes &nbsp;, "<" is escaped, \par becomes <br />, and the bold group's text
        ' appears inline.
        Assert.Contains("a&nbsp;b&lt;<br />c", Html)
        Assert.EndsWith("</html>", Html)
    End Sub

    <Fact>
    Public Sub Math_And_Change_Functions()
        ' The functions take degrees, so Cosine(420) equals cos 60°.
        Assert.Equal(0.5, Sine(30), 9) : Assert.Equal(0.5, Cosine(420), 9)
        Assert.Equal(30, ArcSine(0.5), 9) : Assert.Equal(45, ArcTangent(1), 9)
        ' Fnw360 wraps an angle into 0–360, and Fnw1 keeps the fractional part.
        Assert.Equal(350, Fnw360(-10), 9) : Assert.Equal(0.25, Fnw1(3.25), 9)
        Assert.Equal(Math.PI, FnRad(180), 9) : Assert.Equal(180, RadToDeg(DegToRad(180)), 9)
        ' A parabola through 10, 20, 40 at -1, 0, 1; steps across 360° wrap.
        Assert.Equal(28.75, Yinterpolation(0.5, 10, 20, 40), 9)
        Assert.Equal(359.375, Yinterpolation(0.5, 350, 355, 5), 9)
        Dim JD As Double
        HDTNJD(JD, 2, 1, 5785, 1, 1, 12)
        ' The JD equals noon at offset 3. The next lines read it back through zone 2 plus summer
        ' 1.
        Assert.Equal(DateToJD(#10/3/2024 12:00#, 3), JD, 6)
        Dim TP = Place(0) : TP.nSummer = 1
        Assert.Equal(#10/3/2024 12:00#, NjdToDateTime(JD, TP))
        ' "6:30" comes back as a fraction of a day.
        Assert.Equal(6.5 / 24, ModChangesFunctions.TimeString_To_Hours("6:30"), 6)
        Assert.Equal(6.5 / 24, StringsFunctions.TimeString_To_Hours("6:30"), 6)
    End Sub
End Class
