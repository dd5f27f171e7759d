''' <summary>
''' Computes Sun and Moon positions and event times as Julian days for places described by
''' CSS.PlaceProperties, with longitudes stored west-positive so that local hour angle is sidereal
''' time minus right ascension minus nLongitude. Times passed around are universal time, and each
''' position routine first adds DeltaT seconds (converted with /86400) to get dynamical time.
''' Set_Rise_JD is the main event path: it calls Transit_JD for the meridian crossing, uses
''' HoursAngle on the declination at that moment for a first guess, then refines it with
''' StarGeoAltitude. TkufaReal iterates SunLong toward multiples of 90 degrees, while TkufaRavAda
''' and TkufatShemuel step fixed year lengths. Sidereal, SunLong and DeltaT keep Static caches or
''' tables shared by every caller, and dtTemp and SelMoladotTimeMode are module-wide state.
''' </summary>
Module ModAstroFunction
    Const PI = 3.14159265358979
    Const PI2 = 6.28318530717958
    ''' <summary>
    ''' Degrees per radian.
    ''' </summary>
    Const rad = 57.29577951308238
    ''' <summary>
    ''' Mean month length in days.
    ''' </summary>
    Const MonthdaysNum As Double = 29.53059413580247
    Public Const Star_Sun = "Sun"
    Public Const Star_Moon = "Moon"
    ''' <summary>
    ''' Sentinel returned by HoursAngle when the body never reaches the asked altitude that day;
    ''' Set_Rise_JD tests for it with an exact match, so it must pass through unchanged.
    ''' </summary>
    Public Const NoSetting = 1.0E+89

    ''' <summary>
    ''' Rounding modes read by Set_Rise_JD; Next and Previos move the result to a whole minute, and
    ''' any other value other than Nearest leaves it unchanged.
    ''' </summary>
    Public Const Rounding_Next = "Next"
    Public Const Rounding_Previos = "Previos"
    Public Const Rounding_Nearest = "Nearest"

    ''' <summary>
    ''' Modes accepted by MoladotTimeHef; any value other than Tokachinsky is treated as Fixed.
    ''' </summary>
    Public Const Hef_Tokachinsky = "Tokachinsky"
    Public Const Hef_Fixed = "Fixed"
    ''' <summary>
    ''' Arabic-Indic digits zero to nine, so a digit's value is its index in the string.
    ''' </summary>
    Dim ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"
    ''' <summary>
    ''' Shared table that OldTransit_JD writes its iteration rows into when addRow is set, using
    ''' columns such as HD, AZn, Az Dfn, Vn, DFn and Tests.
    ''' </summary>
    Public dtTemp As New DataTable

    Public SelMoladotTimeMode As String = Hef_Fixed
    ''' <summary>
    ''' Returns a time offset in days. Tokachinsky mode gives how far the true solar transit over
    ''' place 0 falls before 12:00 local standard time on Jd's date, which changes through the year.
    ''' Any other mode returns a fixed 21 minutes, i.e. 21/1440 = 0.01458 day.
    ''' </summary>
    Public Function MoladotTimeHef(Jd As Double, MoladotTimeMode As String) As Double
        Dim nTransit As Double
        Dim ClockNoon As Double
        Dim nSY, nSM, nSD As Short
        Dim nSH As Double
        ' Always place 0, whatever place the caller works with; its nSummer is 0, so Transit_JD
        ' applies no summer offset here.
        Dim TP = PlaceDataByNumber(0)
        Select Case MoladotTimeMode
            Case Hef_Tokachinsky
                NJDTLD(Jd, TP.nTimeZone, 0, nSY, nSM, nSD, nSH)
                ' ClockNoon receives 12:00 local of the date of Jd.
                LDTNJD(ClockNoon, TP.nTimeZone, 0, nSY, nSM, nSD, 12)
                ' The search starts at clock noon, so the transit found is the one on the same
                ' local date.
                nTransit = Transit_JD(ClockNoon, TP, Star_Sun)
                ' Positive when the Sun crosses the meridian before 12:00 on the clock.
                Return ClockNoon - nTransit
            Case Else
                Return 1 / 24 / 60 * 21
        End Select
    End Function
    ''' <summary>
    ''' Parses one tab-separated place record. An empty string gives place 0. Otherwise at least ten
    ''' fields must be present, or indexing ss throws; numeric fields are converted implicitly from
    ''' text by the current culture. ConsiderHeightOnSunset and nSummer are not read from the
    ''' string.
    ''' </summary>
    Public Function Str_To_PlaceData(str As String) As CSS.PlaceProperties
        If str = "" Then
            Return PlaceDataByNumber(0)
        End If
        ' Field order: English name, Hebrew name, candle-lighting minutes, height, latitude,
        ' longitude, time zone, two fields that are read and dropped, region.
        Dim ss() As String = Split(str, vbTab)
        With Str_To_PlaceData
            .EngName = ss(0)
            .HebName = ss(1)
            .Candle_Light_Time = ss(2)
            .iHeight = ss(3)
            .nLatitude = ss(4)
            .nLongitude = ss(5)
            .nTimeZone = ss(6)
            Dim k As String = ss(7)
            k = ss(8)
            .sRegion = ss(9)
        End With

    End Function
    ''' <summary>
    ''' Builds a new place record from a fixed numbered list. Each call returns a fresh object with
    ''' the defaults below overwritten per case. Any number without its own case, 26 and negatives
    ''' included, falls to Case Else and gets a zero-coordinate place.
    ''' </summary>
    Public Function PlaceDataByNumber(N As Int16) As CSS.PlaceProperties
        Dim PP As New CSS.PlaceProperties
        ' Defaults for every case: height is ignored for sunset, candle lighting is 20 minutes and
        ' no summer offset is applied.
        PP.ConsiderHeightOnSunset = False
        PP.Candle_Light_Time = 20
        PP.nSummer = 0
        Select Case N
            Case 0
                PP.HebName = "ירושלים" : PP.EngName = "Jerusalem"
                PP.Candle_Light_Time = 40
                ' East longitudes are negative here (Jerusalem is 35.225 degrees east), matching
                ' the hour-angle formulas that subtract nLongitude.
                PP.nLongitude = -35.225
                PP.nLatitude = 31.785
                PP.nTimeZone = 2
                PP.iHeight = 800
                PP.sRegion = "Israel"
                ' Only places 0, 4 and 9 set this flag to True.
                PP.ConsiderHeightOnSunset = True
            Case 1
                PP.HebName = "פתח תקוה" : PP.EngName = "Petah Tiqwa"
                PP.Candle_Light_Time = 40
                PP.nLongitude = -34.888
                PP.nLatitude = 32.09
                PP.nTimeZone = 2
                PP.sRegion = "Israel"
                PP.iHeight = 0
            Case 2
                PP.HebName = "אופקים" : PP.EngName = "Ofakim"
                PP.Candle_Light_Time = 30
                PP.nLongitude = -34.617
                PP.nLatitude = 31.318
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 3
                PP.HebName = "אשדוד" : PP.EngName = "Ashdod"
                PP.Candle_Light_Time = 22
                PP.nLongitude = -34.646
                PP.nLatitude = 31.799
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 4
                PP.HebName = "ביתר עילית" : PP.EngName = "Beytar"
                PP.Candle_Light_Time = 40
                PP.nLongitude = -35.33
                PP.nLatitude = 31.64
                PP.nTimeZone = 2
                PP.iHeight = 800
                PP.sRegion = "Israel"
                PP.ConsiderHeightOnSunset = True
            Case 5
                PP.HebName = "בני ברק" : PP.EngName = "Bne Brak"
                PP.Candle_Light_Time = 22
                PP.nLongitude = -34.827
                PP.nLatitude = 32.086
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 6
                PP.HebName = "חיפה" : PP.EngName = "Haifa"
                PP.Candle_Light_Time = 30
                PP.nLongitude = -34.999
                PP.nLatitude = 32.813
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 7
                PP.HebName = "טבריה" : PP.EngName = "Tiberias"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -35.533
                PP.nLatitude = 32.792
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 8
                PP.HebName = "צפת" : PP.EngName = "Safed"
                PP.Candle_Light_Time = 30
                PP.nLongitude = -35.492
                PP.nLatitude = 32.963
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 9
                PP.HebName = "מודיעין עילית" : PP.EngName = "Modi'in"
                'Modi'in 31.9300 35.0470
                PP.Candle_Light_Time = 30
                PP.nLongitude = -35.047
                PP.nLatitude = 31.93
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
                PP.ConsiderHeightOnSunset = True
            Case 10
                PP.HebName = "אומן" : PP.EngName = "Uman'"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -30.234
                PP.nLatitude = 48.747
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Europe"
            Case 11
                PP.HebName = "אמסטרדם" : PP.EngName = "Amsterdam"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -4.893
                PP.nLatitude = 52.472
                PP.nTimeZone = 1
                PP.iHeight = 0
                PP.sRegion = "Europe"
            Case 12
                PP.HebName = "אנטוורפן" : PP.EngName = "Antwerp"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -4.417
                PP.nLatitude = 51.2
                PP.nTimeZone = 1
                PP.iHeight = 0
                PP.sRegion = "Europe"
            Case 13
                PP.HebName = "בואנוס איירס" : PP.EngName = "Buenos Aires"
                PP.Candle_Light_Time = 20
                ' Western-hemisphere places carry positive longitudes and southern ones negative
                ' latitudes, e.g. Buenos Aires 58.433 and -34.583.
                PP.nLongitude = 58.433
                PP.nLatitude = -34.583
                PP.nTimeZone = -3
                PP.sRegion = ""
                PP.iHeight = 0
            Case 14
                PP.HebName = "הונג קונג" : PP.EngName = "Hong Kong"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -114.249
                PP.nLatitude = 22.25
                PP.nTimeZone = 8
                PP.iHeight = 0
                PP.sRegion = ""
            Case 15
                PP.HebName = "טורונטו" : PP.EngName = "Toronto"
                PP.Candle_Light_Time = 20
                PP.nLongitude = 79.438
                PP.nLatitude = 43.683
                PP.nTimeZone = -5
                PP.iHeight = 0
                PP.sRegion = "Canada"
            Case 16
                PP.HebName = "יוהנסבורג" : PP.EngName = "Johannesburg"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -28.188
                PP.nLatitude = -26.3
                PP.nTimeZone = 2
                PP.iHeight = 1655
                PP.sRegion = ""
            Case 17
                PP.HebName = "לונדון" : PP.EngName = "London"
                PP.Candle_Light_Time = 20
                PP.nLongitude = 0.1
                PP.nLatitude = 51.52
                PP.nTimeZone = 0
                PP.iHeight = 0
                PP.sRegion = "Europe"
            Case 18
                PP.HebName = "מונטריאול" : PP.EngName = "Montreal"
                PP.Candle_Light_Time = 20
                PP.nLongitude = 73.623
                PP.nLatitude = 45.467
                PP.nTimeZone = -5
                PP.iHeight = 0
                PP.sRegion = "US"
            Case 19
                PP.HebName = "מקסיקו סיטי" : PP.EngName = "Mexico City"
                ' 19.45 98.95
                PP.Candle_Light_Time = 20
                PP.nLongitude = 98.95
                PP.nLatitude = 19.45
                PP.nTimeZone = -6
                PP.iHeight = 0
                PP.sRegion = ""
            Case 20
                PP.HebName = "ניו יורק" : PP.EngName = "New York"
                PP.Candle_Light_Time = 20
                PP.nLongitude = 73.949
                PP.nLatitude = 40.833
                PP.nTimeZone = -5
                PP.iHeight = 0
                PP.sRegion = "US"
            Case 21
                PP.HebName = "סאן פאולו" : PP.EngName = "San Paulo"
                PP.Candle_Light_Time = 20
                PP.nLongitude = 46.667
                PP.nLatitude = -23.6
                PP.nTimeZone = -3
                PP.iHeight = 790
                PP.sRegion = ""
            Case 22
                PP.HebName = "פריס" : PP.EngName = "Paris"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -2.333
                PP.nLatitude = 48.833
                PP.nTimeZone = 1
                PP.iHeight = 0
                PP.sRegion = "Europe"
            Case 23
                PP.HebName = "ציריך" : PP.EngName = "Zurich"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -8.563
                PP.nLatitude = 47.367
                PP.nTimeZone = 1
                PP.iHeight = 0
                PP.sRegion = "Europe"
            Case 24
                PP.HebName = "שיקאגו" : PP.EngName = "Chicago"
                PP.Candle_Light_Time = 20
                PP.nLongitude = 87.634
                PP.nLatitude = 41.899
                PP.nTimeZone = -6
                PP.iHeight = 0
                PP.sRegion = "US"
            Case 25
                PP.HebName = "באר שבע" : PP.EngName = "Beer Sheva"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -34.794
                PP.nLatitude = 31.249
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 27
                PP.HebName = "תל אביב" : PP.EngName = "Tel Aviv"
                PP.Candle_Light_Time = 22
                PP.nLongitude = -34.775
                PP.nLatitude = 32.063
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 28
                PP.HebName = "אילת" : PP.EngName = "Eilat"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -34.96
                PP.nLatitude = 29.55
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 29
                PP.HebName = "מירון" : PP.EngName = "Miron"
                PP.Candle_Light_Time = 20
                PP.nLongitude = -35.44
                PP.nLatitude = 32.98
                PP.nTimeZone = 2
                PP.iHeight = 0
                PP.sRegion = "Israel"
            Case 30
                PP.HebName = "פנמה" : PP.EngName = "Panama"
                PP.Candle_Light_Time = 20
                PP.nLongitude = 79.93
                PP.nLatitude = 9.91
                PP.nTimeZone = -5
                PP.iHeight = 0
                PP.sRegion = "Else"
            ' Placeholder for unlisted numbers; zero longitude, latitude and zone with region
            ' Israel.
            Case Else
                PP.HebName = "מקום חדש" : PP.EngName = "New Place"
                PP.Candle_Light_Time = 20
                PP.nLongitude = 0
                PP.nLatitude = 0
                PP.nTimeZone = 0
                PP.iHeight = 0
                PP.sRegion = "Israel"
        End Select
        Return PP
    End Function
    ''' <summary>
    ''' Lowers the base horizon angle by the dip of the horizon for the place's height, 0.0353 times
    ''' the square root of the height in degrees. For Jerusalem's 800 m, sqrt(800) = 28.28 gives
    ''' 0.998 degrees, so a base of -0.833 becomes about -1.83. Math.Abs makes a negative height dip
    ''' the same as a positive one.
    ''' </summary>
    Public Function SunAngleOnSettingOrRising(TP As CSS.PlaceProperties, ConsiderHeight As Boolean, BaseAngle As Single) As Single

        If ConsiderHeight Then
            Dim AngleDiff As Single = 0.0353 * Math.Sqrt(Math.Abs(TP.iHeight))
            Return BaseAngle - AngleDiff
        Else
            Return BaseAngle
        End If
    End Function
    ''' <summary>
    ''' Returns TT minus UT in seconds for the year holding JD. A Static table of even years 1620 to
    ''' 2010 is filled on the first call, and polynomials cover years outside it.
    ''' </summary>
    Public Function DeltaT(JD As Double) As Single
        Static nt(2010) As Single
        Static nD As Int16
        Static Y, nM As Int16
        Static nH As Single, T As Single
        ' A zero at 1620 marks the table as not yet filled; it is filled once and kept for the
        ' life of the program.
        If nt(1620) = 0 Then
            nt(1620) = 121 : nt(1622) = 112 : nt(1624) = 103 : nt(1626) = 95 : nt(1628) = 88 : nt(1630) = 82
            nt(1632) = 77 : nt(1634) = 72 : nt(1636) = 68 : nt(1638) = 63 : nt(1640) = 60 : nt(1642) = 56
            nt(1644) = 53 : nt(1646) = 51 : nt(1648) = 48 : nt(1650) = 46 : nt(1652) = 44 : nt(1654) = 42 : nt(1656) = 40 : nt(1658) = 38
            nt(1660) = 35 : nt(1662) = 33 : nt(1664) = 31 : nt(1666) = 29 : nt(1668) = 26 : nt(1670) = 24 : nt(1672) = 22 : nt(1674) = 20 : nt(1676) = 18 : nt(1678) = 16
            nt(1680) = 14 : nt(1682) = 12 : nt(1684) = 11 : nt(1686) = 10 : nt(1688) = 9 : nt(1690) = 8 : nt(1692) = 7 : nt(1694) = 7 : nt(1696) = 7 : nt(1698) = 7
            nt(1700) = 7 : nt(1702) = 7 : nt(1704) = 8 : nt(1706) = 8 : nt(1708) = 9 : nt(1710) = 9 : nt(1712) = 9 : nt(1714) = 9 : nt(1716) = 9 : nt(1718) = 10 : nt(1720) = 10
            nt(1722) = 10 : nt(1724) = 10 : nt(1726) = 10 : nt(1728) = 10 : nt(1730) = 10 : nt(1732) = 10 : nt(1734) = 11 : nt(1736) = 11 : nt(1738) = 11
            nt(1740) = 11 : nt(1742) = 11 : nt(1744) = 12 : nt(1746) = 12 : nt(1748) = 12 : nt(1750) = 12 : nt(1752) = 13 : nt(1754) = 13 : nt(1756) = 13
            nt(1758) = 14 : nt(1760) = 14 : nt(1762) = 14 : nt(1764) = 14 : nt(1766) = 15 : nt(1768) = 15 : nt(1770) = 15 : nt(1772) = 15 : nt(1774) = 15 : nt(1776) = 16
            nt(1778) = 16 : nt(1780) = 16 : nt(1782) = 16 : nt(1784) = 16 : nt(1786) = 16 : nt(1788) = 16 : nt(1790) = 16 : nt(1792) = 15 : nt(1794) = 15
            nt(1796) = 14 : nt(1798) = 13 : nt(1800) = 13.1 : nt(1802) = 12.5 : nt(1804) = 12.2 : nt(1806) = 12 : nt(1808) = 12 : nt(1810) = 12 : nt(1812) = 12 : nt(1814) = 12
            nt(1816) = 12 : nt(1818) = 11.9 : nt(1820) = 11.6 : nt(1822) = 11 : nt(1824) = 10.2 : nt(1826) = 9.2 : nt(1828) = 8.2 : nt(1830) = 7.1 : nt(1832) = 6.2
            nt(1834) = 5.6 : nt(1836) = 5.4 : nt(1838) = 5.3 : nt(1840) = 5.4 : nt(1842) = 5.6 : nt(1844) = 5.9 : nt(1846) = 6.2 : nt(1848) = 6.5 : nt(1850) = 6.8
            nt(1852) = 7.1 : nt(1854) = 7.3 : nt(1856) = 7.5 : nt(1858) = 7.6 : nt(1860) = 7.7 : nt(1862) = 7.3 : nt(1864) = 6.2 : nt(1866) = 5.2 : nt(1868) = 2.7
            nt(1870) = 1.4 : nt(1872) = -1.2 : nt(1874) = -2.8 : nt(1876) = -3.8 : nt(1878) = -4.8 : nt(1880) = -5.5
            nt(1882) = -5.3 : nt(1884) = -5.6 : nt(1886) = -5.7 : nt(1888) = -5.9
            nt(1890) = -6 : nt(1892) = -6.3 : nt(1894) = -6.5 : nt(1896) = -6.2 : nt(1898) = -4.7
            nt(1900) = -2.8 : nt(1902) = -0.1 : nt(1904) = 2.6 : nt(1906) = 5.3 : nt(1908) = 7.7 : nt(1910) = 10.4 : nt(1912) = 13.3 : nt(1914) = 16 : nt(1916) = 18.2 : nt(1918) = 20.2
            nt(1920) = 21.1 : nt(1922) = 22.4 : nt(1924) = 23.5 : nt(1926) = 23.8 : nt(1928) = 24.3 : nt(1930) = 24 : nt(1932) = 23.9 : nt(1934) = 23.9 : nt(1936) = 23.7 : nt(1938) = 24
            nt(1940) = 24.3 : nt(1942) = 25.3 : nt(1944) = 26.2 : nt(1946) = 27.3 : nt(1948) = 28.2 : nt(1950) = 29.1
            nt(1952) = 30 : nt(1954) = 30.7 : nt(1956) = 31.4 : nt(1958) = 32.2 : nt(1960) = 33.1
            nt(1962) = 34 : nt(1964) = 35 : nt(1966) = 36.5 : nt(1968) = 38.3
            nt(1970) = 40.2 : nt(1972) = 42.2 : nt(1974) = 44.5 : nt(1976) = 46.5 : nt(1978) = 48.5
            nt(1980) = 50.5 : nt(1982) = 52.2 : nt(1984) = 53.8 : nt(1986) = 54.9 : nt(1988) = 55.8
            nt(1990) = 56.9 : nt(1992) = 58.3 : nt(1994) = 60 : nt(1996) = 61.6
            nt(1998) = 63 : nt(2000) = 65 : nt(2002) = 64.3 : nt(2004) = 65.8 : nt(2006) = 67 : nt(2008) = 68 : nt(2010) = 65.8
        End If
        ' Guards the sentinel values such as NoSetting (1e89), which would otherwise be turned
        ' into an impossible date.
        If Math.Abs(JD) > 1.0E+20 Then
            DeltaT = 0
            Exit Function
        End If
        ' Zone 0 and no summer offset: the year comes straight from the UT date.
        NJDTLD(JD, 0, 0, Y, nM, nD, nH)
        ' T is centuries from 2000, e.g. year 1900 gives -1.
        T = (Y - 2000) / 100
        Select Case Y
            ' Year 0 gives T = -20: 2177 - 9940 + 17640 = 9877 seconds.
            Case Is < 948
                DeltaT = 2177 + 497 * T + 44.1 * T ^ 2
                Exit Function
            Case 948 To 1619, Is > 2020
                DeltaT = 102 + 102 * T + 25.3 * T ^ 2
                ' Only years above 2020 reach this line. For 2050, T = 0.5 gives 102 + 51 + 6.325
                ' = 159.3, and 0.37 * (2050 - 2100) = -18.5, giving 140.8 seconds.
                If Y > 2010 Then DeltaT = DeltaT + 0.37 * (Y - 2100)
                Exit Function
            ' Fixed values for 2008 to 2020 take precedence over the table, so the table's 2008
            ' and 2010 entries are not reached.
            Case 2008
                DeltaT = 65.62
                Exit Function
            Case 2009 To 2011
                DeltaT = 67
                Exit Function
            Case 2012 To 2013
                DeltaT = 67.0258
                Exit Function
            Case 2014 To 2015
                DeltaT = 67.0258
                Exit Function
            Case 2016 To 2017
                DeltaT = 70
                Exit Function
            Case 2018 To 2020
                DeltaT = 71
                Exit Function
            ' Reached only for years 1620 to 2007. Odd years average the two even neighbours: 1621
            ' gives (121 + 112) / 2 = 116.5 and 2007 gives (68 + 67) / 2 = 67.5.
            Case Else
                If (Y Mod 2) = 0 Then         ' if even 2 year average
                    DeltaT = nt(Y)
                Else
                    DeltaT = (nt(Y + 1) + nt(Y - 1)) / 2
                End If
                Exit Function
        End Select
    End Function
    ''' <summary>
    ''' Hour angle is folded into -180..180 so its sign tells east from west. The arctangent gives
    ''' -90..90 measured from south; adding 180 turns it into an azimuth from north, and the two
    ''' checks move it to the half that matches the side of the meridian: afternoon (positive) ends
    ''' at 180 or more, morning at 180 or less. At HA = 0 with the body south of the zenith,
    ''' arctangent of 0 plus 180 gives 180, due south. The result goes through a Single, so it
    ''' carries about seven significant digits.
    ''' </summary>
    Public Function Azimuth(HourAngle As Double, Declination As Double, PlaceLatitude As Single) As Double
        HourAngle = Fnw360(HourAngle)
        If HourAngle > 180 Then HourAngle = HourAngle - 360
        Dim Lengan As Single = ArcTangent(Sine(HourAngle) / (Cosine(HourAngle) * Sine(PlaceLatitude + 1.0E-50) - Tangent(Declination) * Cosine(PlaceLatitude)))
        Lengan = Lengan + 180
        If HourAngle < 0 And Lengan > 180 Then Lengan = Lengan - 180
        If HourAngle > 0 And Lengan < 180 Then Lengan = Lengan + 180
        Return Lengan
        '<<< This function gives the Azimuth of the Sun or Star, where
        'Azimuth 0-North,90-East, 180-South and 360-West
        'whereas HourAngle 0-S, 90-W, 180-N, 270- E

    End Function
    ''' <summary>
    ''' Standard spherical formula for geometric altitude; no refraction or parallax. All angles are
    ''' in degrees.
    ''' </summary>
    Public Function Altitude(HourAngle As Double, Declination As Double, PlaceLatitude As Single) As Double
        Return ArcSine(Sine(PlaceLatitude) * Sine(Declination) + Cosine(PlaceLatitude) * Cosine(Declination) * Cosine(HourAngle))
    End Function
    ''' <summary>
    ''' Finds the meridian crossing by searching for azimuth 180 instead of hour angle zero. It
    ''' starts at local noon, and for the Moon it shifts later by 48 minutes per day since the
    ''' molad. It steps forward half an hour until the azimuth is within 10 degrees of 180, then
    ''' takes up to eight secant steps. When Password_Is_True is false, SelJD is returned unchanged.
    ''' </summary>
    Public Function OldTransit_JD(SelJD As Double, TP As CSS.PlaceProperties, StarName As String, Optional ByVal addRow As Boolean = False) As Double
        addRow = False
        Dim dt As DataTable = dtTemp
        If addRow Then dt.Rows.Add()
        If addRow Then dt.Rows(dt.Rows.Count - 1)("HD") = JdToHebDate(SelJD, TP.nTimeZone + TP.nSummer).Day
        If Not Password_Is_True Then Return SelJD
        Dim nSY, nSM, nSD As Short
        Dim nSH As Single
        NJDTLD(SelJD, TP.nTimeZone, TP.nSummer, nSY, nSM, nSD, nSH)
        Dim SeL_I As Int16 = 1
        ' Moves to 12:00 local time on the same date; with nSH = 9.5 this adds 2.5 hours.
        Dim MyJd As Double = SelJD + (12 - nSH) / 24
        Select Case StarName
            Case Star_Sun 'correct for Sun
                MyJd = MyJd
            Case Star_Moon 'find correction for moon
                Dim EreBMolad As Integer = 3
                Dim MyHD As CSS.Hebrew_Date = JdToHebDate(SelJD, TP.nTimeZone + TP.nSummer)
                Dim MyHD1 As CSS.Hebrew_Date = HebrewDate(MyHD.Year, MyHD.Month, EreBMolad, 12)
                Dim JD1 As Double = HebDateToJd(MyHD1, TP.nTimeZone)
                Dim MoladUT As Double = Molad(JD1, "Molad") - DeltaT(JD1) / 86400
                Dim MoladDiff As Single = (HebDateToJd(MyHD, TP.nTimeZone) - MoladUT)
                ' 48 minutes per elapsed day, expressed in days.
                MyJd = MyJd + MoladDiff * 48 / 60 / 24
        End Select
        Select Case StarName
            Case Star_Sun : SeL_I = 8
            Case Star_Moon : SeL_I = 8
        End Select
        Dim Lengan As Double
        Dim sAZ As Double
        Lengan = StarAzimuth(MyJd, TP, StarName)
        ' Runs while the azimuth is 170 or less, i.e. the body is still well east of the meridian.
        Do While 180 - Lengan >= 10
            MyJd += 30 / 60 / 24
            Lengan = StarAzimuth(MyJd, TP, StarName)
        Loop
        For I As Short = 1 To SeL_I
            Lengan = StarAzimuth(MyJd, TP, StarName)
            If addRow Then dt.Rows(dt.Rows.Count - 1)("AZ" & I.ToString) = Format(Lengan, "####.###")
            Dim DF As Double = Lengan - 180
            If addRow Then dt.Rows(dt.Rows.Count - 1)("Az Df" & I.ToString) = Format(DF, "####.###")
            ' Stops at 0.001 degree for the Sun and 0.01 degree for the Moon.
            If Math.Abs(DF) < 0.001 And StarName = Star_Sun Then Exit For
            If Math.Abs(DF) < 1 / 100 And StarName = Star_Moon Then Exit For
            Dim LimitAzRange As Double = 30
            ' A lunar azimuth more than 30 degrees off is brought across the meridian in
            ' ten-minute steps first, so the one-second slope below is measured close to the
            ' crossing.
            If Math.Abs(DF) > LimitAzRange And StarName = Star_Moon Then
                ReduceDiff(MyJd, DF, TP)
            End If
            ' The probe second is taken toward 180, and multiplying by Sign turns it back into the
            ' forward rate. V is therefore degrees per second of forward time in both cases, and
            ' DF / V is the error in seconds.
            Dim Sign As Int16 = -1 : If DF < 0 Then Sign = 1
            sAZ = StarAzimuth(MyJd + Sign * 1 / 3600 / 24, TP, StarName)
            Dim V As Double = Sign * (sAZ - Lengan) / 1
            If addRow Then dt.Rows(dt.Rows.Count - 1)("V" & I.ToString) = Format(V * 1000, "####.#")
            Dim EreDiff As Double = DF / V
            If addRow Then dt.Rows(dt.Rows.Count - 1)("DF" & I.ToString) = Format(EreDiff, "####.#")
            If addRow Then dt.Rows(dt.Rows.Count - 1)("Tests") = I
            MyJd = MyJd - EreDiff / 3600 / 24

            ' For the Moon, a correction under one minute is accepted.
            If Math.Abs(EreDiff) < 60 And StarName = Star_Moon Then Exit For

        Next I
        Return MyJd
    End Function
    ''' <summary>
    ''' Finds the meridian crossing nearest the asked date by driving the local hour angle to zero.
    ''' Up to eight Newton steps use the sidereal rate of 360.9856473 degrees per day. For the Moon,
    ''' a crossing that lands on another local date is replaced by the neighbouring one.
    ''' </summary>
    Public Function Transit_JD(SelJD As Double, TP As CSS.PlaceProperties, StarName As String, Optional ByVal addRow As Boolean = False) As Double
        Dim nSY, nSM, nSD As Short
        Dim nSH As Single
        ' The 1e-6 hour nudge, as in DateToJD, keeps an exact local midnight on its own date.
        NJDTLD(SelJD + 0.000001 / 24, TP.nTimeZone, TP.nSummer, nSY, nSM, nSD, nSH)
        Dim SeL_I As Int16 = 2
        ' Starts at 12:00 local time (zone plus summer) of SelJD's date.
        Dim MyJd As Double = SelJD + (12 - nSH) / 24
        Select Case StarName
            Case Star_Sun 'correct for Sun
            Case Star_Moon 'find correction for moon
                Dim EreBMolad As Integer = 3
                Dim MyHD As CSS.Hebrew_Date = JdToHebDate(SelJD, TP.nTimeZone + TP.nSummer)
                ' The molad is taken from the 3rd of the current Hebrew month at hour 12. MoladUT is
                ' that molad less DeltaT seconds, and MoladDiff is the days from it to the
                ' selected date.
                Dim MyHD1 As CSS.Hebrew_Date = HebrewDate(MyHD.Year, MyHD.Month, EreBMolad, 12)
                Dim JD1 As Double = HebDateToJd(MyHD1, TP.nTimeZone)
                Dim MoladUT As Double = Molad(JD1, "Molad") - DeltaT(JD1) / 86400
                Dim MoladDiff As Single = (HebDateToJd(MyHD, TP.nTimeZone) - MoladUT)
                ' The Moon transits about 48 minutes later each day, so the noon guess moves 48
                ' minutes for each day since the molad, taken within the day asked. Ten days after
                ' it, the start is about 20:00; twenty days after it, about 04:00.
                MyJd = SelJD + (FNW24(12 + MoladDiff * 48 / 60) - nSH) / 24
        End Select
        Select Case StarName
            Case Star_Sun : SeL_I = 8
            Case Star_Moon : SeL_I = 8
        End Select
        Dim Lm As Single
        Dim Lg As Double
        ' DeltaT is taken once at the starting guess and reused. Positions are evaluated in
        ' dynamical time Lg, while Sidereal gets the UT value.
        Dim LDelta As Single = DeltaT(MyJd) / 86400
        Dim DayShift As Short = 0, FirstFound As Double
NeighbourTransit:
        ' Each pass converts the residual hour angle to days. An Lm of 15 degrees moves the time
        ' back 15 / 360.9856 = 0.0416 day, about 60 minutes. The Moon's right ascension keeps
        ' moving, so several passes are needed; they stop once the step is under one second.
        For J As Short = 1 To SeL_I
            Lg = MyJd + LDelta
            Select Case StarName
                Case Star_Sun : Lm = Fnw360(Sidereal(MyJd) - SunRightAscension(Lg) - TP.nLongitude)
                Case Star_Moon : Lm = Fnw360(Sidereal(MyJd) - MoonRightAscension(Lg) - TP.nLongitude)
            End Select
            ' Folds into -180..180 so the step goes to the nearest crossing rather than one almost
            ' a day away.
            If Lm > 180 Then Lm -= 360
            Dim StepDays As Single = Math.Abs(Lm / 360.9856473)
            If StepDays < 1 / 86400 Then Exit For
            MyJd = MyJd - Lm / 360.9856473
        Next J
        ' A moon's transit on another date than the one asked gives way to the one a lunar day
        ' toward that date; where that date has none, the next transit stands.
        If StarName = Star_Moon And DayShift = 0 Then
            ' DayShift is +1 when the found transit is before the asked local date and -1 when it
            ' is after. The next try starts about 1.035 days, one lunar day, away in that
            ' direction, and GoTo reruns the loop with J reset. On the second pass only a shift of
            ' -1 that overshoots back before the date is undone, restoring FirstFound.
            DayShift = Math.Sign(LocalDayNumber(SelJD, TP) - LocalDayNumber(MyJd, TP)) : FirstFound = MyJd
            If DayShift <> 0 Then MyJd += DayShift * 1.035 : GoTo NeighbourTransit
        ElseIf DayShift = -1 And LocalDayNumber(MyJd, TP) < LocalDayNumber(SelJD, TP) Then
            MyJd = FirstFound
        End If
        Return MyJd
    End Function
    ''' <summary>
    ''' The local civil day number of JD at the place, with the 1e-6 hour nudge that keeps an exact
    ''' local midnight on its own date.
    ''' </summary>
    Private Function LocalDayNumber(JD As Double, TP As CSS.PlaceProperties) As Double
        ' JD days begin at noon, so adding 0.5 plus the zone offset in days makes Int step at
        ' local midnight; JD 2460000.4 with offset 2 h gives 2460000.983, day 2460000.
        Return Int(JD + 0.000001 / 24 + 0.5 + Tz_Sm(TP) / 24)
    End Function
    ''' <summary>
    ''' Moves the Moon time in ten-minute steps toward the meridian, backward when the azimuth is
    ''' past 180 and forward otherwise, until the azimuth crosses 180. It then returns the new time
    ''' and the new azimuth difference through the ByRef parameters.
    ''' </summary>
    Private Sub ReduceDiff(ByRef JD As Double, ByRef Azimuth_Diff As Double, TP As CSS.PlaceProperties)
        Dim StepMinutes As Int16
        Dim Az As Double
        Dim Crossed As Boolean = False
        If Azimuth_Diff > 0 Then StepMinutes = -10 Else StepMinutes = 10
        Do
            JD = JD + StepMinutes / 60 / 24
            Az = StarAzimuth(JD, TP, Star_Moon)
            If StepMinutes < 0 Then
                Crossed = Az < 180
            Else
                Crossed = Az > 180
            End If
        Loop Until Crossed
        Azimuth_Diff = Az - 180
    End Sub

    ''' <summary>
    ''' Returns a Julian day for season num of Hebrew year Hy from a fixed year length. The start
    ''' epoch is pulled back half a year, and then whole years plus num quarter-years are added.
    ''' With Hy = 1 and num = 0 the quarter is 91.3117 days, giving 348174.1667 - 182.6234 =
    ''' 347991.5433. num is not limited to 0..3 and extends linearly.
    ''' </summary>
    Public Function TkufaRavAda(Hy As Integer, num As Integer)
        Const QuarterTekupah As Double = 365.2468222059779
        Const TekupahStartingJulian As Double = 348174.166666667

        Dim QuarterDif As Double = QuarterTekupah / 4
        Dim JulianFiveYears As Double = TekupahStartingJulian - QuarterDif * 2
        Dim JulianYear As Double = JulianFiveYears + (Hy - 1) * QuarterTekupah
        Return JulianYear + num * QuarterDif
    End Function
    ''' <summary>
    ''' Same layout as TkufaRavAda with a year of exactly 365.25 days, so each season is 91.3125
    ''' days (91 days 7.5 hours) after the previous one, from a different epoch.
    ''' </summary>
    Public Function TkufatShemuel(Hy As Short, Num As Short) As Double
        Const QuarterTekupah As Double = 365.25
        Const QuarterDif As Double = QuarterTekupah / 4
        Const TekupahStartingJulian As Double = 348167.166666667
        Dim JulianFiveYears As Double = TekupahStartingJulian - QuarterDif * 2
        Dim JulianYear As Double = JulianFiveYears + (Hy - 1) * QuarterTekupah
        Return JulianYear + Num * QuarterDif
    End Function

    ''' <summary>
    ''' Finds the UT Julian day when the Sun's longitude reaches num * 90 degrees: 0 for March, 1
    ''' for June, 2 for September, 3 for December. The start is noon local time on the 20th of that
    ''' month.
    ''' </summary>
    Public Function TkufaReal(Lyear As Short, num As Int32, TP As CSS.PlaceProperties) As Double
        Dim TkufaET, SunLon As Double
        Dim cd1 As CSS.Civil_Date
        Select Case num
            Case 0 : cd1 = CivilDate(Lyear, 3, 20, 12)
            Case 1 : cd1 = CivilDate(Lyear, 6, 20, 12)
            Case 2 : cd1 = CivilDate(Lyear, 9, 20, 12)
            Case 3 : cd1 = CivilDate(Lyear, 12, 20, 12)
        End Select
        Dim StartUT As Double = CivilDateToJD(cd1, TP.nSummer + TP.nTimeZone)
        ' The iteration runs in dynamical time because SunLong is evaluated there.
        TkufaET = StartUT + DeltaT(StartUT) / 86400
        Do
            SunLon = SunLong(TkufaET)
            ' Near the March point the longitude sits just below 360; 359.9 becomes -0.1 so the
            ' difference to the target 0 is small.
            If SunLon > 300 Then SunLon = SunLon - 360
            Dim LonDiff As Double = SunLon - Fnw360(num * 90)
            ' Divides by the mean solar motion in degrees per day; a difference of 0.5 degree
            ' moves the time by 0.507 day.
            TkufaET = TkufaET - LonDiff / 0.98564743
            ' Exits when the longitude error is at most 1/86400 degree.
            If Math.Abs(LonDiff) <= 1 / 86400 Then Exit Do
        Loop
        ' Converts back to UT using the DeltaT of the starting date, not of the result.
        Return TkufaET - DeltaT(StartUT) / 86400
    End Function
    ''' <summary>
    ''' Returns the UT Julian day when the body's geometric altitude equals Set_Rise_Angle on the
    ''' setting or rising side of the transit. The steps are: transit, then hour angle from the
    ''' declination at transit, then up to five Newton steps on altitude. For the Moon a
    ''' neighbouring-day retry follows, and finally optional rounding to a whole minute.
    ''' Set_Rise_Angle must already include refraction, semidiameter and any height dip, since
    ''' StarGeoAltitude has none of them.
    ''' </summary>
    Public Function Set_Rise_JD(selJD As Double, TP As CSS.PlaceProperties, StarName As String, Set_Rise_Angle As Single, SettingOrRising As String, Optional selRounding As String = Rounding_Nearest) As Double
        Dim SelIter As Short = 1
        Dim TransitJd As Double = Transit_JD(selJD, TP, StarName)
        Dim DayShift As Short = 0, FirstFound As Double
NeighbourTransit:
        ' Declination is taken in dynamical time at the transit.
        Dim JD1 As Double = TransitJd + DeltaT(TransitJd) / 86400

        If Not Password_Is_True Then Return selJD

        Dim Dc As Double
        Dim Hour_Angle As Double
        Select Case StarName
            Case Star_Sun : Dc = SunDeclination(JD1)
            Case Star_Moon : Dc = MoonDeclination(JD1)
        End Select

        ' Height 0: no dip is added here, so height has to be folded into Set_Rise_Angle by the
        ' caller.
        Hour_Angle = HoursAngle(Dc, TP.nLatitude, Set_Rise_Angle, 0)
        ' When the body never reaches the angle, the result depends on
        ' Return_Midnight_If_No_Setting. If it is set, the time 12 hours from the transit is
        ' returned; otherwise the NoSetting sentinel is returned.
        Select Case Hour_Angle
            Case NoSetting
                If Return_Midnight_If_No_Setting Then
                    Select Case SettingOrRising
                        Case "Setting" : Return TransitJd + 12 / 24
                        Case "Rising" : Return TransitJd - 12 / 24
                    End Select
                Else
                    Return NoSetting
                End If
        End Select

        Select Case SettingOrRising
            ' Degrees of hour angle become days at 360 per day; 90 degrees gives 0.25 day, six
            ' hours. The small error from using 360 is removed by the iteration.
            Case "Setting" : TransitJd = TransitJd + Hour_Angle / 360
            Case "Rising" : TransitJd = TransitJd - Hour_Angle / 360
        End Select
        Select Case StarName
            Case Star_Sun : SelIter = 5
            Case Star_Moon : SelIter = 5
        End Select
        For I As Short = 1 To SelIter
            Dim Geo_Altitude_1 As Double = StarGeoAltitude(TransitJd, TP, StarName)
            Dim Geo_Altitude_2 As Double = StarGeoAltitude(TransitJd + 1 / 86400, TP, StarName)
            Dim Dr As Double = Geo_Altitude_2 - Geo_Altitude_1
            Dim Da As Double = Set_Rise_Angle - Geo_Altitude_1
            ' Dp is the time in seconds needed to close the altitude gap, using the slope over one
            ' second; steps stop when it is under half a second.
            Dim Dp As Double = Da / Dr
            If Math.Abs(Dp) < 1 / 2 Then Exit For
            Select Case SettingOrRising
                ' Both cases add Dp, because its sign already carries the direction.
                Case "Setting" : TransitJd = TransitJd + Dp / 3600 / 24
                Case "Rising" : TransitJd = TransitJd + Dp / 3600 / 24
            End Select
        Next I
        ' A moon's rise found on the date before the one asked is taken from the next day's
        ' transit, and a set found on the date after from the previous day's; where the date asked
        ' has none, the next one stands.
        If StarName = Star_Moon And DayShift = 0 Then
            DayShift = Math.Sign(LocalDayNumber(selJD, TP) - LocalDayNumber(TransitJd, TP)) : FirstFound = TransitJd
            ' The transit of the neighbouring date is fetched and the hour-angle guess and
            ' iteration are redone.
            If DayShift <> 0 Then TransitJd = Transit_JD(selJD + DayShift, TP, StarName) : GoTo NeighbourTransit
        ElseIf DayShift = -1 And LocalDayNumber(TransitJd, TP) < LocalDayNumber(selJD, TP) Then
            TransitJd = FirstFound
        End If
        ' Fnw1 is used for the fractional day, from which nSecond is the seconds within the
        ' current minute. Whole minutes are unaffected by the noon start of Julian days. At 37 s,
        ' Next adds 23 s and Previos subtracts 37 s; at exactly 0 s, Next still adds a full
        ' minute.
        If selRounding <> Rounding_Nearest Then
            Dim nJd As Single = Fnw1(TransitJd)
            Dim nSecond As Single = nJd * 24 * 60 * 60
            nSecond = nSecond Mod 60
            Select Case selRounding
                Case Rounding_Next
                    TransitJd = TransitJd + (60 - nSecond) / 3600 / 24
                Case Rounding_Previos
                    TransitJd = TransitJd - (nSecond) / 3600 / 24
            End Select
        End If
        Return TransitJd
    End Function
    ''' <summary>
    ''' Computes transit, rising and setting for UT's local date by interpolating over three days.
    ''' It finds fractions of a day m0 (transit), m1 (rising) and m2 (setting) from the local
    ''' midnight tbefore, and corrects each twice. When the body does not rise or set, only the
    ''' transit is computed and the rising and setting outputs get NoSetting.
    ''' </summary>
    Public Sub OLdRisingTransitSettingOLd(UT As Double, TP As CSS.PlaceProperties, ByRef UTsetting As Double, ByRef UTrising As Double, ByRef UTtransit As Double, Mode As String, RiseSetAltitude As Single)
        If Not Password_Is_True Then Return
        Dim RaInterp, DecInterp, Ra0, Ra1, Ra2, Dec0, Dec1, Dec2 As Double
        Dim M0(2), T0, Q, B, Alt As Double
        Dim S0, SP, H0 As Double
        Dim i, count, N, nSY, nSM, nSD As Short
        Dim nSH As Single
        Dim TT = UT + DeltaT(UT) / 86400
        Select Case Mode
            Case Star_Sun : H0 = RiseSetAltitude
            ' For the Moon, the target altitude depends on its horizontal parallax: 0.7275 times
            ' parallax minus 0.5667.
            Case Star_Moon : H0 = 0.7275 * MoonParallax(TT, TP) - 0.5667
            Case "Stars" : H0 = -0.5667
        End Select
        ' TZero is local midnight of the TT date, the centre of the three sampled days.
        NJDTLD(TT, TP.nTimeZone, 0, nSY, nSM, nSD, nSH)
        Dim TZero As Double
        LDTNJD(TZero, TP.nTimeZone, 0, nSY, nSM, nSD, 0)

        NJDTLD(UT, TP.nTimeZone, 0, nSY, nSM, nSD, nSH)
        Dim tbefore As Double
        ' tbefore is local midnight of the UT date; all three results are offsets from it.
        LDTNJD(tbefore, TP.nTimeZone, 0, nSY, nSM, nSD, 0)
        Dim GST0 As Double = Sidereal(tbefore)
        Select Case Mode
            Case Star_Sun
                Ra0 = SunRightAscension(TZero - 1)
                Ra1 = SunRightAscension(TZero)
                Ra2 = SunRightAscension(TZero + 1)
                Dec0 = SunDeclination(TZero - 1)
                Dec1 = SunDeclination(TZero)
                Dec2 = SunDeclination(TZero + 1)
            Case Star_Moon
                Ra0 = MoonRightAscension(TZero - 1)
                Ra1 = MoonRightAscension(TZero)
                Ra2 = MoonRightAscension(TZero + 1)
                Dec0 = MoonDeclination(TZero - 1)
                Dec1 = MoonDeclination(TZero)
                Dec2 = MoonDeclination(TZero + 1)
        End Select
        ' Hour angle of the target altitude, from the middle day's declination.
        Q = HoursAngle(Dec1, TP.nLatitude, H0, 0)
        If Q = NoSetting Then
            UTsetting = Q
            UTrising = Q
            N = 0
        Else
            N = 2
        End If
        ' Transit fraction: the sidereal angle still needed at midnight for the body to reach the
        ' meridian, divided by 360.
        M0(0) = Fnw360(Ra1 + TP.nLongitude - GST0) / 360
        M0(1) = M0(0) - Q / 360
        M0(2) = M0(0) + Q / 360
        ' X0to1 brings each fraction back into the 0..1 day range.
        M0(0) = X0to1(M0(0)) : M0(1) = X0to1(M0(1))
        M0(2) = X0to1(M0(2))

        For count = 0 To 1
            For i = 0 To N
                S0 = Fnw360(GST0 + 360.9856473 * M0(i))
                T0 = M0(i) + DeltaT(UT) / 86400
                ' Right ascension (into RaInterp) and declination are interpolated over the three days
                ' around TZero at fraction T0, which includes DeltaT.
                RaInterp = Yinterpolation(T0, Ra0, Ra1, Ra2)
                DecInterp = Yinterpolation(T0, Dec0, Dec1, Dec2)
                SP = S0 - TP.nLongitude - RaInterp
                Alt = Altitude(SP, DecInterp, TP.nLatitude)
                If i = 0 Then
                    ' Transit correction: the residual hour angle turned into a fraction of a day.
                    B = -SP / 360
                Else
                    ' Rising and setting correction: the altitude error divided by the rate of
                    ' change of altitude with hour angle.
                    B = (Alt - H0) / (360 * Cosine(DecInterp) * Cosine(TP.nLatitude) * Sine(SP))
                End If
                M0(i) = M0(i) + B
                M0(i) = X0to1(M0(i))
            Next i
        Next count
        UTtransit = tbefore + M0(0)
        If N = 2 Then
            UTrising = tbefore + M0(1)
            UTsetting = tbefore + M0(2)
        End If
    End Sub

    ''' <summary>
    ''' Solves cos H = (sin h - sin lat sin dec) / (cos dec cos lat) for the hour angle in degrees.
    ''' Jerusalem at declination 0 with h = -0.833: X = -0.01454 / 0.850 = -0.0171, so H = 90.98
    ''' degrees, about 6 h 04 m each side of transit. When X lies outside -1..1 the body stays above
    ''' or below that altitude all day, and NoSetting is returned.
    ''' </summary>
    Public Function HoursAngle(Declination As Double, PlaceLatitude As Object, HorizonDistance As Double, Height As Int16) As Double
        '<<<This function gives the Hour Angle of the sun or Star given the Declination, place Latitude and altitude of the sun or Star's 0 degree center 
        '(including refraction, semi-diameter, etc., which are generally fixed for any body)
        Dim Lop, X As Single
        ' The dip term keeps the sign of Height so that negative heights are handled without a
        ' square root of a negative number.
        If Height >= 0 Then
            Lop = 0.0353 * Math.Sqrt(Height)
        Else
            Lop = -0.0353 * Math.Sqrt(-Height)
        End If
        X = (Sine(HorizonDistance + Lop) - Sine(PlaceLatitude) * Sine(Declination)) / (Cosine(Declination) * Cosine(PlaceLatitude))
        If X <= 1 And X >= -1 Then
            HoursAngle = ArcCosine(X)
        Else
            HoursAngle = NoSetting
        End If
    End Function
    ''' <summary>
    ''' Min / 4 converts minutes of time to degrees at four minutes per degree. That angle is added
    ''' to a starting angle found from d and the latitude, and the sum is mapped back through the
    ''' latitude; with Min = 0 the result is d itself.
    ''' </summary>
    Public Function MinuteToDeg(Min As Single, d As Single, Latitude As Single) As Single 'Convert minutes to degrees
        Dim a1 As Single = ArcSine(Sine(-d) / Sine(90 - Latitude))   ' d=obliquity=23:26
        Dim a2 As Single = Min / 4 + a1
        Return (-ArcSine(Sine(a2) * Sine(90 - Latitude)))
    End Function
    ''' <summary>
    ''' Mean sidereal time at Greenwich in degrees, from days and centuries since JD 2451545. A
    ''' single-entry Static cache returns the last value when the same UT is asked again, which the
    ''' iterative searches do often.
    ''' </summary>
    Public Function Sidereal(UT As Double) As Double
        Static LastUT As Double, LastSidereal As Double, T As Double
        Dim UO As Double
        If LastUT = UT Then
            Sidereal = LastSidereal
            Exit Function
        End If
        T = (UT - 2451545) / 36525
        UO = 280.46061837 + 360.98564736629 * (UT - 2451545) + 0.000387933 * T ^ 2 - T ^ 3 / 38710000
        UO = Fnw360(UO)
        LastUT = UT : LastSidereal = UO
        Return UO
    End Function
    ''' <summary>
    ''' Mean obliquity of the ecliptic in degrees, a polynomial in centuries T from JD 2451545; at T
    ''' = 0 it is 23.4393.
    ''' </summary>
    Public Function Obliquity(ET As Double) As Double
        Dim T As Double = (ET - 2451545) / 36525
        Return 23.4392911111111 - 0.0130041666666667 * T - 0.000000163888888888889 * (T ^ 2) + 0.000000503611111111111 * (T ^ 3)
    End Function
    ''' <summary>
    ''' Solar longitude from the mean longitude plus the equation of centre in the mean anomaly,
    ''' with a last correction through the lunar node term o. Like SunLong, it caches the last
    ''' result.
    ''' </summary>
    Public Function SunLongOld(ET As Double) As Double
        Static LastResult As Double, LastET As Double
        Dim T As Double, l1 As Double, m1 As Double
        If LastET = ET Then SunLongOld = LastResult : Exit Function
        T = (ET - 2451545) / 36525
        l1 = 280.46646 + 36000.76983 * T + 0.0003032 * T * T
        m1 = 357.52911 + 35999.05029 * T - 0.0001559 * T ^ 2 - 0.00000048 * T ^ 3
        m1 = Fnw360(m1)
        Dim de As Double = (1.914602 - 0.004817 * T - 0.000014 * T ^ 2) * Sine(m1) + (0.019993 - 0.000101 * T) * Sine(2 * m1) + 0.000289 * Sine(3 * m1)
        Dim o As Double
        Dim l2 As Double = l1 + de
        o = 125.04 - 1934.136 * T
        Dim om As Double = l2 - 0.00569 - 0.00478 * Sine(o)
        LastResult = Fnw360(om) : LastET = ET
        Return LastResult
    End Function
    ''' <summary>
    ''' Solar longitude in degrees, built in radians from terms linear in days since JD 2451545 plus
    ''' periodic terms, then converted and wrapped. At d1 = 0 the sum is 4.89346 rad, about 280.37
    ''' degrees. The last input and result are cached in Statics, so repeated calls during the tkufa
    ''' and transit iterations skip the arithmetic.
    ''' </summary>
    Public Function SunLong(dJulianDate As Double) As Double
        Static gSunLong As Double
        Static gSunLong_lastJD As Double
        If gSunLong_lastJD = dJulianDate Then Return gSunLong
        Dim d1 As Double = dJulianDate - 2451545
        Dim gdL, gM As Double
        Dim gd As Double = 2.1429 - 0.0010394594 * d1
        gdL = 4.895063 + 0.017202791698 * d1
        gM = 6.24006 + 0.0172019699 * d1
        Dim l2 As Double = gdL + 0.03341607 * Math.Sin(gM) + 0.00034894 * Math.Sin(2 * gM) - 0.0001134 - 0.0000203 * Math.Sin(gd)
        gSunLong = Fnw360(RadToDeg(l2))
        gSunLong_lastJD = dJulianDate
        Return gSunLong
    End Function
    ''' <summary>
    ''' Same mean longitude and anomaly approach as SunLongOld, but with only two centre terms and
    ''' no correction after them.
    ''' </summary>
    Public Function Kosover(ET As Double) As Double
        '...less accurate
        '...Source: Meeus Chp. 24.
        Dim L1, M1, C As Double
        Dim t As Double = (ET - 2451545) / 36525
        L1 = 280.46645 + 36000.76983 * t  '...geometric mean longitude
        M1 = 357.5291 + 35999.0503 * t  '...mean anomaly
        M1 = Fnw360(M1)
        C = 1.915 * Sine(M1) + 0.02 * Sine(2 * M1) '...center
        Dim L As Double = L1 + C '...Sun's true geometric longitude, except for aberration and nutation.
        Kosover = Fnw360(L)
    End Function
    ''' <summary>
    ''' Radius vector from the Kepler ellipse, r = a(1 - e^2) / (1 + e cos v) with true anomaly v =
    ''' M + C, scaled from astronomical units to kilometres. With e about 0.0167 the result runs
    ''' from about 147.1 to 152.1 million km.
    ''' </summary>
    Public Function SunEarthDistance(ET As Double) As Double 'JD is Julian Day, returns the distance in km
        Dim rv As Double, rvet As Double
        Dim L As Double, m1 As Double, T As Double, C As Double, Ea As Double
        If rvet = ET Then SunEarthDistance = rv : Exit Function
        T = (ET - 2451545) / 36525
        L = 280.46645 + 36000.76983 * T + 0.0003032 * T * T
        m1 = 357.5291 + 35999.0503 * T - 0.0001559 * T ^ 2 - 0.00000048 * T ^ 3
        m1 = Fnw360(m1)
        C = (1.9146 - 0.004817 * T - 0.000014 * T ^ 2) * Sine(m1) + (0.019993 - 0.000101 * T) * Sine(2 * m1) + 0.00029 * Sine(3 * m1)
        Dim t2 As Double = m1 + C
        Dim E As Double = 0.016708617 - 0.000042037 * T - 0.0000001236 * T ^ 2
        Dim R As Double = 1.000001018 * (1 - E ^ 2) / (1 + E * Cosine(t2))
        Ea = R * 149597870.66 '...distance in kilometers
        rv = Ea : rvet = ET
        Return rv
    End Function
    ''' <summary>
    ''' Ecliptic latitude is taken as zero for the Sun.
    ''' </summary>
    Public Function SunDeclination(ET As Double) As Double
        Dim E As Double = Obliquity(ET)
        Dim lm As Double = SunLong(ET)
        Dim Bm As Double = 0
        Return Declination(lm, Bm, E)
    End Function
    Public Function SunRightAscension(ET As Double) As Double
        Dim E As Double = Obliquity(ET)
        Dim lm As Double = SunLong(ET)
        Dim Bm As Double = 0
        Return RightAscension(lm, Bm, E)
    End Function
    ''' <summary>
    ''' The arctangent gives -90..90, and the two checks move the result into the quadrant of Lm.
    ''' For Lm = 180 the arctangent is 0 and 180 is added, giving 180. For Lm between 0 and 360 the
    ''' result is in 0..360.
    ''' </summary>
    Public Function RightAscension(Lm As Double, Bm As Double, Ob As Double) As Double
        Dim Ascension As Double = ArcTangent((Sine(Lm) * Cosine(Ob) - Tangent(Bm) * Sine(Ob)) / Cosine(Lm))
        If Lm > 90 And Lm <= 270 Then Ascension = Ascension + 180
        If Lm > 270 And Lm < 360 Then Ascension = Ascension + 360
        RightAscension = Ascension
    End Function
    Public Function Declination(Lm As Double, Bm As Double, Ob As Double) As Double
        Return ArcSine(Sine(Bm) * Cosine(Ob) + Cosine(Bm) * Sine(Ob) * Sine(Lm))
    End Function
    ''' <summary>
    ''' Refraction in degrees for a geometric altitude in degrees; at 0 degrees, 1.02 / tan(2.016) =
    ''' 29.0 arcminutes, i.e. 0.483 degree. The term blows up near -5.11 degrees, which is why the
    ''' callers zero it below -0.85.
    ''' </summary>
    Public Function AtmosphericRefraction(StarAltitude As Double) As Single
        Return 1.02 / Tangent(StarAltitude + 10.3 / (StarAltitude + 5.11)) / 60
    End Function
    Public Function EarthRadius(Latitude As Single) As Double 'in kilometers
        ' At the equator the bracket sums to 1.0000, giving 6378.14 km.
        Return 6378.14 * (0.9983271 + 0.0016764 * Cosine(2 * Latitude) - 0.0000035 * Cosine(4 * Latitude))
    End Function
    ''' <summary>
    ''' Fills Star with the Sun's position at dynamical time ET. JD0 removes DeltaT so that sidereal
    ''' time gets UT.
    ''' </summary>
    Public Sub SunData(ET As Double, TP As CSS.PlaceProperties, ByRef Star As CSS.StarData)
        If Math.Abs(ET) > 1.0E+20 Then Exit Sub
        Dim nY, nM, nD As Short, nH As Single, JD0 As Double
        NJDTLD(ET, TP.nTimeZone, TP.nSummer, nY, nM, nD, nH)
        JD0 = ET - DeltaT(ET) / 86400
        Star.RightAscension = SunRightAscension(ET)
        Star.Declination = SunDeclination(ET)
        Star.HourAngle = Fnw360(Sidereal(JD0) - Star.RightAscension - TP.nLongitude)
        Star.GeoAltitude = Altitude(Star.HourAngle, Star.Declination, TP.nLatitude)
        Dim ES As Double = ArcSine(6378.14 / SunEarthDistance(ET))
        ' Parallax lowers the altitude; the Sun's horizontal parallax is about 0.0024 degree.
        Star.Parallax = -ArcSine(Sine(ES) * Cosine(Star.GeoAltitude))
        Star.Refraction = AtmosphericRefraction(Star.GeoAltitude) 'in degrees
        ' Below -0.85 degrees both corrections are dropped, so Altitude equals GeoAltitude there.
        If Star.GeoAltitude < -0.85 Then Star.Parallax = 0 : Star.Refraction = 0
        Star.Altitude = Star.GeoAltitude + Star.Parallax + Star.Refraction
        Star.Azimuth = (Azimuth(Star.HourAngle, Star.Declination, TP.nLatitude))
    End Sub
    Public Function HourAngle(Sidereal As Double, RightAscension As Double, Longitude As Single) As Double
        Return 0
    End Function
    ''' <summary>
    ''' JD is UT: positions are taken at JD + DeltaT, and sidereal time at JD. A StarName other than
    ''' Sun or Moon leaves right ascension and declination at zero.
    ''' </summary>
    Public Function StarAzimuth(JD As Double, TP As CSS.PlaceProperties, StarName As String) As Double
        Dim Star As CSS.StarData
        Dim JD0 As Double = JD + DeltaT(JD) / 86400
        Select Case StarName
            Case Star_Moon : Star.RightAscension = MoonRightAscension(JD0) : Star.Declination = MoonDeclination(JD0)
            Case Star_Sun : Star.RightAscension = SunRightAscension(JD0) : Star.Declination = SunDeclination(JD0)
        End Select
        Star.HourAngle = Fnw360(Sidereal(JD) - Star.RightAscension - TP.nLongitude) : If Star.HourAngle > 180 Then Star.HourAngle = Star.HourAngle - 360
        Star.Azimuth = Azimuth(Star.HourAngle, Star.Declination, TP.nLatitude)
        Return Star.Azimuth
    End Function
    ''' <summary>
    ''' Apparent altitude: geometric altitude plus a negative parallax term plus refraction. Below
    ''' -0.85 degrees both corrections are dropped unless Always_Consider_Parralax is set.
    ''' </summary>
    Public Function StarAltitude(JD As Double, TP As CSS.PlaceProperties, StarName As String, Optional ByVal Always_Consider_Parralax As Boolean = False) As Double
        Dim Star As CSS.StarData, Parallax As Double
        Dim JD0 As Double = JD + DeltaT(JD) / 86400
        Select Case StarName
            Case Star_Moon
                Star.RightAscension = MoonRightAscension(JD0) : Star.Declination = MoonDeclination(JD0)
                Star.HourAngle = Fnw360(Sidereal(JD) - Star.RightAscension - TP.nLongitude)
                Star.GeoAltitude = Altitude(Star.HourAngle, Star.Declination, TP.nLatitude)
                Parallax = MoonParallax(JD0, TP)
            Case Star_Sun
                Star.RightAscension = SunRightAscension(JD0) : Star.Declination = SunDeclination(JD0)
                Star.HourAngle = Fnw360(Sidereal(JD) - Star.RightAscension - TP.nLongitude)
                Star.GeoAltitude = Altitude(Star.HourAngle, Star.Declination, TP.nLatitude)
                ' For the Sun the horizontal parallax comes from the Earth radius over the Sun's
                ' distance; for the Moon MoonParallax supplies it.
                Parallax = ArcSine(6378.14 / SunEarthDistance(JD0))
        End Select
        Star.Parallax = -ArcSine(Sine(Parallax) * Cosine(Star.GeoAltitude))
        Star.Refraction = AtmosphericRefraction(Star.GeoAltitude) 'in degrees
        If Star.GeoAltitude < -0.85 And Not Always_Consider_Parralax Then Star.Parallax = 0 : Star.Refraction = 0
        Return Star.GeoAltitude + Star.Parallax + Star.Refraction
    End Function
    ''' <summary>
    ''' Geometric altitude only, without parallax or refraction; Set_Rise_JD iterates on this value,
    ''' so its target angle must include those corrections.
    ''' </summary>
    Public Function StarGeoAltitude(JD As Double, TP As CSS.PlaceProperties, StarName As String) As Double
        Dim Star As CSS.StarData
        Dim JD0 As Double = JD + DeltaT(JD) / 86400
        Select Case StarName
            Case Star_Moon
                Star.RightAscension = MoonRightAscension(JD0) : Star.Declination = MoonDeclination(JD0)
                Star.HourAngle = Fnw360(Sidereal(JD) - Star.RightAscension - TP.nLongitude)
                Star.GeoAltitude = Altitude(Star.HourAngle, Star.Declination, TP.nLatitude)
            Case Star_Sun
                Star.RightAscension = SunRightAscension(JD0) : Star.Declination = SunDeclination(JD0)
                Star.HourAngle = Fnw360(Sidereal(JD) - Star.RightAscension - TP.nLongitude)
                Star.GeoAltitude = Altitude(Star.HourAngle, Star.Declination, TP.nLatitude)
        End Select
        Return Star.GeoAltitude
    End Function
    ''' <summary>
    ''' Same as StarAzimuth for the Moon. The hour angle is passed in the 0..360 range, and Azimuth
    ''' folds it itself.
    ''' </summary>
    Public Function MoonAzimuth(JD As Double, TP As CSS.PlaceProperties) As Double
        Dim Moon As CSS.StarData
        Dim JD0 As Double = JD + DeltaT(JD) / 86400
        Moon.RightAscension = MoonRightAscension(JD0) : Moon.Declination = MoonDeclination(JD0)
        Moon.HourAngle = Fnw360(Sidereal(JD) - Moon.RightAscension - TP.nLongitude)
        Moon.Azimuth = Azimuth(Moon.HourAngle, Moon.Declination, TP.nLatitude)
        Return Moon.Azimuth
    End Function
End Module
