' Converts between Hebrew dates, day numbers and civil dates, and formats Hebrew dates, month
' names and month titles as Hebrew, English or French text. Conversions go through a day number:
' HDTNJD, NJDTHD, JdToHebDate and related helpers carry the place's time zone and summer offset.
' Month numbers follow IsLeap: in a leap year indexes 6 and 7 are Adar A and Adar B and every
' later month sits one higher, so the name lookups take the year with the month. Day flags in
' CSS.DayNamePro are packed into pipe-separated text and read back, and dates are tested for the
' Eruv Tavshilin and Mevarchin labels.
Partial Public Module ModHebDate

    ''' <summary>
    ''' Stays Nothing until the first ChangeParashaName call, which uses it as the test for whether
    ''' the resource still needs loading.
    ''' </summary>
    Dim ParashaNamesTable As DataTable
    Dim ParashaNamesView As DataView

    ''' <summary>
    ''' Passes 12 as the hour, so the day number is taken at midday of the Hebrew date before
    ''' NjdToDateTime turns it into a Date for the same place.
    ''' </summary>
    Public Function HdateToDate(ByVal Hy As Short, ByVal Hm As Short, ByVal Hd As Short, ByVal TP As CSS.PlaceProperties) As Date
        Dim Jd As Double = HdateToJd(Hy, Hm, Hd, 12, TP)
        Return NjdToDateTime(Jd, TP)
    End Function

    ''' <summary>
    ''' Returns what HDTNJD leaves in Jd, which starts at 0; because Jd is an Integer, only a whole
    ''' day number comes back and no time of day.
    ''' </summary>
    Public Function HdateToJd(ByVal Hy As Short, ByVal Hm As Short, ByVal Hd As Short, ByVal Hrs As Single, ByVal TP As CSS.PlaceProperties) As Integer
        Dim Jd As Integer = 0
        HDTNJD(Jd, TP.nTimeZone, TP.nSummer, Hy, Hm, Hd, Hrs)
        Return Jd
    End Function

    ''' <summary>
    ''' Renumbers a month when moving between a leap and a common year. Leap to common: 8 (Nisan)
    ''' becomes 7, 7 (Adar B) becomes 6 (Adar), and 6 (Adar A) stays 6. Common to leap: 6 (Adar)
    ''' becomes 7 (Adar B) and 5 stays. Equal leap status returns the month unchanged.
    ''' </summary>
    Function KeepSameHebMonth(ByVal LastHyear As Short, ByVal NewHyear As Short, ByVal Hmonth As Short) As Short
        If SignYear(NewHyear) = "פשוטה" And SignYear(LastHyear) = "מעוברת" And Hmonth > 6 Then Return Hmonth - 1
        If SignYear(NewHyear) = "מעוברת" And SignYear(LastHyear) = "פשוטה" And Hmonth > 5 Then Return Hmonth + 1
        Return Hmonth
    End Function

    ''' <summary>
    ''' Uses the same time zone into and out of the day number, so the offset is applied
    ''' consistently on both sides.
    ''' </summary>
    Public Function HebDateToCivilDate(ByVal HebDate As CSS.Hebrew_Date, ByVal TimeZone As Single) As CSS.Civil_Date
        Return JdToCivilDate(HebDateToJd(HebDate, TimeZone), TimeZone)
    End Function

    ''' <summary>
    ''' Returns the weekday number from JdToDay; elsewhere in this module 7 is tested as Shabbat and
    ''' JD - weekday + 1 as the first day of the week.
    ''' </summary>
    Public Function HebDateToDay(ByVal HebDate As CSS.Hebrew_Date, ByVal TimeZone As Single) As Short
        Return JdToDay(HebDateToJd(HebDate, TimeZone), TimeZone)
    End Function

    ''' <summary>
    ''' Fills the structure as given, with no range check on month or day.
    ''' </summary>
    Public Function HebrewDate(ByVal Hy As Short, ByVal Hm As Short, ByVal Hd As Short, ByVal Hrs As Double) As CSS.Hebrew_Date
        Dim X As CSS.Hebrew_Date
        X.Year = Hy
        X.Month = Hm
        X.Day = Hd
        X.Hours = Hrs
        Return X
    End Function

    ''' <summary>
    ''' Mode 0 gives day, month and year, Mode 1 gives day and month, and any other Mode returns an
    ''' empty string. Chaser switches to the short month spellings and shortens the year's "התש"
    ''' prefix; WithB puts "ב" before the month.
    ''' </summary>
    Public Function HebDate(ByVal JD As Double, ByVal TP As CSS.PlaceProperties, ByVal Mode As Short, _
                            Optional ByVal WithB As Boolean = True, Optional ByVal Chaser As Boolean = False, _
                            Optional ByVal WithGeresh As Boolean = True) As String
        Dim Hy, Hm, Hd As Short
        Dim Hebmonth, HebYear, BetPrefix As String
        'hy = HebYear, hm=HebMonth, hd=HebDay
        Dim Hrs As Single
        NJDTHD(JD, TP.nTimeZone, TP.nSummer, Hy, Hm, Hd, Hrs)
        ' Checked before any name lookup, so years up to 0 return a fixed Hebrew text instead of a
        ' formatted date.
        If Hy <= 0 Then HebDate = "לפני הבריאה" : Exit Function
        Hebmonth = HebMonthNameHeb(Hy, Hm, Chaser)
        HebYear = Gim(Hy, WithGeresh)
        If Chaser Then HebYear = HebYear.Replace("התש", "תש")
        BetPrefix = ""
        If WithB Then BetPrefix = "ב" Else BetPrefix = ""
        Select Case Mode
            Case 0 : Return Gim(Hd, WithGeresh) & " " & BetPrefix & Hebmonth & " " & HebYear
            Case 1 : Return Gim(Hd, WithGeresh) & " " & BetPrefix & Hebmonth
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Without IsWeekly, returns the month and year of JD with the "התש" prefix always shortened,
    ''' whatever Chaser says. With IsWeekly, the title covers the week that contains JD and may name
    ''' two months or two years.
    ''' </summary>
    Public Function Heb_Month_a_Year(ByVal JD As Double, ByVal TP As CSS.PlaceProperties, _
                                                   ByVal Chaser As Boolean, ByVal Geresh As Boolean, _
                                                   ByVal IsWeekly As Boolean) As String
        'hy = HebYear, hm=HebMonth, hd=HebDay

        Dim Hebmonth, HebYear As String
        Dim Hy, Hm, hd As Short
        Dim Hrs As Single
        If IsWeekly = False Then
            NJDTHD(JD, TP.nTimeZone, TP.nSummer, Hy, Hm, hd, Hrs)
            If Hy <= 0 Then Heb_Month_a_Year = "לפני הבריאה" : Exit Function
            Hebmonth = HebMonthNameHeb(Hy, Hm, Chaser)
            HebYear = Gim(Hy, Geresh)
            Return Hebmonth & " " & HebYear.Replace("התש", "תש")
        Else
            ' Time zone and summer offset are added into one offset here, while NJDTHD below
            ' receives them separately.
            Dim WeekDayNum As Short = JdToDay(JD, TP.nTimeZone + TP.nSummer)
            Dim HebMonths(1), HebYears(1) As String
            For i As Integer = 0 To 1
                ' The first pass reads the week's first day and the second reads six days later.
                ' Example: WeekDayNum 3 samples JD - 2 and JD + 4, so a week crossing a month
                ' boundary yields two different names.
                NJDTHD(JD - WeekDayNum + 1 + i * 6, TP.nTimeZone, TP.nSummer, Hy, Hm, hd, Hrs)
                HebMonths(i) = HebMonthNameHeb(Hy, Hm, Chaser)
                ' Both replacements are needed because Gim may write the year with or without the
                ' geresh after "ה".
                HebYears(i) = Gim(Hy, Geresh).Replace("התש", "תש") : HebYears(i) = HebYears(i).Replace("ה׳תש", "תש")
            Next
            Dim MonthTitle As String = HebMonths(0)
            If HebMonths(1) <> HebMonths(0) Then MonthTitle = MonthTitle & " - " & HebMonths(1)
            MonthTitle = MonthTitle & " " & HebYears(0)
            If HebYears(1) <> HebYears(0) Then MonthTitle = MonthTitle & " - " & HebYears(1)
            Return MonthTitle
        End If
    End Function

    ''' <summary>
    ''' Looks up the trimmed text in dvDescriptionDictionary; DataView.Find matches exactly on that
    ''' view's sort key. A match returns the Hebrew column for Hebrew and the English column for any
    ''' other language; no match returns the trimmed input.
    ''' </summary>
    Public Function Translate_Day_Description(ByVal Str As String, ByVal SelLanguage As Byte) As String
        Str = Str.Trim
        Dim Fi As Short = dvDescriptionDictionary.Find(Str)
        If Fi >= 0 Then
            Select Case SelLanguage
                Case cLanguage.Hebrew : Return dvDescriptionDictionary(Fi)("Hebrew").ToString.Trim
                Case Else : Return dvDescriptionDictionary(Fi)("English").ToString.Trim
            End Select
        Else
            Return Str
        End If
    End Function


    Friend Function ChangeParashaName(ByVal MyParasha As String, ByVal Eng As Boolean) As String
        ' The parasha table is loaded and sorted once, on the first call, and kept in
        ' ParashaNamesTable and ParashaNamesView for later calls. Find depends on the sort set here.
        If ParashaNamesTable Is Nothing Then
            ParashaNamesTable = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.Parashot_Data1)
            ParashaNamesView = ParashaNamesTable.DefaultView
            ParashaNamesView.Sort = "Parasha"
        End If
        ' DataView.Find returns -1 when no row matches, and the name is then passed through
        ' unchanged.
        Dim Fi As Short = ParashaNamesView.Find(MyParasha)
        If Fi = -1 Then Return MyParasha
        If Eng Then Return ParashaNamesView(Fi)("English").ToString Else Return ParashaNamesView(Fi)("Hebrew").ToString
    End Function

    ''' <summary>
    ''' Returns Hebrew words rather than a Boolean, and KeepSameHebMonth compares these exact
    ''' strings.
    ''' </summary>
    Public Function SignYear(ByVal Hyear As Short) As String
        If IsLeap(Hyear) Then Return "מעוברת" Else Return "פשוטה"
    End Function


    ''' <summary>
    ''' Uses time zone 0 in both directions. Hebrew output uses Gim with geresh and full month
    ''' spellings; English joins day, month and year with spaces; any other language, French
    ''' included, joins French names with hyphens.
    ''' </summary>
    Public Function DateToHebDateStr(ByVal MyDate As Date, ByVal Language As Byte, Optional ByVal withYear As Boolean = True) As String
        Dim MyJD As Double = DateToJD(MyDate, 0)
        Dim HebDate As CSS.Hebrew_Date = JdToHebDate(MyJD, 0)
        Select Case Language
            Case cLanguage.Hebrew
                Dim tx As String = ""
                If withYear Then
                    tx = Gim(HebDate.Year, True)
                    Return Gim(HebDate.Day, True) & " " & HebMonthNameHeb(HebDate.Year, HebDate.Month) & " " & tx
                End If
                Return Gim(HebDate.Day, True) & " " & HebMonthNameHeb(HebDate.Year, HebDate.Month)
            Case cLanguage.English
                If withYear Then
                    Return HebDate.Day.ToString & " " & HebMonthNameEng(HebDate.Year, HebDate.Month) & " " & HebDate.Year.ToString
                Else
                    Return HebDate.Day.ToString & " " & HebMonthNameEng(HebDate.Year, HebDate.Month)
                End If
            Case Else
                If withYear Then
                    Return HebDate.Day.ToString & "-" & HebMonthNameFrench(HebDate.Year, HebDate.Month) & "-" & HebDate.Year.ToString
                Else
                    Return HebDate.Day.ToString & "-" & HebMonthNameFrench(HebDate.Year, HebDate.Month)
                End If
        End Select
    End Function

    Public Function DateToHebrew_Date(ByVal MyDate As Date, ByVal TimeZone As Single) As CSS.Hebrew_Date
        Return JdToHebDate(DateToJD(MyDate, TimeZone), TimeZone)
    End Function

    Public Function CivilDateToHebrew_Date(ByVal MyDate As CSS.Civil_Date, ByVal TimeZone As Single) As CSS.Hebrew_Date
        Return JdToHebDate(CivilDateToJD(MyDate, TimeZone), TimeZone)
    End Function

    ''' <summary>
    ''' A common year has 12 months and a leap year 13, which is the highest valid month number for
    ''' the leap-year lookups.
    ''' </summary>
    Public Function GetMonthsInYear(ByVal Hyear As Short) As Short
        If IsLeap(Hyear) Then Return 13 Else Return 12
    End Function

    ''' <summary>
    ''' The month comes from the first day and, if different, from the last day, joined as "A - B".
    ''' "מנחם " is removed so Av shows alone, and "ה׳" is removed from both years.
    ''' </summary>
    Public Function HebrewMonthTitle(ByVal FirstDayHebDate As CSS.Hebrew_Date, ByVal LastDayHebDate As CSS.Hebrew_Date, ByVal withYear As Boolean) As String
        Dim HebMonth1 As String = HebMonthNameHeb(FirstDayHebDate.Year, FirstDayHebDate.Month).Replace("מנחם ", "")
        Dim HebYear1 As String = Gim(FirstDayHebDate.Year, True).Replace("ה׳", "")
        Dim Result As String = HebMonth1
        HebMonth1 = HebMonthNameHeb(LastDayHebDate.Year, LastDayHebDate.Month).Replace("מנחם ", "")
        Dim HebYear2 As String = Gim(LastDayHebDate.Year, True).Replace("ה׳", "")
        ' A different second year is cut to its last three characters and appended after a hyphen;
        ' an equal year adds nothing.
        If HebYear2 = HebYear1 Then HebYear2 = "" Else HebYear2 = "-" & Right(HebYear2, 3)
        ' HebMonth1 now holds the last day's month, and Result still holds the first day's, so
        ' this compares the two ends of the range.
        If HebMonth1 <> Result Then Result = Result & " - " & HebMonth1
        If withYear Then Result = Result & " " & HebYear1 & HebYear2
        Return Result
    End Function

    ''' <summary>
    ''' Index 0 holds a placeholder word and the last entry is empty. Common years use 1 to 12 and
    ''' leap years 1 to 13; a larger index throws. Static arrays are built once and kept across
    ''' calls.
    ''' </summary>
    Public Function HebMonthNameHeb(ByVal Hyear As Short, _
                                    ByVal Hmonth As Short, Optional ByVal Chaser As Boolean = False) As String
        Static aNonLeap As String() = New String() {"חודש", "תשרי", "מרחשון", "כסלו", "טבת", "שבט", "אדר", "ניסן", _
                                           "אייר", "סיון", "תמוז", "מנחם אב", "אלול", ""}
        Static aLeap As String() = New String() {"חודש", "תשרי", "מרחשון", "כסלו", "טבת", "שבט", "אדר א׳", "אדר ב׳", _
                                           "ניסן", "אייר", "סיון", "תמוז", "מנחם אב", "אלול", ""}
        Static aChaserNonLeap As String() = New String() {"חודש", "תשרי", "חשון", "כסלו", "טבת", "שבט", "אדר", "ניסן", _
                                   "אייר", "סיון", "תמוז", "אב", "אלול", ""}
        Static aChaserLeap As String() = New String() {"חודש", "תשרי", "חשון", "כסלו", "טבת", "שבט", "אדר א׳", "אדר ב׳", _
                                          "ניסן", "אייר", "סיון", "תמוז", "אב", "אלול", ""}
        If Chaser Then
            If IsLeap(Hyear) Then Return aChaserLeap(Hmonth) Else Return aChaserNonLeap(Hmonth)
        Else
            If IsLeap(Hyear) Then Return aLeap(Hmonth) Else Return aNonLeap(Hmonth)
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when no name matches, the same index as the placeholder entry. With
    ''' Allways12Months, Adar A and Adar B both fold into Adar and common-year numbering is used for
    ''' any year, so Nisan is 7 even in a leap year.
    ''' </summary>
    Public Function HebMonthNumber(ByVal Hyear As Short, ByVal HmonthName As String, _
                               Optional ByVal Allways12Months As Boolean = False) As Short
        Static aNonLeap As String() = New String() {"חודש", "תשרי", "חשון", "כסלו", "טבת", "שבט", "אדר", "ניסן", _
                                "אייר", "סיון", "תמוז", "אב", "אלול", ""}
        Static aLeap As String() = New String() {"חודש", "תשרי", "חשון", "כסלו", "טבת", "שבט", "אדר א", "אדר ב", "ניסן", _
                                "אייר", "סיון", "תמוז", "אב", "אלול", ""}
        ' Both the apostrophe and the Hebrew geresh are removed, so "אדר א׳" and "אדר א'" both
        ' match the "אדר א" entry in the leap table.
        HmonthName = HmonthName.Replace("'", "")
        HmonthName = HmonthName.Replace("׳", "")
        ' Spelling variants are rewritten to the forms stored in the tables. A plain "אדר" in a
        ' leap year matches no leap entry unless Allways12Months is set, and so returns 0.
        HmonthName = HmonthName.Replace("מרחשוון", "חשון")
        HmonthName = HmonthName.Replace("מרחשון", "חשון")
        HmonthName = HmonthName.Replace("חשוון", "חשון")
        HmonthName = HmonthName.Replace("מנחם אב", "אב")
        HmonthName = HmonthName.Replace("כסליו", "כסלו")
        HmonthName = HmonthName.Replace("סיוון", "סיון")
        If Allways12Months Then
            HmonthName = HmonthName.Replace("אדר א", "אדר")
            HmonthName = HmonthName.Replace("אדר ב", "אדר")
            For I As Short = 0 To CShort(aNonLeap.Length - 1)
                If HmonthName = aNonLeap(I) Then Return I
            Next
        Else
            If IsLeap(Hyear) Then
                For I As Short = 0 To CShort(aLeap.Length - 1)
                    If HmonthName = aLeap(I) Then Return I
                Next
            Else
                For I As Short = 0 To CShort(aNonLeap.Length - 1)
                    If HmonthName = aNonLeap(I) Then Return I
                Next
            End If
        End If
        Return 0
    End Function


    ''' <summary>
    ''' French gets its own names; any language other than Hebrew and French falls through to
    ''' English.
    ''' </summary>
    Public Function HebMonthNameLang(ByVal Hyear As Short, ByVal Hmonth As Short, ByVal Lang As Byte) As String
        Select Case Lang
            Case cLanguage.Hebrew : Return HebMonthNameHeb(Hyear, Hmonth)
            Case cLanguage.French : Return HebMonthNameFrench(Hyear, Hmonth)
            Case Else : Return HebMonthNameEng(Hyear, Hmonth)
        End Select
    End Function

    ''' <summary>
    ''' The array is built fresh on each call. In a leap year the loop runs downward so each entry
    ''' is copied before it is overwritten: Nisan moves from 7 to 8 and Elul from 12 to 13, and then
    ''' 6 and 7 become Adar A and Adar B. In a common year index 14 is never set.
    ''' </summary>
    Public Function HebMonthNameEng(ByVal Hyear As Short, ByVal Hmonth As Short) As String
        Dim MonthsArr(14) As String
        MonthsArr(0) = "Month"

        MonthsArr(1) = "Tishre"
        MonthsArr(2) = "Heshvan"
        MonthsArr(3) = "Kislev"
        MonthsArr(4) = "Teveth"
        MonthsArr(5) = "Shevat"
        MonthsArr(6) = "Adar"

        MonthsArr(7) = "Nisan"
        MonthsArr(8) = "Iyar"
        MonthsArr(9) = "Sivan"
        MonthsArr(10) = "Tamuz"
        MonthsArr(11) = "Av"
        MonthsArr(12) = "Elul"
        MonthsArr(13) = ""

        If IsLeap(Hyear) Then
            For I As Short = 13 To 8 Step -1
                MonthsArr(I) = MonthsArr(I - 1)
            Next
            MonthsArr(6) = "Adar A"
            MonthsArr(7) = "Adar B"
            MonthsArr(14) = ""
        End If
        Return MonthsArr(Hmonth)
    End Function


    ''' <summary>
    ''' Uses the same leap-year shift as HebMonthNameEng, with French spellings.
    ''' </summary>
    Public Function HebMonthNameFrench(ByVal Hyear As Short, ByVal Hmonth As Short) As String
        Dim MonthsArr(14) As String
        MonthsArr(0) = "mois"

        MonthsArr(1) = "Tichri"
        MonthsArr(2) = "Heshvan"
        MonthsArr(3) = "Kislev"
        MonthsArr(4) = "Tevet"
        MonthsArr(5) = "Chevat"
        MonthsArr(6) = "Adar"

        MonthsArr(7) = "Nissan"
        MonthsArr(8) = "l'air"
        MonthsArr(9) = "Sivan"
        MonthsArr(10) = "Tammuz"
        MonthsArr(11) = "Av"
        MonthsArr(12) = "Eloul"
        MonthsArr(13) = ""

        If IsLeap(Hyear) Then
            For I As Short = 13 To 8 Step -1
                MonthsArr(I) = MonthsArr(I - 1)
            Next
            MonthsArr(6) = "Adar A"
            MonthsArr(7) = "Adar B"
            MonthsArr(14) = ""
        End If
        Return MonthsArr(Hmonth)
    End Function

    ''' <summary>
    ''' Gives the same count as GetMonthsInYear.
    ''' </summary>
    Public Function HebMonthsCount(ByVal Hyear As Short)
        If IsLeap(Hyear) Then Return 13 Else Return 12
    End Function

    ''' <summary>
    ''' Produces 18 fields that alternate between a label and a flag's ToString text. The flags sit
    ''' at odd positions 1 to 17, which are the positions StringToDayNamePro reads back.
    ''' </summary>
    Public Function DayNameProToString(ByVal DayNamePro As CSS.DayNamePro) As String
        Dim STR(17) As String
        STR(0) = W_EruvTavshilin
        STR(1) = DayNamePro.EruvTavshilin.ToString

        STR(2) = W_Hilulot
        STR(3) = DayNamePro.Hilulot.ToString

        STR(4) = W_Nesieem
        STR(5) = DayNamePro.Nesieem.ToString

        STR(6) = W_ShabatMevarchin
        STR(7) = DayNamePro.ShabatMevarchin.ToString

        STR(8) = W_YmeRoshChodesh
        STR(9) = DayNamePro.YmeRoshChodesh.ToString

        STR(10) = W_Zioni
        STR(11) = DayNamePro.Zioni.ToString

        STR(12) = W_Shovavim
        STR(13) = DayNamePro.Shovavim.ToString

        STR(14) = W_Bahab
        STR(15) = DayNamePro.Bahab.ToString

        STR(16) = W_GeshamimChool
        STR(17) = DayNamePro.GeshamimChool.ToString


        Dim X As String = ""
        ' The separator is added after every field except the last, so 18 fields are joined by 17
        ' pipes.
        For I As Short = 0 To CShort(STR.Length - 1)
            X &= STR(I)
            If I < STR.Length - 1 Then X &= "|"
        Next
        Return X

    End Function

    ''' <summary>
    ''' Text with fewer than 14 fields gets fixed defaults: EruvTavshilin and Bahab are True and the
    ''' rest False. Longer text is read from the odd positions, and CBool throws on any of fields 1
    ''' to 13 that is not Boolean text. An 18-field string from DayNameProToString restores all nine
    ''' flags.
    ''' </summary>
    Public Function StringToDayNamePro(ByVal Str As String) As CSS.DayNamePro
        Dim Fields() As String = Split(Str, "|")
        Dim Result As CSS.DayNamePro
        ' Split returns one element for an empty string, so this check must come before the field
        ' count; otherwise empty text would receive the fewer-than-14 defaults instead of an
        ' all-False result.
        If Str = "" Then Return Result
        Select Case Fields.Length
            Case Is < 14
                Result.EruvTavshilin = True

                Result.Hilulot = False
                Result.Nesieem = False
                Result.ShabatMevarchin = False
                Result.YmeRoshChodesh = False
                Result.Zioni = False
                Result.Shovavim = False

                Result.Bahab = True
            Case Else
                Result.EruvTavshilin = CBool(Fields(1))
                Result.Hilulot = CBool(Fields(3))
                Result.Nesieem = CBool(Fields(5))
                Result.ShabatMevarchin = CBool(Fields(7))
                Result.YmeRoshChodesh = CBool(Fields(9))
                Result.Zioni = CBool(Fields(11))
                Result.Shovavim = CBool(Fields(13))
                Try
                    ' With exactly 15 fields, Fields(15) is out of range, so the catch below sets
                    ' False. The same happens for GeshamimChool with 17 fields.
                    If Fields.Length > 14 Then Result.Bahab = CBool(Fields(15))
                Catch ex As Exception
                    Result.Bahab = False
                End Try
                Try
                    If Fields.Length > 16 Then Result.GeshamimChool = CBool(Fields(17))
                Catch ex As Exception
                    Result.GeshamimChool = False
                End Try
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Appends the Eruv Tavshilin label to C through AddComma and returns C, unchanged if the date
    ''' does not qualify. For Nisan, a Wd 4 match under Chool covers days 14 and 20, unlike
    ''' EruvTabshilin, which covers only day 14.
    ''' </summary>
    Public Function EruvTavshilin(ByVal Hdate As CSS.Hebrew_Date, _
             ByVal Wd As Short, ByVal Chool As Boolean, ByVal C As String) As String
        ' HebMonthNameHeb is called without Chaser, so it returns "סיון", which the Sivan case
        ' below matches.
        Dim HebMName As String = Replace(HebMonthNameHeb(Hdate.Year, Hdate.Month), "'", "")
        Select Case HebMName
            Case "תשרי"
                If Chool And Wd = 4 Then
                    Select Case Hdate.Day
                        Case 14, 21 : C = AddComma(C, ("עירוב תבשילין"))
                    End Select
                End If
                ' Jumping to Ending has the same effect as leaving the Select, since Ending only
                ' returns C.
                GoTo Ending
            Case "ניסן"
                If Chool Then
                    If Wd = 4 Then
                        Select Case Hdate.Day
                            Case 14, 20 : C = AddComma(C, ("עירוב תבשילין"))
                        End Select
                    End If
                End If
                If Wd = 5 Then
                    Select Case Hdate.Day
                        Case 20 : C = AddComma(C, ("עירוב תבשילין"))
                    End Select
                End If
                GoTo Ending
            Case "סיוון", "סיון"
                If Wd = 5 Then
                    Select Case Hdate.Day
                        Case 5 : C = AddComma(C, ("עירוב תבשילין"))
                    End Select
                End If
                GoTo Ending
            Case "אלול"
                If Wd = 4 Then
                    Select Case Hdate.Day
                        Case 29 : C = AddComma(C, ("עירוב תבשילין"))
                    End Select
                End If
        End Select
Ending:
        Return C
    End Function

    ''' <summary>
    ''' Adds the label on a Wd 7 day from 23 to 29 in any month except Elul. Example: Wd 7 on 25
    ''' Kislev adds it, and day 30 never does.
    ''' </summary>
    Public Function Mevarchin(ByVal Hdate As CSS.Hebrew_Date, ByVal Wd As Short, ByVal C As String) As String
        Select Case HebMonthNameHeb(Hdate.Year, Hdate.Month)
            ' Leaves C unchanged, so Elul is excluded from the rule in the Case Else branch.
            Case "אלול" : C = C
            Case Else
                If Hdate.Day >= 23 And Not Hdate.Day = 30 And Wd = 7 Then C = AddComma(C, ("מברכין החודש"))
        End Select
        Return C
    End Function

    ''' <summary>
    ''' Uses the same day rules as EruvTavshilin but returns only the label, or an empty string,
    ''' instead of adding to an existing text.
    ''' </summary>
    Public Function EruvTabshilin(ByVal Hdate As CSS.Hebrew_Date, _
                       ByVal Wd As Short, ByVal IsChool As Boolean, ByVal Lang As Byte) As String
        Dim IsEruvDay As Boolean = False
        Dim HebMName As String
        HebMName = HebMonthNameHeb(Hdate.Year, Hdate.Month)
        HebMName = HebMName.Replace("'", "")
        HebMName = HebMName.Replace("׳", "")
        Select Case HebMName
            Case "תשרי"
                Select Case Hdate.Day
                    Case 14, 21 : IsEruvDay = (Wd = 4 And IsChool)
                End Select
            Case "ניסן"
                Select Case Hdate.Day
                    Case 14 : IsEruvDay = (Wd = 4 And IsChool)
                    Case 20 : IsEruvDay = (Wd = 5)
                End Select
            Case "סיוון", "סיון"
                Select Case Hdate.Day
                    Case 5 : IsEruvDay = (Wd = 5)
                End Select
            Case "אלול"
                Select Case Hdate.Day
                    Case 29 : IsEruvDay = (Wd = 4)
                End Select
        End Select
        ' Hebrew gets the Hebrew label; every other language gets the fixed English text.
        If IsEruvDay Then
            Select Case Lang
                Case cLanguage.Hebrew : Return ("עירוב תבשילין")
                Case Else : Return "EruvTabshilin"
            End Select
        End If
        Return ""
    End Function

End Module
