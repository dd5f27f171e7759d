''' <summary>
''' Computes Shabbat start, sunset and end as local clock TimeSpans for a date and place. Each
''' method takes a copy of a BaseTime template from ModCalculateZmanim and sets its height handling
''' where needed. It turns that into a JD with CalcBaseTime and converts the JD to a TimeSpan with
''' the place's nTimeZone. Start is sunset minus prMinutesBeforeSunset. The end follows
''' prShabatEndType: either the Temp8_5 template as is, or sunset plus prFixedMinutesAfterSunset.
''' </summary>
Public Class cShabatTimes
    Public Const ShabatEndType_8_5 = "Shabat_End_Type_8_5"
    Public Const ShabatEndType_Fixed = "Shabat_End_Type_Fixed"


    ''' <summary>
    ''' Defaults are a start 18 minutes before sunset, an end by the 8_5 template, and 72 minutes
    ''' for the fixed end.
    ''' </summary>
    Private myMinutesBeforeSunset As Short = 18
    Private myShabatEndType As String = ShabatEndType_8_5
    Private myFixedMinutesAfterSunset As Short = 72
    Private myAddMinutesForMotzash As Short = 0

    Public Property prMinutesBeforeSunset As Short
        Get
            Return myMinutesBeforeSunset
        End Get
        Set(value As Short)
            myMinutesBeforeSunset = value
        End Set
    End Property
    Public Property prShabatEndType As String
        Get
            Return myShabatEndType
        End Get
        Set(value As String)
            myShabatEndType = value
        End Set
    End Property

    Public Property prFixedMinutesAfterSunset As Short
        Get
            Return myFixedMinutesAfterSunset
        End Get
        Set(value As Short)
            myFixedMinutesAfterSunset = value
        End Set
    End Property


    Function ShabatStartTime(SelDate As CSS.Civil_Date, myLocation As CSS.PlaceProperties) As TimeSpan
        ' Assigning the BaseTime structure copies it, so setting the height flag below leaves the
        ' template untouched.
        Dim SunsetBT As CSS.BaseTime = ModCalculateZmanim.TempSunset

        SunsetBT.ConsiderLocationAlt = CboolToThreeStates(myLocation.ConsiderHeightOnSunset)
        Dim JD As Double = ModCalculateZmanim.CalcBaseTime(ModCivilDate.CivilDateToJD(SelDate, myLocation.nTimeZone), SunsetBT, myLocation)
        ' e.g. a sunset of 19:30 with the default 18 minutes gives 19:12.
        Return ModCivilDate.NjdToTimeSpan(JD, myLocation).Subtract(TimeSpan.FromMinutes(prMinutesBeforeSunset))
    End Function
    Private Function CboolToThreeStates(bool As Boolean) As System.Windows.Forms.CheckState
        ' CInt(True) is -1 in VB, so True becomes 1 (Checked) and False becomes 0 (Unchecked).
        Return Math.Abs(CInt(bool))
    End Function
    Function SunSetTime(SelDate As CSS.Civil_Date, myLocation As CSS.PlaceProperties) As TimeSpan
        Dim SunsetBT As CSS.BaseTime = ModCalculateZmanim.TempSunset
        SunsetBT.ConsiderLocationAlt = CboolToThreeStates(myLocation.ConsiderHeightOnSunset)
        Dim JD As Double = ModCalculateZmanim.CalcBaseTime(ModCivilDate.CivilDateToJD(SelDate, myLocation.nTimeZone), SunsetBT, myLocation)
        Return ModCivilDate.NjdToTimeSpan(JD, myLocation)
    End Function

    Function ShabatEndTime(SelDate As CSS.Civil_Date, myLocation As CSS.PlaceProperties) As TimeSpan
        Dim ShabatEndBT As CSS.BaseTime = ModCalculateZmanim.TempSunset
        ' Any end type other than the two constants keeps the plain TempSunset copy without the
        ' height flag, and through Case Else below it still gets the fixed minutes added.
        Select Case prShabatEndType
            Case ShabatEndType_8_5
                ShabatEndBT = ModCalculateZmanim.Temp8_5
            Case ShabatEndType_Fixed
                ShabatEndBT = ModCalculateZmanim.TempSunset
                ShabatEndBT.ConsiderLocationAlt = CboolToThreeStates(myLocation.ConsiderHeightOnSunset)
        End Select

        Dim JD As Double = ModCalculateZmanim.CalcBaseTime(ModCivilDate.CivilDateToJD(SelDate, myLocation.nTimeZone), ShabatEndBT, myLocation)

        Dim Res = ModCivilDate.NjdToTimeSpan(JD, myLocation)

        Select Case prShabatEndType
            Case ShabatEndType_8_5
                Return Res
            Case Else
                ' e.g. a sunset of 19:30 plus the default 72 minutes gives 20:42.
                Return Res.Add(TimeSpan.FromMinutes(prFixedMinutesAfterSunset))
        End Select

    End Function

End Class
