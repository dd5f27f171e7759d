''' <summary>
''' The Rambam tracks (one chapter, three chapters, Sefer HaMitzvot) counted from 13 Av 5766, and
''' the daily Zohar counted from 10 Nisan 5777.
''' </summary>
Public Class RambamAndZoharTests
    Private Shared ReadOnly TP As PlaceProperties = OpenPlace()

    Private Shared Function OpenPlace() As PlaceProperties
        OpenGate()
        Return Place(0)
    End Function

    ''' <summary>Noon of the given day after the Rambam anchor (13 Av 5766).</summary>
    Private Shared Function RambamDay(N As Integer) As Double
        Unlock()
        Return HebDateToJd(HebrewDate(5766, 11, 13, 12), TP.nTimeZone + TP.nSummer) + N
    End Function

    ''' <summary>The Hebrew date of the given day after the Zohar anchor (10 Nisan 5777).</summary>
    Private Shared Function ZoharDay(N As Integer) As Hebrew_Date
        Unlock()
        Return JdToHebDate(HebDateToJd(HebrewDate(5777, 7, 10, 12), 2) + N, 2)
    End Function

    <Fact>
    Public Sub Three_Chapters_Start_The_Day_After_The_Anchor_And_The_Anchor_Ends_A_Cycle()
        Assert.Equal("הקדמה למשנה תורה", Rambam3pereq(RambamDay(1), TP))
        Assert.Equal("הלכות מלכים ומלחמותיהם פרק י-יב", Rambam3pereq(RambamDay(0), TP))
    End Sub

    <Fact>
    Public Sub One_Chapter_Carries_The_Section_Name_Past_A_Boundary()
        Assert.Equal("הלכות יסודי התורה פרק ו", Rambam1pereq(RambamDay(18), TP))
        Assert.Equal("הלכות יסודי התורה פרק ז", Rambam1pereq(RambamDay(19), TP))
        ' The cycle is 1017 days: a date one cycle earlier gives the same chapter.
        Assert.Equal("הלכות יסודי התורה פרק ז", Rambam1pereq(RambamDay(19 - 1017), TP))
    End Sub

    <Fact>
    Public Sub Sefer_HaMitzvot_Follows_The_Day_With_Quotes_Restored()
        Assert.Equal("מל""ת סג, סה. מ""ע קעב", Rambam613(RambamDay(7), TP))
    End Sub

    <Fact>
    Public Sub Rambam_View_Options_Reach_Their_Tracks()
        Dim JD = RambamDay(19)
        Assert.Equal("הלכות יסודי התורה פרק ז", JdToZman(JD, TP, Vop.cLimudim & "/" & Vop.Rambam_daily_pereq))
        Assert.Equal("הלכות יסודי התורה פרק ז-ט", JdToZman(JD - 12, TP, Vop.cLimudim & "/" & Vop.Rambam_3_pereq))
        Assert.Equal("מל""ת סג, סה. מ""ע קעב", JdToZman(JD - 12, TP, Vop.cLimudim & "/" & Vop.Rambam613))
    End Sub

    <Fact>
    Public Sub Rambam_Tracks_Give_The_Published_Schedule_On_Dates_Of_The_Current_Cycles()
        Unlock()
        Dim Day = Function(D As Date) DateToJD(D, TP.nTimeZone + TP.nSummer)
        Assert.Equal("הלכות יסודי התורה פרק א", Rambam1pereq(Day(#5/5/2023 12:00#), TP))
        Assert.Equal("הלכות תפילה וברכת כהנים פרק ב-ד", Rambam3pereq(Day(#4/17/2024 12:00#), TP))
        Assert.Equal("מ""ע ג, ד, ט", Rambam613(Day(#3/6/2025 12:00#), TP))
        Assert.Equal("מ""ע ה", Rambam613(Day(#3/22/2025 12:00#), TP))
    End Sub

    <Fact>
    Public Sub Zohar_Gives_The_Line_Of_The_Week_Sunday_To_The_Whole_Week()
        ' The anchor is a Thursday: its week began before the anchor and has no line.
        Assert.Equal("", Zohar_Yomi(ZoharDay(0), 2))
        Dim Sunday = Zohar_Yomi(ZoharDay(3), 2)
        Assert.Equal("זוהר היומי: דף ד הקדמה סעיפים ע""א-ע""ב", Sunday)
        Dim Monday = ZoharDay(4)
        Monday.Hours = 0
        Assert.Equal(Sunday, Zohar_Yomi(Monday, 2))
    End Sub

    <Fact>
    Public Sub Zohar_Repeats_The_Daf_Above_And_Wraps_Dates_Before_The_Anchor()
        ' Line 59 begins Noach on the second side of daf 59; its daf cell is a lone quote.
        Assert.Equal("זוהר היומי: דף נט נח סעיפים ע""ב", Zohar_Yomi(ZoharDay(59), 2))
        Assert.Equal("זוהר היומי: דף נט נח סעיפים ע""ב", Zohar_Yomi(ZoharDay(59 - 833), 2))
    End Sub
End Class
