''' <summary>
''' The weekly Torah reading, its haftara and its aliyot, in Israel and abroad, as the library's
''' callers ask for them.
''' </summary>
Public Class TorahReadingTests
    Private Shared Function Heb(D As Date) As Hebrew_Date
        Return ModHebDate.DateToHebrew_Date(D, 2)
    End Function

    Private Shared Function Kriah(D As Date, Chool As Boolean, Optional Lang As Byte = 1) As String
        Dim H = Heb(D)
        Return ModHebDate.Kriat_Hatora(H, ModHebDate.HebDateToDay(H, 0), Chool, False, Lang)
    End Function

    ''' <summary>Each aliyah as "book chapter,verse-chapter,verse".</summary>
    Private Shared Function Aliyot(D As Date, Chool As Boolean) As String()
        Dim T = OpenGate().Keriah_Pereq_Pasuq(Heb(D), Chool, 2, False, False)
        Return T.Rows.Cast(Of DataRow).Select(Function(R) $"{R(1)} {R(2)},{R(3)}-{R(4)},{R(5)}").ToArray
    End Function

    Private Shared Function DateObject(D As Date) As cHebrewDate
        Dim C As New cHebrewDate("")
        Unlock()
        C.HebDate = Heb(D)
        Return C
    End Function

    <Fact>
    Public Sub Parasha_Of_A_Shabbat_In_Israel_And_Abroad()
        ' 8th day of Pesach is a Shabbat abroad only, so Israel reads the next parasha.
        Dim C = DateObject(#4/23/2022#)
        Assert.Equal("אחרי מות", C.Parasha(False, cLanguage.Hebrew))
        Assert.Equal("Achrei Mot", C.Parasha(False, cLanguage.English))
        Assert.Equal("אחרון של פסח בשבת", C.Parasha(True, cLanguage.Hebrew))
        Assert.Equal("Shabbat Chol HaMoed Pesach", DateObject(#4/27/2024#).Parasha(True, cLanguage.English))
    End Sub

    <Fact>
    Public Sub Parasha_Of_A_Special_Shabbat_In_English()
        Assert.Equal("Vayikra/Zachor", DateObject(#3/19/2016#).Parasha(False, cLanguage.English))
        Assert.Equal("Mishpatim/Shekalim", DateObject(#2/14/2015#).Parasha(True, cLanguage.English))
    End Sub

    <Fact>
    Public Sub Haftara_Follows_Each_Minhag()
        Dim C = DateObject(#11/20/2021#) ' Vayishlach
        Assert.Equal("הושע יא,ז", C.Haftara(False, cLanguage.Hebrew, cMinhag.Askenazim))
        Assert.Equal("Hosea 11:7-12:12", C.Haftara(False, cLanguage.English, cMinhag.Askenazim))
        Assert.Equal("עובדיה א,א", C.Haftara(False, cLanguage.Hebrew, cMinhag.Sefardim))
        Assert.Equal("עובדיה א,א", C.Haftara(False, cLanguage.Hebrew, cMinhag.Temanim))
        Assert.Equal("הושע יא,ז", C.Haftara(False, cLanguage.Hebrew, cMinhag.Chabadim))
        ' Shabbat Shekalim: the special haftara, where Chabad follows the Sefardim.
        C = DateObject(#2/26/2022#)
        Assert.Equal("מלכים ב יב,א", C.Haftara(True, cLanguage.Hebrew, cMinhag.Askenazim))
        Assert.Equal("מלכים ב יא,יז", C.Haftara(True, cLanguage.Hebrew, cMinhag.Chabadim))
    End Sub

    <Fact>
    Public Sub Special_Shabbatot_Name_And_Haftara()
        OpenGate()
        Dim H = Heb(#3/8/2025#)
        Assert.Equal("תצוה זכור", ModHebDate.Parasha(H, False))
        Assert.Equal("Tetzaveh/Zachor", ModHebDate.ParashaEng(H, True))
        Assert.Equal("תצוה", ModHebDate.ParashaNoAddition(H, False, 1))
        Assert.Equal("שמואל א טו,ב עד טו,לד", ModHebDate.HaftaraString(H, "אשכנזים", False, 1, True))
        Assert.Equal("Ha'Azinu/Shuvah", ModHebDate.ParashaEng(Heb(#10/5/2024#), False))
        Assert.Equal("Hosea 14:2-10; Micah 7:18-20", ModHebDate.HaftaraString(Heb(#10/5/2024#), "ספרדים", False, 0))
        Assert.Equal("Tzav/Hagadol", ModHebDate.ParashaEng(Heb(#4/12/2025#), False))
        Assert.Equal("Malachi 3:4-24", ModHebDate.HaftaraString(Heb(#4/12/2025#), "Ashknaz", False, 0))
        ' A holiday names its own haftara, abroad only on the 8th day of Pesach.
        Assert.Equal("Isaiah 10:32-12:6", ModHebDate.HaftaraString(Heb(#4/23/2022#), "Ashknaz", True, 0))
    End Sub

    <Fact>
    Public Sub A_Combined_Parasha_Reduces_To_Its_First()
        OpenGate()
        Dim H = Heb(#3/18/2023#) ' plain year: Vayakhel-Pekudei, Shabbat HaChodesh
        Assert.Equal("ויקהל פקודי החודש", ModHebDate.Parasha(H, False))
        Assert.Equal("ויקהל פקודי", ModHebDate.ParashaNoAddition(H, False, 1))
        Assert.Equal("ויקהל", ModHebDate.OnlyOneParasha(H, False, 2))
        Assert.Equal("Vayakhel", ModHebDate.OnlyOneParasha(H, False, 0))
        ' In a leap year they are read apart.
        Assert.Equal("פקודי", ModHebDate.Parasha(Heb(#3/16/2024#), True))
    End Sub

    <Fact>
    Public Sub Kriat_Hatora_Text_For_Shabbat_Weekday_And_Festival()
        OpenGate()
        Assert.Equal("ספר א' - תצוה \ ספר ב' - זכור (דברים כה,יז)", Kriah(#3/8/2025#, False))
        Assert.Equal("Sefer A - Tetzaveh / Sefer B - Zachor (Devarim 25,17)", Kriah(#3/8/2025#, False, 0))
        Assert.Equal("תולדות עד שני", Kriah(#11/1/2021#, False))
        Assert.StartsWith("ספר א' - משכו וקחו", Kriah(#4/23/2024#, True))
        Assert.Equal("צו את בני ישראל (במדבר כח,א)", Kriah(#11/5/2021#, False))
        Assert.StartsWith("ספר א' - קדש לי כל בכור", Kriah(#4/25/2024#, True))
    End Sub

    <Fact>
    Public Sub Kriat_Hatora_Labels_Each_Scroll_Once_On_Shabbat_Rosh_Chodesh_Shekalim()
        OpenGate()
        Assert.Equal("ספר א' - משפטים \ ספר ב' - ובראשי חדשיכם \ ספר ג' - שקלים (שמות ל,יא)", Kriah(#2/13/2021#, False))
        Assert.Equal("Sefer A - Mishpatim / Sefer B - Bershe Chodsheichem / Sefer C - Shekalim (Shemot 30,11)", Kriah(#2/13/2021#, False, 0))
    End Sub

    <Fact>
    Public Sub Kriat_Hatora_On_Shabbat_Rosh_Chodesh_Nisan()
        OpenGate()
        Assert.Equal("ספר א' - ויקרא \ ספר ב' - ובראשי חדשיכם \ ספר ג' - החודש (שמות יב,א)", Kriah(#3/17/2018#, False))
    End Sub

    <Fact>
    Public Sub Kriat_Hatora_Finds_The_Days_By_Their_Description()
        OpenGate()
        Assert.Equal("וביום השביעי (במדבר כט,לב)", Kriah(#10/23/2024#, False)) ' Hoshana Rabba
        Assert.StartsWith("ויחל משה", Kriah(#1/10/2025#, False)) ' 10 Tevet
        Assert.StartsWith("ויחל משה", Kriah(#7/17/2022#, True)) ' 17 Tammuz, postponed
        Assert.Equal("כי תוליד בנים (דברים ד,כה)", Kriah(#8/7/2022#, False)) ' 9 Av, postponed
        Assert.Equal("ביום החמישי (במדבר ז,לו)", Kriah(#12/12/2023#, False)) ' 5th day, eve of Rosh Chodesh
        Assert.Contains("ביום השישי (במדבר ז,מב)", Kriah(#12/31/2024#, False)) ' 6th day, Rosh Chodesh
        Assert.Contains("ביום השביעי (במדבר ז,מח)", Kriah(#1/1/2025#, False)) ' 7th day, Rosh Chodesh
        ' The diaspora rain prayer starts that day: its note is added only with the GeshamimChool option.
        Assert.Contains("ביום השביעי (במדבר ז,מח)", Kriah(#12/5/2021#, True))
        Dim Rain = ModHebDate.DayNameProToString(New DayNamePro With {.GeshamimChool = True})
        Assert.EndsWith(", שאילת גשמים בחו״ל", ModHebDate.HebDayDescription(Heb(#12/5/2021#), 1, True, "אשכנז", Rain))
    End Sub

    <Fact>
    Public Sub Description_Hands_Zioni_To_The_Day_Name()
        Dim C = DateObject(#1/10/2025#) ' 10 Tevet
        Assert.Equal("צום עשרה בטבת יום הקדיש הכללי", C.Description(2, False, True))
        Assert.Equal("צום עשרה בטבת", C.Description(2, False, False))
    End Sub

    <Fact>
    Public Sub Keriah_Table_Of_A_Shabbat()
        Dim A = Aliyot(#10/2/2021#, False)
        Assert.Equal(8, A.Length)
        Assert.Equal("בראשית א,א-ב,ג", A(0))
        Assert.Equal("בראשית ה,כה-ו,ח", A(6))
        Dim T = OpenGate().Keriah_Pereq_Pasuq(Heb(#10/2/2021#), False, 2, True, False)
        Assert.Equal({"Bereshit", "1", "1", "2", "3"}, T.Rows(0).ItemArray.Skip(1).Select(Function(X) X.ToString))
        ' Parashat Zachor replaces the maftir.
        Assert.Equal("דברים כה,יז-כה,יט", Aliyot(#3/8/2025#, False)(7))
        ' Shabbat Chol HaMoed Sukkot: the day's sacrifices, doubled abroad.
        Assert.Equal("במדבר כט,כ-כט,כב", Aliyot(#10/19/2024#, False)(7))
        Assert.Equal("במדבר כט,יז-כט,כב", Aliyot(#10/19/2024#, True)(7))
    End Sub

    <Fact>
    Public Sub Keriah_Table_Of_Weekdays_And_Festivals()
        Assert.Equal({"בראשית כה,יט-כה,כב", "בראשית כה,כג-כה,כו", "בראשית כה,כז-כו,ה"}, Aliyot(#11/1/2021#, False))
        Assert.Equal(4, Aliyot(#11/5/2021#, False).Length) ' Rosh Chodesh
        Assert.Equal("במדבר כט,יז-כט,כב", Aliyot(#10/12/2022#, True)(3))
        Assert.Equal("במדבר כט,כ-כט,כב", Aliyot(#10/12/2022#, False)(0))
        Assert.Equal("דברים ד,כה-ד,כט", Aliyot(#8/7/2022#, False)(0))
        Assert.Equal("במדבר ז,מח-ז,נ", Aliyot(#12/14/2023#, False)(0)) ' 7th day of Chanukah
        Assert.Equal({"ויקרא טז,א-טז,ו", "במדבר כט,ז-כט,יא"}, Aliyot(#9/25/2023#, False).Where(Function(S, I) I = 0 Or I = 6))
        Dim SimchatTorah = Aliyot(#10/25/2024#, True)
        Assert.Equal("דברים לג,כז-לד,יב", SimchatTorah(5))
        Assert.Equal("בראשית א,א-ב,ג", SimchatTorah(6))
    End Sub

    <Fact>
    Public Sub Bechukotai_Weekday_Miketz_Maftir_And_Shemini_Atzeret_Haftarot()
        Assert.Equal("ויקרא כו,י-כו,יג", Aliyot(#5/27/2024#, False)(2))
        Assert.Equal("בראשית מד,יד-מד,יז", Aliyot(#12/16/2023#, False)(7))
        Dim C = DateObject(#10/24/2024#) ' Shemini Atzeret abroad
        Assert.Equal("I Kings 8:54-66", C.Haftara(True, cLanguage.English, cMinhag.Askenazim))
        Assert.Equal("I Kings 8:54-9:1", C.Haftara(True, cLanguage.English, cMinhag.Sefardim))
    End Sub

    <Fact>
    Public Sub Israel_And_Abroad_Part_And_Meet_Again()
        OpenGate()
        Assert.Equal("מסעי", ModHebDate.Parasha(Heb(#7/30/2022#), False))
        Assert.Equal("מטות מסעי", ModHebDate.Parasha(Heb(#7/30/2022#), True))
        Assert.Equal("דברים", ModHebDate.Parasha(Heb(#8/6/2022#), True))
        ' Second day of Shavuot on Shabbat: abroad catches up with Chukat-Balak.
        Assert.Equal("בלק", ModHebDate.Parasha(Heb(#7/4/2020#), False))
        Assert.Equal("חוקת בלק", ModHebDate.Parasha(Heb(#7/4/2020#), True))
        Assert.Equal("שמ״ת בשבת", ModHebDate.Parasha(Heb(#10/7/2023#), False))
        Assert.Equal("שמ״ע בשבת", ModHebDate.Parasha(Heb(#10/7/2023#), True))
        ' The last days of a year take the first Shabbat of the next.
        Assert.Equal("האזינו", ModHebDate.Parasha(Heb(#9/30/2024#), False))
    End Sub

    <Fact>
    Public Sub Every_Shabbat_Of_Every_Kind_Of_Year_Has_A_Reading()
        Dim G = OpenGate()
        Dim Kinds As New HashSet(Of String)
        For Y As Short = 5750 To 5791
            Dim Specials As New List(Of String)
            Dim D = ModHebDate.HebDateToDate(HebrewDate(Y, 1, 1, 12), 0)
            D = D.AddDays((7 - ModHebDate.HebDateToDay(Heb(D), 0)) Mod 7)
            While Heb(D).Year = Y
                Dim H = Heb(D)
                Kinds.Add(ModHebDate.YearSimanString(Y) & ModHebDate.SignYear(Y))
                For Each Chool In {False, True}
                    Assert.True(G.Keriah_Pereq_Pasuq(H, Chool, 2, False, False).Rows.Count >= 8, D & " " & ModHebDate.Parasha(H, Chool))
                Next
                Dim M = ModHebDate.SpecialHaftaraOrMaftir(H, False, "מפטיר")
                If M.StartsWith("פרשת") Then Specials.Add(M)
                D = D.AddDays(7)
            End While
            Assert.Equal({"פרשת שקלים", "פרשת זכור", "פרשת פרה", "פרשת החודש"}, Specials)
        Next
        Assert.Equal(14, Kinds.Count)
    End Sub

    <Fact>
    Public Sub JdToZman_Views_Of_The_Torah_Reading()
        Dim G = OpenGate()
        Dim Jerusalem = Place(0)
        Dim View = Function(D As Date, Name As String, Lang As Byte) ModCivilDate.JdToZman(G.DateToJulDay(D.AddHours(12), 2), Jerusalem, "Hebrew/" & Name, Lang)
        Assert.Equal("תצוה (שבת זכור)", View(#3/8/2025#, Vop.Parasha, cLanguage.Hebrew))
        Assert.Equal("Tetzaveh/Zachor", View(#3/8/2025#, Vop.Parasha, cLanguage.English))
        Assert.Equal("אחרי מות", View(#4/23/2024#, Vop.NextParashaIfChag, cLanguage.Hebrew))
        Assert.Equal("", View(#4/30/2024#, Vop.NextParashaIfChag, cLanguage.Hebrew))
        ' Born 6 Adar II 5771; the Bar Mitzva is in Adar II 5784.
        Assert.Equal("פקודי", View(#3/12/2011#, "Bar Mitzva After", cLanguage.Hebrew))
        Assert.Equal("ויקהל (שבת שקלים)", View(#3/12/2011#, "Bar Mitzva Before", cLanguage.Hebrew))
        Assert.Equal(Kriah(#3/8/2025#, False), View(#3/8/2025#, Vop.Kriat_Hatora, cLanguage.Hebrew))
    End Sub
End Class
