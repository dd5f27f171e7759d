''' <summary>
''' The nine method tables, the two fixed time tables, and the jobs that calculate zmanim from them.
''' </summary>
Public Class ZmanimTests
    Private Shared ReadOnly Methods As String() = {Gate.M_Ashkenazi, Gate.M_Ashkenazi_Short, Gate.M_Sefaradi, Gate.M_Europe,
        Gate.M_Tokatzinski, Gate.M_Levana, Gate.M_HaKotel, Gate.M_Kise_Rachamim, Gate.M_Temanim}

    Private Shared Function Noon(Y As Short, M As Short, D As Short, TP As PlaceProperties) As Double
        Dim JD As Double
        LDTNJD(JD, TP.nTimeZone, 0, Y, M, D, 12)
        Return JD
    End Function

    ''' <summary>Minutes after local midnight of a Julian day, in the place's standard time.</summary>
    Private Shared Function Minutes(JD As Double, TP As PlaceProperties) As Double
        Return ModCivilDate.NjdToTimeSpan(JD, TP).TotalMinutes
    End Function

    Private Shared Function Calc(JD As Double, Bt As String, TP As PlaceProperties) As Double
        Return CalcBaseTime(JD, Convert_String_To_BaseTime(Bt), TP)
    End Function

    Private Shared Function TimeOf(T As DataTable, Name As String) As TimeSpan
        Return TimeSpan.Parse(T.Select("Name = '" & Name & "'")(0)("Time").ToString)
    End Function

    <Fact>
    Public Sub Method_Tables_Load_For_Every_Method()
        Dim G = OpenGate()
        For Each M In Methods
            Assert.StartsWith("<Table Name:>" & M & vbCrLf, G.ZmanimTableStr(M))
            Dim T = G.ZmanimTable(M)
            Assert.True(T.Rows.Count > 3, M)
            Assert.True(T.Columns.Contains("Today_Is"), M)
        Next
        Assert.NotEqual(G.ZmanimTableStr(Gate.M_Ashkenazi), G.ZmanimTableStr(Gate.M_Ashkenazi_Short))
    End Sub

    <Fact>
    Public Sub Daily_Times_Give_A_Time_In_Every_Row()
        Dim G = OpenGate()
        For Each ID As Short In {0, 17, 20}
            For Each M In Methods
                Dim T = G.Content_Daily_Times(#1/16/2024 12:00:00 PM#, M, Place(ID), 0)
                Assert.True(T.Rows.Count > 2, M)
                For Each R As DataRow In T.Rows
                    Assert.Matches("\d{1,2}:\d\d$", R("Time").ToString)
                Next
            Next
        Next
        Dim A = G.Content_Daily_Times(#1/16/2024 12:00:00 PM#, Gate.M_Ashkenazi, Place(0), 0)
        Dim Shema = TimeOf(A, "סוף זמן ק״ש גר״א")
        Assert.InRange(Shema, TimeOf(A, "הנץ החמה"), TimeOf(A, "חצות היום"))
        Assert.InRange(TimeOf(A, "סוף זמן ק״ש מג״א"), TimeOf(A, "עלות השחר"), Shema)
        Assert.InRange(TimeOf(A, "פלג המנחה"), TimeOf(A, "מנחה קטנה"), TimeOf(A, "שקיעה"))
    End Sub

    <Fact>
    Public Sub Daily_Times_Pin_Kotel_Rows_And_Keep_Summer_Time()
        Dim G = OpenGate()
        Dim Jer = TimeOf(G.Content_Daily_Times(#6/18/2024 12:00:00 PM#, Gate.M_Ashkenazi, Place(0), 0), "הנץ החמה")
        Dim Kotel = TimeOf(G.Content_Daily_Times(#6/18/2024 12:00:00 PM#, Gate.M_HaKotel, Place(17), 0), "הנץ החמה")
        Assert.InRange((Kotel - Jer).TotalMinutes, -1, 1)
        SelDllClock = 2
        Try
            Kotel = TimeOf(G.Content_Daily_Times(#6/18/2024 12:00:00 PM#, Gate.M_HaKotel, Place(17), 0), "הנץ החמה")
        Finally
            SelDllClock = 0
        End Try
        Assert.InRange((Kotel - Jer).TotalMinutes, 59, 61)
    End Sub

    <Fact>
    Public Sub Europe_Table_Gives_Times_In_A_Northern_Summer()
        Dim G = OpenGate()
        Dim T = G.Content_Daily_Times(#6/21/2024 12:00:00 PM#, Gate.M_Europe, Place(17), 0)
        Assert.InRange(TimeOf(T, "עלות השחר"), TimeSpan.FromHours(2), TimeOf(T, "הנץ החמה"))
        Assert.InRange(TimeOf(T, "צאת הכוכבים"), TimeOf(T, "שקיעה"), New TimeSpan(22, 20, 0))
    End Sub

    <Fact>
    Public Sub Calculate_Zmanim_On_A_Callers_Table()
        OpenGate()
        Dim TP = Place(0)
        Dim Dt = CreateNewDtZmanim(False)
        Dim R = Dt.Rows(0)
        R("RelativeHoursAddition") = 3 : R("RelHoursForDay") = 12
        R("StartTime_Properties") = Convert_BaseTime_To_String(TempSunrise())
        R("EndTime_Properties") = Convert_BaseTime_To_String(TempSunset())
        Dim R2 = GetDefaultZmanimRow(Dt, False)
        R2("BaseTime_Properties") = Convert_BaseTime_To_String(TempSunset())
        R2("ZmanName") = "Candles" : R2("SubtractMinutesByPlaceDT") = True : R2("Special_Day") = Zman_Erev_Shabat
        Dt.Rows.Add(R2)
        Assert.Equal("0002", R2("ID"))
        Dim JD = Noon(2024, 1, 16, TP)
        CalculateZmanim(JD, Dt, TP, Nothing)
        Dim SR = CalcBaseTime(JD, TempSunrise(), TP), SS = CalcBaseTime(JD, TempSunset(), TP)
        Assert.Equal(SR + (SS - SR) / 4, UTtimeArr(0), 6)
        ' Tuesday 16 January: candle lighting is Friday the 19th, 40 minutes before sunset.
        Assert.Equal(19, JdToCivilDate(UTtimeArr(1), 2).Day)
        Assert.Equal(CalcBaseTime(JD + 3, TempSunset(), TP) - 40 / 1440, UTtimeArr(1), 6)
    End Sub

    <Fact>
    Public Sub Special_Days_Move_To_The_Right_Day()
        OpenGate()
        Dim TP = Place(0)
        Dim Dt = CreateNewDtZmanim(False)
        For Each Code In {Zman_Shabat, Zman_Last_Shabat, Zman_NextYomHadlaka, Zman_NextMotzae, Zman_Monday}
            Dim R = GetDefaultZmanimRow(Dt, False)
            R("Special_Day") = Code
            R("ZmanName") = "Z" & Code
            Dt.Rows.Add(R)
        Next
        ' Monday 22 April 2024 was Erev Pesach; in Israel the festival ended on Tuesday night.
        CalculateZmanim(Noon(2024, 4, 22, TP), Dt, TP, Nothing)
        Dim Days = Enumerable.Range(1, 5).Select(Function(i) JdToCivilDate(UTtimeArr(i), 2).Day).ToArray
        Assert.Equal({27, 20, 22, 23, 22}, Days)
        ' From Tuesday the next candle lighting is Friday.
        CalculateZmanim(Noon(2024, 4, 23, TP), Dt, TP, Nothing)
        Assert.Equal(26, JdToCivilDate(UTtimeArr(3), 2).Day)
    End Sub

    <Fact>
    Public Sub Day_Filter_Rejects_A_Day()
        OpenGate()
        Dim TP = Place(0)
        Dim Dt = CreateNewDtZmanim(False)
        Dt.Rows(0)("Today_Is") = SpDay_Shabbath
        Assert.Equal(-1.0E-18, CalculateZmanFun(Noon(2024, 1, 16, TP), 0, Dt, TP, Nothing, 0))
        Assert.True(CalculateZmanFun(Noon(2024, 1, 20, TP), 0, Dt, TP, Nothing, 0) > 2460000)
        Dt.Rows(0)("Today_Is") = SpDay_EveryDay
        Dt.Rows(0)("Tommorow_Is") = SpDay_Shabbath
        Assert.Equal(-1.0E-18, CalculateZmanFun(Noon(2024, 1, 16, TP), 0, Dt, TP, Nothing, 0))
    End Sub

    <Fact>
    Public Sub Base_Time_Strings_Round_Trip()
        Dim S = "Sunset/0/-1.5/Indeterminate/True/72000"
        Dim B = Convert_String_To_BaseTime(S)
        Assert.Equal(System.Windows.Forms.CheckState.Indeterminate, B.ConsiderLocationAlt)
        Assert.Equal(S, Convert_BaseTime_To_String(B))
        Assert.Equal(Heb_Sunset & "/0/-1.5/לפי הטבלה/True/72000", Convert_BaseTime_To_Hebrew_String(B))
        Assert.Equal(-16.1F, Convert_String_To_BaseTime("Dawn/-16.1").Num)
        Assert.Equal(Av_Midday, Convert_String_To_BaseTime("").Type)
        Assert.Equal(System.Windows.Forms.CheckState.Unchecked, Convert_String_To_BaseTime("Sunset/0/-0.833/True").ConsiderLocationAlt)
        Assert.Equal(72.0F, Convert_String_To_BaseTime("Dawn as Fixed Minutes/72/-0.833/Checked").Num)
        Assert.Equal(30.0F, Convert_String_To_BaseTime("Fixed Minutes After Midnight/30").Num)
    End Sub

    <Fact>
    Public Sub Base_Time_Families_Fall_In_Order()
        OpenGate()
        Dim TP = Place(0)
        Dim JD = Noon(2024, 3, 20, TP)
        Dim SR = Calc(JD, "Sunrise/0/-0.833/Unchecked", TP), SS = Calc(JD, "Sunset/0/-0.833/Unchecked", TP)
        Dim MD = Calc(JD, "Midday", TP)
        Assert.InRange(Minutes(SR, TP), 341, 343)
        Assert.InRange(Minutes(SR, TP) - Minutes(Calc(JD, "Dawn/-16.1/0/Unchecked", TP), TP), 70, 80)
        Assert.InRange(Minutes(Calc(JD, "Dawn as Relative Mintues/72/-0.833/Unchecked", TP), TP), Minutes(SR, TP) - 73, Minutes(SR, TP) - 71)
        Assert.Equal(Minutes(SR, TP) - 72, Minutes(Calc(JD, "Dawn as Fixed Minutes/72/-0.833/Unchecked", TP), TP), 3)
        Assert.InRange(Minutes(SR, TP) - Minutes(Calc(JD, "Dawn Minutes as Degrees/72/-0.833/Unchecked", TP), TP), 70, 80)
        Assert.InRange(Minutes(Calc(JD, "Nightfall 8.5", TP), TP) - Minutes(SS, TP), 30, 40)
        Assert.Equal(Minutes(SS, TP) + 72, Minutes(Calc(JD, "Nightfall as Fixed Minutes/72/-0.833/Unchecked", TP), TP), 3)
        Assert.InRange(Minutes(Calc(JD, "Nightfall Minutes as Degrees/36/-0.833/Unchecked", TP), TP) - Minutes(SS, TP), 30, 40)
        Assert.InRange(Minutes(Calc(JD, "Nightfall as Relative Minutes/72/-0.833/Unchecked", TP), TP) - Minutes(SS, TP), 71, 73)
        Assert.Equal((SR + SS) / 2, MD, 3)
        Assert.InRange(Minutes(Calc(JD, "Mean Midday", TP), TP) - Minutes(MD, TP), -9, -5)
        Assert.Equal(MD + 0.5, Calc(JD, "Next Midnight", TP), 3)
        Assert.Equal(MD - 0.5, Calc(JD, "Last Midnight", TP), 3)
        Assert.Equal(30, Minutes(Calc(JD, "Fixed Minutes After Midnight/30", TP), TP), 3)
        ' On the summer clock it is 00:30 on that clock.
        Dim Summer = TP : Summer.nSummer = 1
        SelDllClock = 1
        Try
            Assert.Equal(30, Minutes(Calc(JD, "Fixed Minutes After Midnight/30", Summer), Summer), 3)
        Finally
            SelDllClock = 0
        End Try
        Assert.Equal(SS - 1, Calc(JD, "Yesterday Sunset/0/-0.833/Unchecked", TP), 2)
        Assert.Equal(JD, Calc(JD, "System Time", TP))
    End Sub

    <Fact>
    Public Sub Fixed_Tables_Give_Jerusalem_Times()
        OpenGate()
        Dim TP = Place(0)
        Dim JD = Noon(2024, 3, 20, TP)
        Dim SR = Minutes(Calc(JD, "Sunrise/0/-0.833/Unchecked", TP), TP)
        Assert.InRange(Minutes(Calc(JD, "RavDebelitski", TP), TP), SR - 1, SR + 1)
        Assert.InRange(Minutes(Calc(JD, "Tokatzinski Sunrise", TP), TP), SR - 3, SR + 3)
        Assert.InRange(Minutes(Calc(JD, "Tokatzinski Alot", TP), TP), SR - 80, SR - 70)
        Dim SS = Minutes(Calc(JD, "Sunset/0/-0.833/Unchecked", TP), TP)
        Assert.InRange(Minutes(Calc(JD, "Tokatzinski Sunset", TP), TP), SS - 3, SS + 3)
        Assert.InRange(Minutes(Calc(JD, "Tokatzinski Shabat End", TP), TP), SS + 30, SS + 40)
        Assert.InRange(Minutes(Calc(JD, "Tokatzinski KS", TP), TP), SR + 100, SR + 200)
        Assert.InRange(Minutes(Calc(JD, "Tokatzinski Mincha", TP), TP), 12 * 60, 12 * 60 + 30)
    End Sub

    <Fact>
    Public Sub Height_Three_States_And_Max_Time()
        OpenGate()
        Dim TP = Place(0)
        Dim JD = Noon(2024, 6, 18, TP)
        Dim Sea = Calc(JD, "Sunset/0/-0.833/Unchecked", TP)
        Dim High = Calc(JD, "Sunset/0/-0.833/Checked", TP)
        Assert.InRange((High - Sea) * 1440, 3, 8)
        Assert.Equal(High, Calc(JD, "Sunset/0/-0.833/Indeterminate", TP))
        TP.ConsiderHeightOnSunset = False
        Assert.Equal(Sea, Calc(JD, "Sunset/0/-0.833/Indeterminate", TP))
        Assert.Equal(18 * 60, Minutes(Calc(JD, "Nightfall/-8.5/-0.833/Unchecked/True/64800", TP), TP), 3)
        Assert.Equal(Calc(JD, "Nightfall/-8.5/-0.833/Unchecked", TP), Calc(JD, "Nightfall/-8.5/-0.833/Unchecked/True/82800", TP))
    End Sub

    <Fact>
    Public Sub Shabbat_Times_For_Both_End_Types()
        OpenGate()
        Dim S As New cShabatTimes
        Dim Friday = New Civil_Date With {.Year = 2024, .Month = 1, .Day = 19, .Hours = 12}
        Dim TP = Place(17)
        Dim Sunset = S.SunSetTime(Friday, TP)
        Assert.InRange(Sunset.TotalMinutes, 16 * 60 + 23, 16 * 60 + 28)
        Assert.Equal(Sunset.Subtract(TimeSpan.FromMinutes(18)), S.ShabatStartTime(Friday, TP))
        Assert.InRange((S.ShabatEndTime(Friday, TP) - Sunset).TotalMinutes, 45, 65)
        S.prShabatEndType = cShabatTimes.ShabatEndType_Fixed
        Assert.Equal(Sunset.Add(TimeSpan.FromMinutes(72)), S.ShabatEndTime(Friday, TP))
    End Sub

    <Fact>
    Public Sub Hebrew_Date_Sunrise_Midday_Sunset()
        Dim G = OpenGate()
        Dim TP = Place(0)
        Dim H As New cHebrewDate("")
        Unlock()
        H.HebDate = ModHebDate.DateToHebrew_Date(#3/20/2024 12:00:00 PM#, 2)
        Assert.Equal("5:43", H.Sunrise(TP, False, "24h Closest minute"))
        Assert.Equal("5:38", H.Sunrise(TP, True, "24h Closest minute"))
        Assert.Equal("11:46", H.Midday(TP, "24h Closest minute"))
        Assert.Equal("17:51", H.Sunset(TP, False, "24h Closest minute"))
        Dim S = G.Sunrise_Midday_Sunset_Strings(New Civil_Date With {.Year = 2024, .Month = 3, .Day = 20, .Hours = 12}, TP)
        Assert.Equal({"05:42:34", "11:46:27", "17:50:49"}, S)
    End Sub

    <Fact>
    Public Sub Moon_Rises_Transits_And_Sets()
        OpenGate()
        Dim TP = Place(17)
        Dim JD = Noon(2024, 1, 16, TP)
        Dim Rise = Set_Rise_JD(JD, TP, "Moon", 0.125, "Rising")
        Dim Transit = Transit_JD(JD, TP, "Moon")
        Dim Setting = Set_Rise_JD(JD, TP, "Moon", 0.125, "Setting")
        Assert.True(Rise < Transit And Transit < Setting)
        Assert.InRange(Minutes(Transit, TP), 16 * 60 + 30, 17 * 60)
        Assert.InRange(Setting - Rise, 0.4, 0.6)
        Assert.Equal(JdToCivilDate(Transit, 0).Day, JdToCivilDate(Transit_JD(JD, TP, "Sun"), 0).Day)
        ' At 80 degrees north in midsummer the Sun neither rises nor sets, but it still transits.
        Dim North = TP : North.nLatitude = 80
        Dim SunSet, SunRise, SunTransit As Double
        OLdRisingTransitSettingOLd(Noon(2024, 6, 21, North), North, SunSet, SunRise, SunTransit, "Sun", -0.833)
        Assert.Equal({NoSetting, NoSetting}, {SunRise, SunSet})
        Assert.InRange(SunTransit, Noon(2024, 6, 21, North) - 1, Noon(2024, 6, 21, North) + 1)
    End Sub

    <Fact>
    Public Sub Summer_Time_By_Region()
        OpenGate()
        Dim Check = Function(Region As String, M As Short, D As Short) AutoSummerTime(Noon(2024, M, D, Place(0)), New PlaceProperties With {.sRegion = Region, .nTimeZone = 2})
        Assert.Equal({1, 0, 0}, {Check("Israel", 6, 1), Check("Israel", 1, 16), Check("Israel", 11, 1)})
        Assert.Equal({1, 0, 0}, {Check("Europe", 4, 2), Check("Europe", 3, 29), Check("Europe", 10, 29)})
        Assert.Equal({1, 0, 0}, {Check("US", 3, 12), Check("US", 3, 8), Check("US", 11, 5)})
        Assert.Equal({1, 0}, {Check("OLD_US", 4, 10), Check("OLD_US", 4, 5)})
        Assert.Equal({1, 0}, {Check("Brazil", 1, 16), Check("Brazil", 6, 1)})
        Assert.Equal({1, 0}, {Check("Australasia", 1, 16), Check("Australasia", 6, 1)})
        Assert.Equal({1, 0}, {Check("Cairo", 7, 1), Check("Cairo", 1, 16)})
        Assert.Equal(0, Check("Else", 6, 1))
    End Sub

    <Fact>
    Public Sub A_Date_At_Hour_0_Gets_Its_Own_Sun_Times()
        Dim G = OpenGate()
        Dim H As New cHebrewDate("")
        Unlock()
        Dim Jer = Place(0), NY = Place(20)
        NY.nSummer = 1
        Dim At = Function(Y As Short, M As Short, D As Short, Hrs As Double) New Civil_Date With {.Year = Y, .Month = M, .Day = D, .Hours = Hrs}
        Assert.Equal({"05:42:53", "11:46:31", "17:50:39"}, G.Sunrise_Midday_Sunset_Strings(At(2025, 3, 20, 0), Jer))
        Assert.Equal(G.Sunrise_Midday_Sunset_Strings(At(2025, 7, 15, 12), NY), G.Sunrise_Midday_Sunset_Strings(At(2025, 7, 15, 0), NY))
        H.HebDate = HebrewDate(5785, 4, 15, 12)
        Dim Sunset = H.Sunset(Jer, False, "HH:mm:ss")
        H.HebDate = HebrewDate(5785, 4, 15, 0)
        Assert.Equal(Sunset, H.Sunset(Jer, False, "HH:mm:ss"))
    End Sub

    <Fact>
    Public Sub Mean_Midday_Takes_The_Local_Date()
        OpenGate()
        For Each ID As Short In {0, 20}
            Dim TP = Place(ID)
            Dim MeanMidday = Calc(DateToJD(#1/15/2025#, TP.nTimeZone), "Mean Midday/0/-0.833/Unchecked/False/0", TP)
            Assert.Equal(#1/15/2025#, JdToDate(MeanMidday, TP.nTimeZone).Date)
        Next
    End Sub

    <Fact>
    Public Sub Example_Prints_Summer_Zmanim_On_The_Clock()
        Dim Out As New UnlockingWriter
        Dim Before = Console.Out
        Console.SetOut(Out)
        Try
            ZmanimExample.Program.Main({"", "2025-07-15", "Jerusalem"})
        Finally
            Console.SetOut(Before)
            SelDllClock = cClock.Winter
        End Try
        Dim Text = Out.ToString
        Assert.Contains("Sunrise:     05:44:", Text)
        Assert.Contains("  5:44  הנץ החמה", Text)
    End Sub

    ''' <summary>Sets the licence flag at the example's first line, after its constructors ran.</summary>
    Private Class UnlockingWriter
        Inherits IO.StringWriter
        Public Overrides Sub WriteLine(value As String)
            Unlock()
            MyBase.WriteLine(value)
        End Sub
    End Class
End Class
