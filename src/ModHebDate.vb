' Hebrew-calendar helpers that classify a date as a weekday, an intermediate festival day, a
' festival or Sabbath, name festivals and the Ninth of Av fast, and choose the seasonal rain and
' dew wording and the Hoshanot order. Most functions take a Hebrew year, month and day, plus a
' Chool flag where the rule differs. Several pull month numbers above 6 down by one in a leap
' year, so one table of month*100+day keys serves every year. Chag gives the base classification
' and Chag_Shabat adds Saturday. The civil-date functions apply Chag_Shabat to a Julian day and
' the next day and pick between them by sun times. Siman_Year returns 0 and HagNameByDate returns
' - when Password_Is_True is false.
Partial Module ModHebDate

#Region "Variables"
    Dim JdFirstDayOfYear(7000) As Integer
    Public Const YorAdarA As Byte = 0
    Public Const YorAdarB As Byte = 1
    Public Const YorAdarAB As Byte = 2
    Public Const W_Zioni As String = "Zioni"
    Public Const W_EruvTavshilin As String = "EruvTavshilin"
    Public Const W_YmeRoshChodesh As String = "YmeRoshChodesh"
    Public Const W_ShabatMevarchin As String = "ShabatMevarchin"
    Public Const W_Hilulot As String = "Hilulot"
    Public Const W_Nesieem As String = "Nesieem"
    Public Const W_Shovavim As String = "Shovavim"
    Public Const W_Bahab As String = "Bahab"
    Public Const W_GeshamimChool As String = "GeshamimChool"
    ''' <summary>
    ''' Each value pairs the status of a day with that of the following day, joined by &amp;: חול
    ''' for an ordinary day and חג-שבת for a festival or Sabbath. Chag_Shabat_By_CivilDate returns
    ''' one of these four.
    ''' </summary>
    Public Const Ch_Chol_Chol As String = "חול&חול"
    Public Const Ch_Chol_Chag_Shabat As String = "חול&חג-שבת"
    Public Const Ch_Chag_Shabat_Chol As String = "חג-שבת&חול"
    Public Const Ch_Chag_Shabat_Chag_Shabat As String = "חג-שבת&חג-שבת"

    ''' <summary>
    ''' Rite names compared with SelNusach in משיב_הרוח. With Chool set, the first three listed here
    ''' keep the dew wording in summer and any other rite gets an empty string.
    ''' </summary>
    Public Const Nusach_Sefaradi As String = "ספרדי"
    Public Const Nusach_Sefarad As String = "ספרד"
    Public Const Nusach_Chabad As String = "חבד"
    Public Const Nusach_Ashkanz As String = "אשכנז"
#End Region


#Region " str4by4 SimanStr"

    Dim ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"

#End Region

#Region " MishiveRuach "

    ''' <summary>
    ''' Returns the rain or dew wording. A key Hm*100+Hd from 122 (Tishrei 22) up to but not
    ''' including 715 (Nisan 15) gives משיב הרוח, and Tishrei 22 itself gets the במוסף form. Outside
    ''' that range the dew wording is returned, with its במוסף form on Nisan 15. When Chool is set
    ''' and the rite is Ashkenaz or unlisted, the result is an empty string.
    ''' </summary>
    Function משיב_הרוח( _
        ByVal Hy As Short, _
        ByVal Hm As Short, _
        ByVal Hd As Short, _
        ByVal SelNusach As String, _
        ByVal Chool As Boolean _
         ) As String
        משיב_הרוח = ""
        ' In a leap year Adar B (7) becomes 6 and Nisan (8) becomes 7. For example, Nisan 15 of a
        ' leap year gives 8 → 7, key 715, which falls into the dew branch. Hm is ByVal, so the
        ' caller's value is unchanged.
        If SignYear(Hy) = "מעוברת" And Hm > 6 Then Hm -= 1
        If Hm * 100 + Hd >= 122 And Hm * 100 + Hd < 715 Then
            If Hm = 1 And Hd = 22 Then
                משיב_הרוח = "משיב הרוח במוסף"
            Else
                משיב_הרוח = "משיב הרוח"
            End If
        Else
            ' When Chool is False the rite is not checked at all.
            If Not Chool Or SelNusach = Nusach_Sefaradi Or SelNusach = Nusach_Chabad Or SelNusach = Nusach_Sefarad Then
                If Hm = 7 And Hd = 15 Then
                    משיב_הרוח = "מוריד הטל במוסף"
                Else
                    משיב_הרוח = "מוריד הטל"
                End If
            Else
                משיב_הרוח = ""
            End If
        End If
    End Function
    Function הושענות(ByVal Hy As Short, ByVal Hm As Short, ByVal Hd As Short) As String
        ' Chooses one of four orders of the six Hoshanot by the first character of
        ' YearSimanString(Hy). Only Tishrei 15 to 20 yield a name, at index Hd-15, so Tishrei 17
        ' gives the third entry and every other date gives an empty string. Tishrei is month 1 in
        ' every year, so no leap shift is needed.
        Select Case YearSimanString(Hy)(0)
            Case "ב"c
                Dim MX1 As String() = {"למען אמתך", "אבן שתיה", "אערוך שועי", "אום אני חומה", "אל למושעות", "אום נצורה"}

                Select Case Hm
                    Case 1
                        Select Case Hd
                            Case 15 To 20
                                Return MX1(Hd - 15)
                            Case Else
                                Return ""
                        End Select
                    Case Else
                        Return ""
                End Select
            Case "ג"c
                Dim MX2 As String() = {"למען אמתך", "אבן שתיה", "אערוך שועי", "אל למושעות", "אום נצורה", "אדון המושיע"}
                Select Case Hm
                    Case 1
                        Select Case Hd
                            Case 15 To 20
                                Return MX2(Hd - 15)
                            Case Else
                                Return ""
                        End Select
                    Case Else
                        Return ""
                End Select

            Case "ה"c
                Dim MX3 As String() = {"למען אמתך", "אבן שתיה", "אום נצורה", "אערוך שועי", "אל למושעות", "אדון המושיע"}
                Select Case Hm
                    Case 1
                        Select Case Hd
                            Case 15 To 20
                                Return MX3(Hd - 15)
                            Case Else
                                Return ""
                        End Select
                    Case Else
                        Return ""
                End Select
            Case Else
                ' Any first character other than ב, ג or ה uses this order.
                Dim MX4 As String() = {"אום נצורה", "למען אמתך", "אערוך שועי", "אבן שתיה", "אל למושעות", "אדון המושיע"}
                Select Case Hm
                    Case 1
                        Select Case Hd
                            Case 15 To 20
                                Return MX4(Hd - 15)
                            Case Else
                                Return ""
                        End Select
                    Case Else
                        Return ""
                End Select

        End Select
    End Function

#End Region

    ''' <summary>
    ''' Returns True when the rain request applies. Without Chool the span is Cheshvan 7 (207)
    ''' through Nisan 15 (715) inclusive. With Chool the span starts on the Hebrew date 59 days
    ''' after TkufatShemuel(Hy, 0) and ends at key 714.
    ''' </summary>
    Function שאילת_גשמים(ByVal Hy As Short, ByVal Hm As Short, ByVal Hd As Short, _
     ByVal Hrs As Single, ByVal Chool As Boolean) As Boolean
        שאילת_גשמים = False
        ' This is the same leap shift as in משיב_הרוח, so Nisan compares as 7.
        If IsLeap(Hy) = True And Hm > 6 Then Hm -= 1
        If Not Chool Then
            If Hm * 100 + Hd >= 207 And Hm * 100 + Hd <= 715 Then שאילת_גשמים = True
        Else
            Dim שאלתי As Double
                Dim BabHardHDT As CSS.Hebrew_Date
                שאלתי = TkufatShemuel(Hy, 0) + 59.0
                ' The start day is converted with a fixed time zone of 2, whatever place the
                ' caller has in mind.
                BabHardHDT = JdToHebDate(שאלתי, 2)
                ' The hour of the queried date moves the start one day later. For example, with a
                ' start of Kislev 5, a query for Kislev 5 returns True at Hrs 16 but False at Hrs
                ' 18.
                If Hrs > 17.0! Then
                    שאלתי = שאלתי + 1.0
                    BabHardHDT = JdToHebDate(שאלתי, 2)
                End If
                ' With a start of Kislev 5 (key 305), every key from 305 to 714 returns True.
                If Hm * 100 + Hd >= BabHardHDT.Month * 100 + BabHardHDT.Day And Hm * 100 + Hd <= 714 Then שאילת_גשמים = True
        End If
    End Function

#Region "MonthName To Num"
    ''' <summary>
    ''' Turns a Hebrew month name into a sortable code: a two-digit month from Tishrei 01 to Elul
    ''' 12, then A for ordinary months, B for Adar A and C for Adar B. Nisan is 07 in every year,
    ''' and spelling variants map to the same code. An unrecognised name is returned after the
    ''' removals below, without trimming.
    ''' </summary>
    Function MonthNameToNum(ByVal MonthName As String) As String
        ' Nothing becomes XXXX, which matches no case and is returned as it stands.
        If MonthName Is Nothing Then MonthName = "XXXX"
        MonthName = MonthName.Replace("'", "")
        ' Both the ASCII apostrophe and the Hebrew geresh are stripped, so אדר א׳ matches אדר א.
        MonthName = MonthName.Replace("׳", "")
        ' This turns מרחשוון into חשוון, but it removes that letter pair wherever it occurs in the
        ' name.
        MonthName = MonthName.Replace("מר", "")

        Select Case MonthName.Trim
            Case "תשרי"
                Return "01A"
            Case "חשוון", "חשון"
                Return "02A"
            Case "כסלו", "כסליו"
                Return "03A"
            Case "טבת"
                Return "04A"
            Case "שבט"
                Return "05A"
            Case "אדר"
                Return "06A"
            Case "אדר א"
                Return "06B"
            Case "אדר ב"
                Return "06C"
            Case "ניסן"
                Return "07A"
            Case "אייר"
                Return "08A"
            Case "סיון", "סיוון"
                Return "09A"
            Case "תמוז"
                Return "10A"
            Case "מנחם אב", "אב"
                Return "11A"
            Case "אלול"
                Return "12A"
        End Select
        Return MonthName
    End Function

#End Region

    ''' <summary>
    ''' Returns a per-year digit from a fixed table, using the character at position Hy (1-based)
    ''' converted with Val and reduced by 1. Years of 0 or less return 0. When Password_Is_True is
    ''' false the table is not built and 0 is returned. SimanYear then stays empty, so the build is
    ''' tried again on the next call.
    ''' </summary>
    Friend Function Siman_Year(ByVal Hy As Short) As Short
        If Not (Hy > 0) Then
            If ShowMsgBox Then
            End If
            Return 0
        End If
        ' Static keeps the concatenated table across calls, so it is built only once.
        Static SimanYear As String
        If SimanYear = vbNullString Then
            If Password_Is_True Then
                SimanYear = "22012210210212012201202120122012210210212021201220122102012210212012201220120122102210212012021201220122102102120212012021201220122102102120212012201220120122102120122012021221020122102120120212012021221021022102120120212012201221021202120120122012201221021021201220120212012201221021021202120120212210201221021201220122012012210221021201201220122012210210212021201202120122012210210212021201220122012012210212012201202122102012210212012021201202122102102210212012021201220122102102210212"
                SimanYear &= "01220122012210210212012201202120122012210210212021201202122102012210210212021201220122102210212012012201220122102102120212012021201220122102102120212012201220120122102120122012012201220122102120120212012021221021022102120120212012201221021022102120122012201201221021201220120212012201221021021202120120212210201221021021202120122012210221021201201220122012210210212021201202120122012210210212021201202120122012210212012201201220122012210212012012201202122102102210212012021201220122102102210212012201220120122102120122012021201220122102"
                SimanYear &= "102120212012021221020122102102120212012201221020122102120122012201221021021202120120212012201221021021202120120212012201221021201220120122012201221021201201220120212210210221021201202120122012210210221021201220122012012210212012201201220122012210210212021201202122102012210210212021201220122102012210212012201220122102102120212012021201220122102102120212012021201220122102102120212012201220122102120120122012021221021022102120120212012201221021022102120120212012201221021201220120122012201221021021202120120212210201221021021202120122012"
                SimanYear &= "21020122102120122012201201221021202120120212012201221021021202120120212012201221021021202120122012201201221021201220120212210210221021201202120122012210210221021201202120122012210212012201201220122012210210212012201202122102012210210212021201202122102012210212012201220120122102120212012012201220122102102120212012021201220122102102120212012201220120122102120122012021221021022102120120212012201221021022102120120212012201221021021202120122012201221021021201220120212210201221021021202120"
                SimanYear &= "120212210201221021201220122012012210212021201201220122012210210212021201202120122012210210212021201220122012012210212012201201220122102210212012021201220122102102210212012021201220122102102120212012201220122102102120122012021221020122102102120212012021221020122102120120212012201221021202120120122012201221021021202120120212012201221021021202120120212012201221021201220120122012210221021201202120122012210210221021201202120122012210210212021201220122012012210212012201202122102012210210212"
                SimanYear &= "02120120212210201221021201202120122012210210221021201220122012210210212021201202120122012210210212021201202120122012210212012201201220122102210212012012201220122102102210212012021201220122102102120212012201220120122102120122012012201220122102102120212012021221020122102120120212012201221021022102120122012201221021021202120120212012201221021021202120120212012201221021021202120122012210221021201201220122012210210221021201202120122012210210212021201220120122012210212012201201220122012210210212021201202122102012210212012021201220122102"
                SimanYear &= "102210212012201220120122102120212012021201220122102102120212012021201220122102102120212012201221022102102120122012201221021022102120120212012201221021021202120120212012201221021201220120122012201221021021201220120212210201221021201202120120212210210221021201220122012012210212021201201220122012210210212021201202120122012210210212021201220122102012210212012201220122102102210212012021201220122102102120212012021201220122102102120212012201220122102102120122012021221020122102120120212012021"
                SimanYear &= "22102102210212012201220120122102120212012012201220122102102120212012021201220122102102120212012201221020122102120122012201201221022102120120212012201221021021202120120212012201221021021202120122012201221021021201220120212210201221021201202120120212210210221021201202120122012210212021201201220122012210210212012201202120122012210210212021201202122102012210212012201220120122102210212012021201220122102102120212012021201220122102102120212012201220120122102120122012021221020122102120120212012021221021022102120120212012201221021022102120"
                SimanYear &= "1220122012210210212012201202120122012210210212021201202122102012210212012201220120122102210212012012201220122102102120212012021201220122102102120212012201220120122102120122012012201220122102120120212012021221021022102120120212012201221021022102120122012201221021021201220120212012201221021021202120120212210201221021021202120122012210221021201201220122012210210212021201202120122012210210212021201220122012012210212012201201220122012210212012021201202122102102210212012021201220122102102210212"
                SimanYear &= "0122012201201221021201220120212012201221021021202120120212210201221021021202120122012210221021201201220122012210210212021201202120122012210210212021201202120122012210212012201201220122012210212012012201202122102102210212012021201220122102102210212012201220120122102120122012021201220122102102120212012021221020122102102120212012201221020122102120122012201221021021202120120212012201221021021202120120212012201221021021202120122012201221021201201220120212210210221021201202120122012210210221021201220122012012210212012201201220122012"
                SimanYear &= "210210212021201202122102012210210212021201220122102012210212012201220120122102120212012021201220122102102120212012021201220122102102120212012201220122102120120122012021221021022102120120212012201221021022102120120212012201221021201220120122012201221021021201220120212210201221021021202120122012210201221021201220122012012210212021201202120122012210210212021201202120122012210210212021201220122012012210212012201202122102102210212012021201220122102102210212012021201220122102120122012012201"
                SimanYear &= "22012210210212012201202122102012210210212021201202122102012210212012201220120122102120212012012201220122102102120212012021201220122102102120212012201220120122102120122012021221021022102120120212012201221021022102120120212012201221021021202120122012201221021021201220120212210201221021021202120120212210201221021201202120122012210212021201201220122012210210212021201202120122012210210212021201220122012012210212012201201220122102210212012021201220122102102210212012021201220122102102120212012201220120122102120122012021221020122102102120"
                SimanYear &= "2120120212210201221021201202120122012210212021201201220122012210210212021201202120122012210210212021201202120122012210212012201201220122102210212012012201220122102102210212012021201220122102102120212012201220120122102120122012021221020122102102120212012021221020122102120120212012201221021022102120122012201221021021202120120212012201221021021202120120212012201221021201220120122012210221021201201220122012210210221021201202120122012210210212021201220122012012210212012201201220122012210210"
                SimanYear &= "2120212012021221020122102120120212012201221021022102120122012201221021021202120120212012201221021021202120120212012201221021021202120122012210221021201201220122012210210221021201202120122012210210212021201202120122012210212012201201220122012210210212021201202122102012210212012021201220122102102210212012201220120122102120212012021201220122102102120212012021201"
            Else
                Return 0
            End If
        End If
        ' For example, a digit 2 at position Hy returns 1.
        Return Val(Mid(SimanYear, Hy, 1)) - 1
    End Function


    ''' <summary>
    ''' Leap years are those whose remainder Mod 19 is 0, 3, 6, 8, 11, 14 or 17. For example, 5784
    ''' Mod 19 = 8, so 5784 is leap. Any other remainder leaves the default False.
    ''' </summary>
    Function IsLeap(ByVal Hy As Short) As Boolean
        Select Case (Hy) Mod 19
            Case 0, 3, 6, 8, 11, 14, 17
                IsLeap = True
                Exit Function
        End Select
    End Function


#Region " Chag Shabat Chool "

    ''' <summary>
    ''' Returns the status in force at the moment SelJD at place TP, taken from the Hebrew date of
    ''' SelJD or of SelJD+1. If an ordinary or intermediate day is followed by a festival or
    ''' Sabbath, it takes the next day's status from half an hour before sunset. A festival or
    ''' Sabbath keeps its status until the sun is 8.5 degrees below the horizon.
    ''' </summary>
    Function Chag_Shabat_By_CivilDate_Time_TP(ByVal SelJD As Double, ByVal TP As CSS.PlaceProperties) As String
        Dim AadJD As Double
        Dim SetJD As Double
        Dim AadHDT As CSS.Hebrew_Date
        Dim NowHDT As CSS.Hebrew_Date
        Dim ChSh_By_NowHDT As String
        Dim ChSh_By_AadHDT As String
        ' -0.833 degrees is the usual altitude for sunset, allowing for refraction and the sun's
        ' radius. 1/2/24 of a day is 30 minutes. Only AadJD uses this sunset, because SetJD is
        ' recomputed below.
        SetJD = Set_Rise_JD(SelJD, TP, "Sun", -0.833, "Setting", "Nearest")
        AadJD = SetJD - 1 / 2.0 / 24.0
        'REvert to after Motsaei Shabat
        SetJD = Set_Rise_JD(SelJD, TP, "Sun", -8.5, "Setting", "Nearest")

        ' Both dates use the place's time zone plus its summer offset, and AadHDT is the Hebrew
        ' date one day later.
        NowHDT = JdToHebDate(SelJD, TP.nSummer + TP.nTimeZone)
        AadHDT = JdToHebDate(SelJD + 1, TP.nSummer + TP.nTimeZone)
        ChSh_By_NowHDT = Chag_Shabat(NowHDT, TP)
        ChSh_By_AadHDT = Chag_Shabat(AadHDT, TP)


        If (ChSh_By_NowHDT = "חול" Or ChSh_By_NowHDT = "חוה^מ") Then
            If (ChSh_By_AadHDT = "חול" Or ChSh_By_AadHDT = "חוה^מ") Then
                Chag_Shabat_By_CivilDate_Time_TP = ChSh_By_NowHDT
            Else
                ' For example, on a Friday this returns שבת from 30 minutes before sunset onward,
                ' and the Friday's own status before that.
                If AadJD <= SelJD Then
                    Chag_Shabat_By_CivilDate_Time_TP = ChSh_By_AadHDT
                Else
                    Chag_Shabat_By_CivilDate_Time_TP = ChSh_By_NowHDT
                End If
            End If
        Else
            ' When today is a festival or Sabbath, the next day's status is returned only once the
            ' -8.5 degree time has passed. The holy status therefore continues after ordinary
            ' sunset.
            If SetJD <= SelJD Then
                Chag_Shabat_By_CivilDate_Time_TP = ChSh_By_AadHDT
            Else
                Chag_Shabat_By_CivilDate_Time_TP = ChSh_By_NowHDT
            End If
        End If
    End Function
    ''' <summary>
    ''' Gives the same two-day classification as the function above but without any time test.
    ''' Intermediate days count with ordinary days, and the result is one of the four Ch_ pairs.
    ''' </summary>
    Function Chag_Shabat_By_CivilDate(ByVal SelJD As Double, ByVal TP As CSS.PlaceProperties) As String
        Dim SetJD As Double
        Dim AadHDT As CSS.Hebrew_Date
        Dim NowHDT As CSS.Hebrew_Date
        Dim ChSh_By_NowHDT As String
        Dim ChSh_By_AadHDT As String
        SetJD = Set_Rise_JD(SelJD, TP, "Sun", -0.833, "Setting", "Nearest")
        NowHDT = JdToHebDate(SelJD, TP.nSummer + TP.nTimeZone)
        AadHDT = JdToHebDate(SelJD + 1, TP.nSummer + TP.nTimeZone)
        ChSh_By_NowHDT = Chag_Shabat(NowHDT, TP)
        ChSh_By_AadHDT = Chag_Shabat(AadHDT, TP)
        If (ChSh_By_NowHDT = "חול" Or ChSh_By_NowHDT = "חוה^מ") Then
            If (ChSh_By_AadHDT = "חול" Or ChSh_By_AadHDT = "חוה^מ") Then
                Chag_Shabat_By_CivilDate = Ch_Chol_Chol
            Else
                Chag_Shabat_By_CivilDate = Ch_Chol_Chag_Shabat
            End If
        Else
            If (ChSh_By_AadHDT = "חול" Or ChSh_By_AadHDT = "חוה^מ") Then
                Chag_Shabat_By_CivilDate = Ch_Chag_Shabat_Chol
            Else
                Chag_Shabat_By_CivilDate = Ch_Chag_Shabat_Chag_Shabat
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds Saturday to Chag's result: a weekday or intermediate day whose HebDateToDay value is 7
    ''' becomes שבת. A festival stays חג even on Saturday, so callers must accept either value for a
    ''' holy day. The Chool flag comes from IsChool(TP).
    ''' </summary>
    Function Chag_Shabat(ByVal SelHebDate As CSS.Hebrew_Date, ByVal TP As CSS.PlaceProperties) As String
        Dim SelDay As Short

        SelDay = HebDateToDay(SelHebDate, TP.nSummer + TP.nTimeZone)
        Chag_Shabat = Chag(SelHebDate.Year, SelHebDate.Month, SelHebDate.Day, IsChool(TP))

        Select Case Chag_Shabat
            Case "חג"
            Case "חוה^מ", "חול"
                Select Case SelDay
                    Case 7
                        Chag_Shabat = "שבת"
                    Case Else
                End Select
            Case Else
        End Select
    End Function

    ''' <summary>
    ''' Converts JD with the given time zone and hands the date to the year, month and day overload.
    ''' </summary>
    Function Chag(ByVal JD As Double, ByVal TimeZone As Single, ByVal Chool As Boolean) As String
        Dim SelHebDate As CSS.Hebrew_Date
        SelHebDate = JdToHebDate(JD, TimeZone)
        Chag = Chag(SelHebDate.Year, SelHebDate.Month, SelHebDate.Day, Chool)
    End Function
    Function Chag(ByVal selHebrew_Date As CSS.Hebrew_Date, ByVal Chool As Boolean) As String
        Chag = Chag(selHebrew_Date.Year, selHebrew_Date.Month, selHebrew_Date.Day, Chool)
    End Function
    ''' <summary>
    ''' Classifies a date as חג, חוה^מ or the default חול. Months are matched by the name from
    ''' HebMonthNameHeb, so no leap renumbering is needed and unlisted months are always חול. With
    ''' Chool, Tishrei 16 and 23, Nisan 16 and 22, and Sivan 7 become חג. The explicit חול cases
    ''' only restate the default.
    ''' </summary>
    Function Chag(ByVal Hy As Short, ByVal Hm As Short, ByVal Hd As Short, ByVal Chool As Boolean) As String
        Chag = "חול"
        Select Case HebMonthNameHeb(Hy, Hm, False)
            Case "תשרי"
                Select Case Hd
                    Case 1
                        Chag = "חג"
                    Case 2
                        Chag = "חג"
                    Case 9
                        Chag = "חול"
                    Case 10
                        Chag = "חג"
                    Case 14
                        Chag = "חול"
                    Case 15
                        Chag = "חג"
                    Case 16
                        If Chool Then Chag = "חג" Else Chag = "חוה^מ"
                    Case 17 To 21
                        Chag = "חוה^מ"
                    Case 22
                        Chag = "חג"
                    Case 23
                        If Chool Then Chag = "חג"
                    Case Else
                End Select
            Case "ניסן"
                Select Case Hd
                    Case 14
                        Chag = "חול" 'עש"פ 
                    Case 15
                        Chag = "חג"
                    Case 16
                        If Chool Then Chag = "חג" Else Chag = "חוה^מ"
                    Case 17 To 20
                        Chag = "חוה^מ"
                    Case 21
                        Chag = "חג"
                    Case 22
                        If Chool Then Chag = "חג"
                    Case Else
                End Select
            Case "סיון", "סיוון"
                Select Case Hd
                    Case 6
                        Chag = "חג" 'Shavuot
                    Case 5
                        Chag = "חול" 'Shavuot Erev
                    Case 7
                        If Chool Then Chag = "חג"
                    Case Else
                End Select
            Case "אלול"
                Select Case Hd
                    Case 29 'Erev Rosh Hshanah
                        Chag = "חול"
                    Case Else
                End Select
        End Select
    End Function

#End Region

#Region "Hag Coments"
    ''' <summary>
    ''' Shifts a Hebrew date, including its Hours, by AddDays through a Julian day. HDTNJD supplies
    ''' the Julian day, and converting back with the same zero time zone leaves the offset neutral.
    ''' Negative and fractional amounts are allowed, so 0.5 moves the time twelve hours and can
    ''' change the date.
    ''' </summary>
    Function AddDaysToHebrewDate(ByVal MyDate As CSS.Hebrew_Date, ByVal AddDays As Single) As CSS.Hebrew_Date
        Dim JD As Double
        Dim TimeZone As Integer : TimeZone = 0
        HDTNJD(JD, TimeZone, 0, MyDate.Year, MyDate.Month, MyDate.Day, MyDate.Hours)
        JD = JD + AddDays
        AddDaysToHebrewDate = JdToHebDate(JD, TimeZone)
    End Function

    ''' <summary>
    ''' Returns the name of a festival or of the Ninth of Av fast on MyHebDate, אין when there is
    ''' none, or - when Password_Is_True is false. Days that are festivals only with Chool are named
    ''' only when Chool is set. Without Chool, Tishrei 22 gets שמ״ת, the name that Tishrei 23 gets
    ''' with Chool.
    ''' </summary>
    Function HagNameByDate(ByVal MyHebDate As CSS.Hebrew_Date, ByVal Chool As Boolean) As String
        Dim HagName As String
        HagName = "אין"
        If Password_Is_True = False Then
            Return "-"
        End If
        With MyHebDate
            ' The shift makes Nisan 7 and Av 11 in every year. It changes MyHebDate.Month itself,
            ' so the weekday of Av below is taken from the year's second-to-last month.
            If IsLeap(.Year) = True And .Month > 6 Then .Month -= 1
            Select Case .Month
                Case 1 'תשרי
                    If .Day = 1 Then HagName = "א׳ דר״ה"
                    If .Day = 2 Then HagName = "ב׳ דר״ה"
                    If .Day = 10 Then HagName = "יום כיפור"
                    If .Day = 15 Then HagName = "א׳ דסוכות"
                    If .Day = 16 And Chool = True Then HagName = "ב׳ דסוכות"
                    If Chool Then
                        If .Day = 22 Then HagName = "שמ״ע"
                        If .Day = 23 Then HagName = "שמ״ת"
                    Else
                        If .Day = 22 Then HagName = "שמ״ת"
                    End If
                Case 7 'ניסן
                    If .Day = 15 Then HagName = "א׳ דפסח"
                    If .Day = 16 And Chool Then HagName = "ב׳ דפסח"
                    If .Day = 21 Then HagName = "ז׳ דפסח"
                    If .Day = 22 And Chool Then HagName = "ח׳ דפסח"
                Case 9 'סיון
                    If .Day = 6 Then HagName = "א׳ דשבועות"
                    If .Day = 7 And Chool Then HagName = "ב׳ דשבועות"
                Case 11 'אב
                    Dim AvWeekDay As Short
                    ' GetMonthsInYear minus 1 gives 12 in a 13-month year and 11 otherwise, and
                    ' the weekday uses a fixed time zone of 2. When Av 9 falls on weekday 7 no
                    ' fast is named that day, and Av 10, then weekday 1, gets the fast name
                    ' instead.
                    AvWeekDay = HebDateToDay(HebrewDate(.Year, GetMonthsInYear(.Year) - 1, .Day, .Hours), 2)
                    If .Day = 9 And AvWeekDay <> 7 Then HagName = "צום תשעה באב"
                    If .Day = 10 And AvWeekDay = 1 Then HagName = "צום תשעה באב"
                Case 8 'אייר
                Case 10 'תמוז
            End Select
        End With
        HagNameByDate = HagName
    End Function


    ''' <summary>
    ''' Returns one of the five book names, in Hebrew or in English according to Eng, from a book
    ''' number read in row index of DV. Oleh picks the column 7book, 4book or MafBook. With ByNum,
    ''' index itself is the book number, and anything else reads Book. Valid numbers are 1 to 5, and
    ''' 0 gives the empty first entry.
    ''' </summary>
    Function GetChumash(ByVal DV As DataView, _
ByVal index As Short, ByVal Oleh As String, _
ByVal Eng As Boolean) As String
        Dim TolaimChum() As String = {"", "בראשית", "שמות", "ויקרא", "במדבר", "דברים"}
        Dim TolaimChumEng() As String = {"", "Bereshit", "Shemot", "Vayikra", "Bamidbar", "Devarim"}
        Dim ChumNum As Short
        Select Case Oleh
            Case "7"
                ChumNum = Val(DV.Item(index).Item("7book").ToString)
            Case "4"
                ChumNum = Val(DV.Item(index).Item("4book").ToString)
            Case "Maftir"
                ChumNum = Val(DV.Item(index).Item("MafBook").ToString)
            Case "ByNum"
                ChumNum = index
            Case Else
                ChumNum = Val(DV.Item(index).Item("Book").ToString)
        End Select
        ' Val gives 0 for an empty or non-numeric cell, and such a 0 falls back to the Book column
        ' of the same row. In the ByNum case with index 0, this reads row 0 of DV.
        If ChumNum = 0 Then ChumNum = Val(DV.Item(index).Item("Book").ToString)
        If Eng Then GetChumash = TolaimChumEng(ChumNum) Else GetChumash = TolaimChum(ChumNum)
    End Function

    Function Translate_Oleh(ByVal Str As String) As String
        Select Case Str
            Case "ראשון"
                Return "aaa"
            Case "שני"
                Return "aaa"
            Case Else
                Return "aaa"
        End Select
    End Function
#End Region
End Module
