''' <summary>
''' The daily and weekly learning programmes of ModLimudim and the text tables they read.
''' </summary>
Public Class LimudimTests
    Private Shared ReadOnly Israel As New PlaceProperties With {.nTimeZone = 2, .sRegion = "Israel"}

    ''' <summary>Noon of a civil day in Israel, as a JD.</summary>
    Private Shared Function J(Y As Integer, M As Integer, D As Integer) As Double
        Return DateToJD(New Date(Y, M, D, 12, 0, 0), 2)
    End Function

    <Fact>
    Public Sub DafYomi_Hebrew_English_And_Meila_Share()
        OpenGate()
        Dim D = DafYomi(J(2020, 1, 5), Israel, True, 1)
        Assert.Equal("ברכות", D.Str) : Assert.Equal(2, D.Num)
        Assert.Equal("Berachot", DafYomi(J(2020, 1, 5), Israel, True, 0).Str)
        ' The day before closes the previous cycle on the last page of Nidda.
        Assert.Equal("נידה", DafYomi(J(2020, 1, 4), Israel, True, 1).Str)
        Assert.Equal(73, DafYomi(J(2020, 1, 4), Israel, True, 1).Num)
        Assert.Equal("בבא קמא", DafYomi(J(2023, 11, 4), Israel, True, 1).Str)
        Assert.Equal("Bava Kamma", DafYomi(J(2023, 11, 4), Israel, True, 0).Str)
        Assert.Equal("Tamid", DafYomi(J(2027, 3, 16), Israel, True, 0).Str)
        Assert.Equal("Kinnim", DafYomi(J(2027, 3, 13), Israel, True, 0).Str)
        Assert.Equal("Niddah", DafYomi(J(2027, 3, 28), Israel, True, 0).Str)
        Assert.Equal("ברכות ב׳ - ח׳", WeeklyDafYomi(J(2020, 1, 7), Israel))
    End Sub

    <Fact>
    Public Sub DafYomi_Jerusalmi_Names_And_Last_Page()
        OpenGate()
        Dim D = DafYomiJerusalme(J(2020, 1, 5), Israel, 1)
        Assert.Equal("עירובין", D.Str) : Assert.Equal(32, D.Num)
        Assert.Equal("Eruvin", DafYomiJerusalme(J(2020, 1, 5), Israel, 0).Str)
        Dim Last = DafYomiJerusalme(J(2022, 11, 13), Israel, 0)
        Assert.Equal("Niddah", Last.Str) : Assert.True(Last.Bool)
        Assert.Equal("Peah", DafYomiJerusalme(J(2023, 1, 21), Israel, 0).Str)
    End Sub

    <Fact>
    Public Sub MishnaYomit_Cycle_Start_End_And_Boundaries()
        OpenGate()
        ' 22 Tishrei 5765 opened a cycle; the day before closed the previous one.
        Dim S = MishnaYomitStrings(J(2004, 10, 7), 2)
        Assert.Equal({"ברכות", "א", "א", "ב"}, {S.Name1, S.Pereq1, S.Mishna1, S.Mishna2})
        Assert.Equal("עוקצין ג, יא-יב", DailyMishnaYomit(J(2004, 10, 6), 2, ""))
        ' A pair across a chapter, then across a tractate, two cycles on.
        Assert.Equal("ברכות א,ה - ב,א", DailyMishnaYomit(J(2016, 4, 1), 2, ""))
        Assert.Equal("ברכות ט,ה - פאה א,א", DailyMishnaYomit(J(2004, 11, 4), 2, ""))
        Assert.Equal("ידים ב,ד - ג,א", DailyMishnaYomit(J(2010, 6, 13), 2, ""))
        Assert.Equal("א-ב", DailyMishnaYomit(J(2021, 12, 25), 2, "משנה"))
        Assert.Equal("עוקצין ג,ה - ברכות ב,א", WeeklyMishnaYomit(J(2004, 10, 7), False, 2, ""))
    End Sub

    <Fact>
    Public Sub HalachaYomit_Daily_And_Weekly_Across_The_Cycle()
        OpenGate()
        Dim Anchor = HebrewDate(5772, 4, 18, 0)
        Assert.Equal("אורח חיים א, א-סוף", Halacha_Yomit(Anchor, ""))
        Assert.Equal("א", Halacha_Yomit(Anchor, "סימן"))
        Assert.Equal("ב", Halacha_Yomit(HebrewDate(5772, 4, 19, 0), "סימן"))
        Assert.Equal("אורח חיים", Halacha_Yomit(Anchor, "ספר"))
        ' The day before the anchor is the last line of the cycle.
        Assert.Equal("חושן משפט תכז, א-סוף", Halacha_Yomit(HebrewDate(5772, 4, 17, 0), ""))
        Assert.Equal("אבן העזר קי,א - קטז,סוף", Halacha_Yomit_Weekly(JdToHebDate(J(2020, 1, 5), 2), 2, ""))
        Dim Wrap = HebrewDate(5776, 13, 9, 0)
        Assert.Equal("חושן משפט תכו,א - אורח חיים ה,סוף", Halacha_Yomit_Weekly(Wrap, 2, ""))
        Assert.Equal("חושן משפט-אורח חיים", Halacha_Yomit_Weekly(Wrap, 2, "ספר"))
    End Sub

    <Fact>
    Public Sub Tehilim_Maquve_Rota_Skips_Festival_Shabbat()
        OpenGate()
        Assert.Equal("לא חושב", TehilimOnShabbath_Maquve(J(2017, 2, 18), Israel))
        Assert.Equal("תהילים א-י", TehilimOnShabbath_Maquve(J(2017, 2, 25), Israel))
        Assert.Equal("תהילים סא-ע", TehilimOnShabbath_Maquve(J(2017, 4, 8), Israel))
        ' Shabbat of Chol Hamoed Pesach has none, and the rota resumes after it.
        Assert.Equal("- - -", TehilimOnShabbath_Maquve(J(2017, 4, 15), Israel))
        Assert.Equal("תהילים עא-פ", TehilimOnShabbath_Maquve(J(2017, 4, 22), Israel))
        Assert.Equal("תהילים א-י", TehilimOnShabbath_Maquve(J(2017, 6, 17), Israel))
        ' Erev Shavuot is an ordinary Shabbat.
        Assert.Equal("תהילים פא-צ", TehilimOnShabbath_Maquve(J(2019, 6, 8), Israel))
    End Sub

    <Fact>
    Public Sub Tehilim_Monthly_And_Elul()
        OpenGate()
        Assert.Equal("מד-מח", Tehilim(HebrewDate(5780, 4, 8, 0)))
        Assert.Equal("44-48", TehilimEnglish(HebrewDate(5780, 4, 8, 0)))
        ' Day 29 ends the book only in a month of 29 days (Adar II and Nisan of 5784).
        Assert.Equal("קמ-קנ", Tehilim(HebrewDate(5784, 7, 29, 0)))
        Assert.Equal("קמ-קמד", Tehilim(HebrewDate(5784, 8, 29, 0)))
        Assert.Equal("140-150", TehilimEnglish(HebrewDate(5784, 7, 29, 0)))
        ' Elul 5784: day 4 is Shabbat, so day 5 goes on from 16.
        Assert.Equal("", Tehilim_Elul(HebrewDate(5784, 13, 4, 0), 2, 1))
        Assert.Equal("תהילים טז-כ", Tehilim_Elul(HebrewDate(5784, 13, 5, 0), 2, 1))
        Assert.Equal("Psalms 1-5", Tehilim_Elul(HebrewDate(5784, 13, 1, 0), 2, 0))
        Assert.Equal("תהילים קמו-קנ", Tehilim_Elul(HebrewDate(5785, 1, 8, 0), 2, 1))
    End Sub

    <Fact>
    Public Sub PirkeAvot_Weeks_And_Tisha_BeAv_Shabbat()
        OpenGate()
        Assert.Equal("פרקי אבות א׳", PirkeAvotHeb(J(2024, 5, 4), 2))
        Assert.Equal("Pirke Avoth 1", PirkeAvotLang(J(2024, 5, 4), 2, False, 0))
        Assert.Equal("", PirkeAvotHeb(J(2024, 6, 15), 2))
        Assert.Equal("פרקי אבות ה-ו", PirkeAvotHeb(J(2024, 9, 28), 2, True))
        ' 5781: Pesach on Sunday, so Shabbat 8 Av is Erev Tisha BeAv in Israel and abroad alike.
        For Each InIsrael In {False, True}
            Assert.Equal("", PirkeAvotHeb(J(2021, 7, 17), 2, True, InIsrael))
            Assert.Equal("פרקי אבות ג׳", PirkeAvotHeb(J(2021, 7, 24), 2, True, InIsrael))
        Next
    End Sub

    <Fact>
    Public Sub SevenYears_TikunBirurim_And_Omer()
        OpenGate()
        Assert.Equal("שנת השמיטה", SevenYears(5782))
        Assert.Equal("שנת מע״ש - ראשונה לשמיטה", SevenYears(5783))
        Dim T = TikunBirurim(J(2020, 1, 5), Israel).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal({"חסד", "דחכמה", "דנצח", "דמ״ה דמ״ה", "ומ״ה דב״ן", "דכתר", "דהוד", "דהוד", "דיסוד"}, T)
        Assert.Equal("חסד שבגבורה", Sphirot(8))
        Assert.Equal("היום עשרים ושלושה יום שהם שלשה שבועות ושני ימים בעומר", SphiratHaomer(23, "אשכנז"))
    End Sub

    <Fact>
    Public Sub Chumash_Names_The_Day_Of_The_Week()
        OpenGate()
        Assert.Equal("חומש, פרשה ראשונה עם פרש""י", Chumash(#1/5/2020#, Israel, 1))
        Assert.Equal("חומש, שביעי עם פרש""י", Chumash(#1/11/2020#, Israel, 1))
    End Sub

    <Fact>
    Public Sub Tanya_Plain_Year()
        OpenGate()
        ' The book begins on 19 Kislev and the year before it ends with its last part.
        Assert.Equal("ליקוטי אמרים, הקדמת המלקט", Tanya(5785, 3, 19))
        Assert.Equal("קונטרס אחרון", Tanya(5785, 3, 18))
        Assert.Equal("ליקוטי אמרים פרק ו", Tanya(5780, 4, 8))
        ' A 29-day Cheshvan reads the 30th's portion on the 29th as well.
        Assert.Equal("אגרת הקודש סימן כז, אגרת הקודש סימן כח", Tanya(5782, 2, 29))
        Assert.Equal("אגרת הקודש סימן כז", Tanya(5783, 2, 29))
    End Sub

    <Fact>
    Public Sub Tanya_Leap_Year()
        OpenGate()
        Assert.Equal("ליקוטי אמרים, הקדמת המלקט", Tanya(5784, 3, 19))
        Assert.Equal("ליקוטי אמרים פרק כט", Tanya(5784, 6, 30))
        Assert.Equal("אגרת הקודש סימן יא", Tanya(5784, 13, 29))
    End Sub

    <Fact>
    Public Sub JdToZman_Limudim_Views()
        OpenGate()
        Dim D = J(2020, 1, 5)
        Assert.Equal("ברכות ב׳", JdToZman(D, Israel, "Limudim/" & Vop.Daf_Yomi_Bably, 1))
        Assert.Equal("Berachot 2", JdToZman(D, Israel, "Limudim/" & Vop.Daf_Yomi_Bably, 0))
        Assert.Equal("Eruvin 32", JdToZman(D, Israel, "Limudim/" & Vop.Daf_Yerushalmi, 0))
        Assert.Equal("מנחות ט, ג-ד", JdToZman(D, Israel, "Limudim/" & Vop.Daily_Mishna_Yomit, 1))
        Assert.Equal("אבן העזר קי, א-סוף", JdToZman(D, Israel, "Limudim/" & Vop.Halacha_Yomit, 1))
        Dim Omer = J(2024, 5, 4)
        Assert.Equal("Pirke Avoth 1", JdToZman(Omer, Israel, "Limudim/" & Vop.PirkeAvot, 0))
        Assert.Equal("י״א לעומר", JdToZman(Omer, Israel, "Hebrew/" & Vop.Sefirat_Haomer, 1, , "DaysLaomerAsGim"))
    End Sub
End Class
