''' <summary>
''' Prints, for a date and a place, the Hebrew date, sunrise, midday and sunset, and the day's
''' zmanim of one method. Arguments: password, date (yyyy-MM-dd), English place name, method.
''' Without a valid password the licensed values print empty.
''' </summary>
Module Program
    Sub Main(Args As String())
        Dim Password As String = If(Args.Length > 0, Args(0), "")
        Dim Day As Date = If(Args.Length > 1, Date.ParseExact(Args(1), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Date.Today)
        Dim PlaceName As String = If(Args.Length > 2, Args(2), "Jerusalem")
        Dim Method As String = If(Args.Length > 3, Args(3), Gate.M_Ashkenazi)

        Dim G As New Gate(Password)
        Dim Found = G.GetDtLocations.Select("English = '" & PlaceName.Replace("'", "''") & "'")
        If Found.Length = 0 Then
            Console.WriteLine("Unknown place: " & PlaceName)
            Return
        End If
        Dim TP = ModCalculateZmanim.NameToLocationProperties(PlaceName, Found(0)("Region").ToString, False, G.GetDtLocations, True)
        TP.nSummer = ModCivilDate.AutoSummerTime(G.DateToJulDay(Day.AddHours(12), TP.nTimeZone), TP)

        Dim HebrewDate As New cHebrewDate(Password)
        HebrewDate.HebDate = G.DateToHebDate(Day, TP.nTimeZone)
        Console.WriteLine("Place:       " & TP.EngName & " (" & TP.HebName & ")")
        Console.WriteLine("Civil date:  " & Day.ToString("yyyy-MM-dd"))
        Console.WriteLine("Hebrew date: " & HebrewDate.DateString(cLanguage.Hebrew) & " / " & HebrewDate.DateString(cLanguage.English))

        Dim Civil As New CSS.Civil_Date With {.Year = Day.Year, .Month = Day.Month, .Day = Day.Day, .Hours = 12}
        Dim SunTimes = G.Sunrise_Midday_Sunset_Strings(Civil, TP)
        Console.WriteLine("Sunrise:     " & SunTimes(0))
        Console.WriteLine("Midday:      " & SunTimes(1))
        Console.WriteLine("Sunset:      " & SunTimes(2))

        Console.WriteLine("Zmanim (" & Method & "):")
        ' The tables show standard time unless the caller chooses the clock; Auto follows the date.
        modDllPublics.SelDllClock = cClock.Auto
        Dim Table = G.Content_Daily_Times(Day, Method, TP, cLanguage.Hebrew)
        If Table IsNot Nothing Then
            For Each Row As DataRow In Table.Rows
                Console.WriteLine("  " & Row(1).ToString & "  " & Row(0).ToString)
            Next
        End If
    End Sub
End Module
