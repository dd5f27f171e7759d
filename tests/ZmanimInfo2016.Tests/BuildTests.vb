''' <summary>
''' The entry object, its two loaded tables, and the members the library called under another form.
''' </summary>
Public Class BuildTests
    ''' <summary>
    ''' Tests the library through the object OpenGate returns and through the modules it fills.
    ''' Every test calls OpenGate first, even where it drops the result, and only then calls module
    ''' members such as ModHebDate or modDayProperties. Dates come in two forms: Date literals for
    ''' the conversion calls, and Civil_Date values built here at noon for the day-property checks.
    ''' The same Pesach 5784 week, 22 to 27 April 2024, serves several tests, so their expected
    ''' values agree with each other.
    ''' </summary>
    Private Shared Function Civil(Y As Short, M As Short, D As Short) As Civil_Date
        Return New Civil_Date With {.Year = Y, .Month = M, .Day = D, .Hours = 12}
    End Function

    <Fact>
    Public Sub Gate_Loads_Locations_With_Jerusalem()
        Dim G = OpenGate()
        ' DataTable.Select returns an array, and indexing it with (0) throws when no row matches,
        ' so a missing Jerusalem row fails here.
        Dim Row = G.GetDtLocations().Select("English = 'Jerusalem'")(0)
        Assert.Equal("ירושלים", Row("Hebrew"))
        ' Val turns the stored column into a Double. The precision of 3 compares to three decimal
        ' places. Jerusalem, east of Greenwich, is stored with a negative longitude.
        Assert.Equal(31.785, Val(Row("Latitude")), 3)
        Assert.Equal(-35.225, Val(Row("Longitude")), 3)
    End Sub

    <Fact>
    Public Sub Civil_Date_Converts_To_Hebrew_Date()
        Dim G = OpenGate()
        ' 23 April 2024 is the first day of Pesach, so the expected result is 15 Nisan 5784.
        Dim H = G.DateToHebDate(#4/23/2024#, 2)
        Assert.Equal(15, H.Day)
        Assert.Equal(5784, H.Year)
        Assert.Equal("ניסן", ModHebDate.HebMonthNameHeb(H.Year, H.Month))
    End Sub

    <Fact>
    Public Sub Day_Description_Translates_A_Festival()
        OpenGate()
        Dim H = ModHebDate.DateToHebrew_Date(#10/23/2024#, 2)
        Dim Heb = ModHebDate.HebDayDescription(H, H.DayOfWeek, False)
        Assert.Equal("Hoshana Rabba", ModHebDate.Translate_Day_Description(Heb, cLanguage.English))
        ' The first text in sort order is translated too.
        Dim First = ModCivilDate.dvDescriptionDictionary(0)
        Assert.Equal(First("English"), ModHebDate.Translate_Day_Description(First("Source"), cLanguage.English))
    End Sub

    <Fact>
    Public Sub Place_Found_By_Hebrew_Name_And_Region()
        Dim G = OpenGate()
        Dim Err As Boolean
        ' Err is set by the call. The same Hebrew name looked up under "Israel" instead of
        ' "Europe" must set it to True.
        Dim TP = ModCalculateZmanim.NameToLocationProperties("לונדון", "Europe", False, G.GetDtLocations(), False, Err)
        Assert.False(Err)
        Assert.Equal("London", TP.EngName)
        ModCalculateZmanim.NameToLocationProperties("לונדון", "Israel", False, G.GetDtLocations(), False, Err)
        Assert.True(Err)
    End Sub

    <Fact>
    Public Sub Candle_Lighting_And_Motzae_Days()
        OpenGate()
        ' Erev Pesach 5784 was a Monday; the first day of Pesach ends the festival in Israel only.
        Assert.True(modDayProperties.Is_Candle_Light_Day(Civil(2024, 4, 22), False, 2))
        Assert.False(modDayProperties.Is_Candle_Light_Day(Civil(2024, 4, 24), False, 2))
        Assert.True(modDayProperties.Is_Motzae_Day(Civil(2024, 4, 23), False, 2))
        Assert.False(modDayProperties.Is_Motzae_Day(Civil(2024, 4, 23), True, 2))
        Assert.True(modDayProperties.Is_Motzae_Day(Civil(2024, 4, 27), False, 2))
    End Sub

    <Fact>
    Public Sub Day_Filter_Tests_Today_And_Tomorrow()
        OpenGate()
        Dim TP = Place(0)
        Dim Monday = Civil(2024, 4, 22)
        ' The Monday is Erev Pesach. The first argument tests that day, and the second tests the
        ' next day, which is the festival.
        Assert.True(modDayProperties.CheckTodayTomorrow(SpDay_Chol, SpDay_Chag, Monday, TP, 0))
        Assert.True(modDayProperties.CheckTodayTomorrow(SpDay_ErevPesach, SpDay_EveryDay, Monday, TP, 0))
        Assert.False(modDayProperties.CheckTodayTomorrow(SpDay_Shabbath, SpDay_EveryDay, Monday, TP, 0))
        Assert.False(modDayProperties.CheckTodayTomorrow(SpDay_EveryDay, SpDay_CholHamoed, Monday, TP, 0))
    End Sub

    <Fact>
    Public Sub Day_Type_Names_The_Kind_Of_Day()
        OpenGate()
        Assert.Equal(SpDayStr_Chag, modDayProperties.GetDayType(Civil(2024, 4, 23), False, 2))
        Assert.Equal(SpDayStr_Shabbath, modDayProperties.GetDayType(Civil(2024, 4, 27), False, 2))
        Assert.Equal(SpDayStr_CholHamoed, modDayProperties.GetDayType(Civil(2024, 4, 25), False, 2))
        Assert.Equal(SpDayStr_Tzom, modDayProperties.GetDayType(Civil(2024, 7, 23), False, 2))
        Assert.Equal(SpDayStr_Chol, modDayProperties.GetDayType(Civil(2024, 5, 1), False, 2))
    End Sub

    <Fact>
    Public Sub Midnight_Converts_To_Its_Own_Day()
        Dim G = OpenGate()
        ' Both dates are at midnight. The two routes to a Julian day must each convert back to the
        ' same day of the month.
        For Each D In {#1/2/2024#, #1/3/2024#}
            Assert.Equal(D.Day, ModCivilDate.JdToCivilDate(G.DateToJulDay(D, 2), 2).Day)
            Assert.Equal(D.Day, ModCivilDate.JdToCivilDate(ModCivilDate.DateToJD(D, 2), 2).Day)
        Next
    End Sub
End Class
