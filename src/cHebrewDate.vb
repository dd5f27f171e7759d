''' <summary>
''' Wraps one Hebrew date and derives from it the JD, civil date, display text, parasha, haftara,
''' festival, day type, and sunrise, midday and sunset times for a place. The date enters through
''' HebDate, which validates day, month and year, or through CivilDate, which converts a civil date
''' without those checks. Every String property returns an empty string unless Password_Is_True
''' holds. Time properties convert the stored date at the place's nTimeZone plus nSummer and format
''' the result through JdToZman.
''' </summary>
Public Class cHebrewDate
    Private MyHebDate As CSS.Hebrew_Date
    Default ReadOnly Property JD(ByVal TimeZone As Single) As Double
        Get
            Return ModHebDate.HebDateToJd(MyHebDate, TimeZone)
        End Get
    End Property
    ''' <summary>
    ''' Only a region that trims to exactly "Israel" gives False; every other value counts as Chool.
    ''' </summary>
    Public Function IsChool(TP As CSS.PlaceProperties) As Boolean
        If Trim(TP.sRegion) = "Israel" Then Return False
        Return True
    End Function
    Property HebDate() As CSS.Hebrew_Date
        Get
            Return MyHebDate
        End Get
        Set(ByVal value As CSS.Hebrew_Date)
            ' Checks run in the order day, month, year. The first failure optionally shows a
            ' message and leaves the previous date unchanged. Day is accepted from 1 to 30 for
            ' every month, while month may not exceed HebMonthsCount for the value's own year.
            If value.Day > 30 Or value.Day < 1 Then
                If ShowMsgBox Then MsgBox(value.Day.ToString + " יום לא חוקי")
                Exit Property
            End If

            If value.Month > ModHebDate.HebMonthsCount(value.Year) Or value.Month < 1 Then
                If ShowMsgBox Then MsgBox(value.Month.ToString + " חודש לא חוקי")
                Exit Property
            End If

            If value.Year > 6000 Or value.Year <= 0 Then
                If ShowMsgBox Then MsgBox(value.Year.ToString + " שנה לא חוקית")
                Exit Property
            End If

            MyHebDate = value
        End Set
    End Property


    ReadOnly Property DateString(ByVal Language As Byte) As String
        Get
            If Not Password_Is_True Then Return ""
            Dim MyHD = HebDate
            Select Case Language
                Case cLanguage.Hebrew
                    Dim MyYearStr As String = Gim(MyHD.Year, True)
                    ' Hebrew form: the Gim text of the day, then the month name, then the Gim year
                    ' text with its first two characters dropped.
                    Return Gim(MyHD.Day, True) & " " & ModHebDate.HebMonthNameHeb(MyHD.Year, MyHD.Month, False) & " " & MyYearStr.Substring(2, MyYearStr.Length - 2) ' standard format day/month/year
                ' Every language other than Hebrew, English included, gets the numeric day, French
                ' month name and numeric year joined by hyphens.
                Case Else
                    Return MyHD.Day.ToString + "-" + ModHebDate.HebMonthNameFrench(MyHD.Year, MyHD.Month) + "-" + MyHD.Year.ToString

            End Select
        End Get

    End Property


    Public ReadOnly Property YearSimanStr As String
        Get
            If Not Password_Is_True Then Return ""
            Return ModHebDate.YearSimanString(MyHebDate.Year)
        End Get
    End Property

    Property CivilDate(ByVal TimeZone As Single) As Date
        Get
            Return ModHebDate.HebDateToDate(MyHebDate, TimeZone)

        End Get
        Set(ByVal value As Date)
            ' Replaces the date directly, so it bypasses the range checks of HebDate.
            MyHebDate = ModHebDate.DateToHebrew_Date(value, TimeZone)
        End Set
    End Property

    ReadOnly Property Description(ByVal TimeZone As Single, Chool As Boolean, Zioni As Boolean) As String
        Get
            If Not Password_Is_True Then Return ""
            Dim Day = ModHebDate.HebDateToDay(MyHebDate, TimeZone)
            ' The minhag is fixed to Ashkenaz and only the Zioni flag of DayNamePro is set; the
            ' other flags stay False.
            Description = ModHebDate.HebDayDescription(MyHebDate, Day, Chool, "אשכנז", DayNameProToString(New CSS.DayNamePro With {.Zioni = Zioni}))
        End Get
    End Property


    Public ReadOnly Property Parasha(Chool As Boolean, Language As Byte) As String
        Get
            If Not Password_Is_True Then Return ""
            Dim P As String = ModHebDate.Parasha(MyHebDate, Chool, False)
            ' Only the English code selects the English parasha name; any other language gets the
            ' default form.
            Dim IsEng = Language = cLanguage.English
            Return ModHebDate.ChangeParashaName(P, IsEng)
        End Get
    End Property

    Public ReadOnly Property Haftara(Chool As Boolean, Language As Byte, Minhag As String) As String

        Get
            If Not Password_Is_True Then Return ""

            Return ModHebDate.HaftaraString(MyHebDate, Minhag, Chool, Language, False)
        End Get
    End Property

    ReadOnly Property Chag(Chool As Boolean) As String
        Get
            Dim iHebDate = HebDate

            If Password_Is_True Then
                Return ModHebDate.Chag(iHebDate.Year, iHebDate.Month, iHebDate.Day, Chool)
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property GetDayTypeString(Chool As Boolean, TP As CSS.PlaceProperties) As String

        Get
            ' The offset is zone plus summer, e.g. 2 + 1 = 3. It is used both to convert the
            ' stored date and for GetDayType.
            Dim tC As Single = TP.nTimeZone + TP.nSummer

            Dim myDate As CSS.Civil_Date = ModHebDate.HebDateToCivilDate(MyHebDate, tC)
            If Password_Is_True Then
                Return GetDayType(myDate, Chool, tC)
            Else
                Return ""
            End If
        End Get

    End Property

    ReadOnly Property Sunset(TP As CSS.PlaceProperties, ConsiderLocationAlt As Boolean, TimeOption As String) As String
        Get
            If Not Password_Is_True Then Return ""
            ' The stored date becomes a JD at the local clock offset, and the sunset nearest it is
            ' found at the altitude from zConsiderLocationAlt. JdToZman then formats it with
            ' "Time/" prefixed to TimeOption.
            Dim JD As Double = Me.JD(TP.nTimeZone + TP.nSummer)
            Dim Altitude = zConsiderLocationAlt(TP.iHeight, ConsiderLocationAlt)
            Dim JDSunset As Double = ModAstroFunction.Set_Rise_JD(JD, TP, "Sun", Altitude, "Setting", "Nearest")
            Return ModCivilDate.JdToZman(JDSunset, TP, "Time/" & TimeOption, 0, "אשכנז", "", "Closest")
        End Get
    End Property

    ReadOnly Property Sunrise(TP As CSS.PlaceProperties, ConsiderLocationAlt As Boolean, TimeOption As String) As String
        Get
            If Not Password_Is_True Then Return ""
            Dim JD As Double = Me.JD(TP.nTimeZone + TP.nSummer)
            Dim Altitude = zConsiderLocationAlt(TP.iHeight, ConsiderLocationAlt)
            ' The same steps as Sunset, but for the nearest rising.
            Dim JDSunrise As Double = ModAstroFunction.Set_Rise_JD(JD, TP, "Sun", Altitude, "Rising", "Nearest")
            Return ModCivilDate.JdToZman(JDSunrise, TP, "Time/" & TimeOption, 0, "אשכנז", "", "Closest")
        End Get
    End Property

    ReadOnly Property Midday(TP As CSS.PlaceProperties, TimeOption As String) As String
        Get
            If Not Password_Is_True Then Return ""

            Dim JD As Double = Me.JD(TP.nTimeZone + TP.nSummer)
            ' Midday is the transit, so no altitude correction applies.
            Dim JDMidday As Double = ModAstroFunction.Transit_JD(JD, TP, "Sun", False)
            Return ModCivilDate.JdToZman(JDMidday, TP, "Time/" & TimeOption, 0, "אשכנז", "", "Closest")
        End Get
    End Property
    ''' <summary>
    ''' Lowers the base -0.833 altitude by 0.0353 times the square root of the height's magnitude,
    ''' keeping the height's sign. Height 100 gives -0.833 - 0.353 = -1.186, height -100 gives
    ''' -0.833 + 0.353 = -0.480, and height 0 leaves -0.833. The sign is applied inside the root as
    ''' well, so the square root never sees a negative number.
    ''' </summary>
    Private Function zConsiderLocationAlt(iHeight As Short, ConsiderLocationAlt As Boolean) As Single
        Dim SetOrRiseAltitude As Single = -0.833F
        If ConsiderLocationAlt Then
            Dim AltInHeigt As Single = Math.Sign(iHeight) * 0.0353 * Math.Sqrt(Math.Sign(iHeight) * iHeight)
            Return SetOrRiseAltitude - AltInHeigt
        Else
            Return SetOrRiseAltitude

        End If
    End Function
    Sub New(Password As String)
        Check_Password(Password)
    End Sub
End Class
