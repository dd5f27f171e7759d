' Turns a date into the text of daily and weekly study readings, plus a seven-year-cycle label and
' a multi-line combination of names built from the date's parts. Many readings work the same way:
' the date becomes a whole day number, its distance from a fixed start date is taken, and that
' distance is reduced modulo the cycle length to pick a row from a table. Most functions that use
' a table keep it in Static locals filled on their first call, so each resource is split once per
' process and each function keeps its own copy. The weekly Mishna and Daf Yomi functions call
' their daily counterparts for the first and last day of the week and join the two results. Many
' functions return an empty result before doing any work when Password_Is_True is false.
Imports CSS

Public Module ModLimudim

#Region "Common to several functions"

    ''' <summary>
    ''' The ten Arabic-Indic digit characters, in order from zero to nine.
    ''' </summary>
    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"

#End Region

#Region "Zohar"

    ''' <summary>
    ''' Returns the Zohar text for the week that contains selHebdate, so every day of one week gets
    ''' the same row. The date's whole day number is measured from a fixed start, moved back to the
    ''' week's first day, and reduced modulo the row count. That picks a tab-separated row whose
    ''' columns 6, 7 and 8 give the daf, a short title and the section numbers. Dates before the
    ''' start are first moved forward by whole cycles.
    ''' </summary>
    Public Function Zohar_Yomi(ByVal selHebdate As Hebrew_Date, ByVal TimeZone As Single) As String

        ' Static, so the start date is built once and shared by every call; HebDateToJd turns it
        ' into a day number on each call.
        Static ZoharJd As Hebrew_Date = HebrewDate(5777, 7, 10, 12.0)
        Static ZoharListRows As Int32
        Static ZoharList() As String
        Dim OfficialString As String
        Dim SelectedJd, ZoharJd2, DiffDays, Row As Integer
        Dim DayOfWeek As Int16
        Dim Cols() As String
        Dim Zohar_Short, Daf, Seif As String

        If ZoharList Is Nothing Then
            ' The cycle length is one less than the number of split pieces, so the Mod never
            ' reaches the last piece, which is whatever follows the final line break.
            ZoharList = My.Resources.Zohar_Yomi_text.Split(vbCrLf) : ZoharListRows = ZoharList.Length - 1
        End If

        ' jd of first daf from official zohar listing
        'NOTE: must be Gliyon, Each seif must be separate row
        With ZoharJd
            ZoharJd2 = HebDateToJd(ZoharJd, 0)
            ' Adding 0.5 before Int rounds the selected day number to the nearest whole number.
            SelectedJd = Int(HebDateToJd(selHebdate, 0) + 0.5)
            ' Moves an early date forward by whole cycles until it is on or after the start. For
            ' example, with the start at day 1000 and 365 rows, day 900 becomes 1265, which is 265
            ' days in.
            Do While SelectedJd < ZoharJd2
                SelectedJd += ZoharListRows
            Loop
            DiffDays = SelectedJd - ZoharJd2
        End With
        DayOfWeek = HebDateToDay(selHebdate, TimeZone)
        ' Steps back to the week's first day as HebDateToDay numbers it. With DiffDays 20 on day 3
        ' of the week, the count becomes 18, the same count the week's first day gives.
        DiffDays -= DayOfWeek - 1

        ' A negative count means the week's first day lies before the start, and such dates get an
        ' empty result.
        If DiffDays < 0 Then Return ""
        Row = DiffDays Mod ZoharListRows
        Cols = ZoharList(Row).Split(Chr(9))
        ' A row without tabs, such as a blank line, has no reading and yields an empty string.
        If Cols.Length < 2 Then Return ""
        Daf = Cols(6)
        Zohar_Short = Cols(7)
        Seif = Cols(8)
        ' A daf cell holding only a double-quote character repeats the daf of the rows above, so
        ' the loop walks upward to the nearest row that names one. The short title and the
        ' sections still come from the selected row.
        If Daf = """" Then  ' if begin in the midle of the parasha
            Do
                Row -= 1
                Cols = ZoharList(Row).Split(Chr(9))
                Daf = Cols(6)
            Loop While Daf = """" And (Row >= 0)
        End If

        OfficialString = "זוהר היומי: " & Daf & " " & Zohar_Short & " סעיפים " & Seif
        ' Strips line feeds a row may still carry after the split, then collapses the doubled
        ' spaces that empty cells leave.
        OfficialString = OfficialString.Replace(vbLf, "")
        OfficialString = OfficialString.Replace("  ", " ")

        Return OfficialString


    End Function

#End Region


#Region "Halacha Yomit"

    ''' <summary>
    ''' Returns the halacha range studied over the week containing selHebdate, from the row of the
    ''' week's first day to the row six days later. When Details, trimmed, equals "ספר", only the
    ''' book column is returned; any other value returns book, siman and halacha for both ends.
    ''' Unlike Halacha_Yomit, this function steps back to the week's first day, and it keeps its own
    ''' cached copy of the same resource.
    ''' </summary>
    Public Function Halacha_Yomit_Weekly(ByVal selHebdate As Hebrew_Date, ByVal TimeZone As Single, ByVal Details As String) As String
        'ex: וראה מ"א סימן תנט סי"ד-טו וזה יהיה לך-ובקלף וזה יהיה לך-מצות דאורייתא 

        Static HalachaYomitJd As Hebrew_Date = HebrewDate(5772, 4, 18, 12.0)
        Static HalachaYomitList() As String
        Static HalachaYomitListRows As Int32

        If HalachaYomitList Is Nothing Then
            HalachaYomitList = My.Resources.res_Fixed_Texts_Dll.Halacha_Yomit1.Split(vbCrLf) : HalachaYomitListRows = HalachaYomitList.Length - 1
        End If

        Dim HalachaYomitJd2 As Int32 = HebDateToJd(HalachaYomitJd, 0)
        Dim SelectedJd As Int32 = Int(HebDateToJd(selHebdate, 0) + 0.5)

        ' Same wrap as in Zohar_Yomi: early dates move forward by whole cycles.
        Do While SelectedJd < HalachaYomitJd2
            SelectedJd += HalachaYomitListRows
        Loop
        Dim DifferenceDays As Int32 = SelectedJd - HalachaYomitJd2

        Dim dayofWeek As Int16 = HebDateToDay(selHebdate, TimeZone)
        DifferenceDays -= dayofWeek - 1
        ' Dates in the partial week before the start get an empty result.
        If DifferenceDays < 0 Then Return ""

        ' Seif holds a row index here, not a halacha number.
        Dim Seif As Int32 = DifferenceDays Mod HalachaYomitListRows
        Dim BeginingParsh() As String = HalachaYomitList(Seif).Split(Chr(9))

        ' The last row is six rows on, reduced by the same Mod, so a week that crosses the end of
        ' the list takes its last row from the beginning. With 100 rows and a first row of 97, the
        ' last row is 103 Mod 100 = 3.
        DifferenceDays += 6
        Seif = DifferenceDays Mod HalachaYomitListRows 'last
        Dim EndingParsh() As String = HalachaYomitList(Seif).Split(Chr(9))

        ' Only the beginning row is checked for having columns.
        If BeginingParsh.Length < 2 Then Return ""

        ' Details is trimmed before this comparison, while Halacha_Yomit compares it as given.
        If Details.Trim() = "ספר" Then
            ' When the week spans two books, both are returned: the beginning book first, then the
            ' ending book.
            If EndingParsh(2) = BeginingParsh(2) Then Return EndingParsh(2) Else Return BeginingParsh(2) & "-" & EndingParsh(2)
        End If

        ' When both ends are in the same book, the ending book is blanked so the book appears
        ' once; the double space this leaves is collapsed before returning.
        If EndingParsh(2) = BeginingParsh(2) Then EndingParsh(2) = ""
        ' Column 0 holds the siman and column 1 the halacha, and either may be a range written as
        ' two parts joined by a hyphen.
        Dim BeginingList As String() = Split(BeginingParsh(0), "-") : Dim EndingList As String() = Split(EndingParsh(0), "-")
        Dim BeginingListHalachot() As String = Split(BeginingParsh(1), "-") : Dim EndingListHalachot() As String = Split(EndingParsh(1), "-")
        Dim Siman_Ending As String
        Dim Halachot_Ending As String
        ' A two-part range ends at its second part, while the beginning always takes its first
        ' part. A week starting in a row "10-12" and ending in a row "13-15" therefore reads from
        ' 10 to 15. A single value, or a cell with more hyphens, ends at its first part.
        If EndingList.Length = 2 Then ' to short '- text 
            Siman_Ending = EndingList(1)
        Else
            Siman_Ending = EndingList(0)
        End If
        If EndingListHalachot.Length = 2 Then ' to short '- text 
            Halachot_Ending = EndingListHalachot(1)
        Else
            Halachot_Ending = EndingListHalachot(0)
        End If

        Dim Tmp As String = BeginingParsh(2) & " " & BeginingList(0) & "," & BeginingListHalachot(0) & " - " & EndingParsh(2) & " " & Siman_Ending & "," & Halachot_Ending
        Tmp = Tmp.Replace(vbLf, "")
        Tmp = Tmp.Replace("  ", " ")
        Return Tmp


    End Function


    ''' <summary>
    ''' Returns the halacha for selHebdate itself, one row per day with no step back to the week's
    ''' start, so consecutive days advance one row at a time. Details picks one column: "סימן" gives
    ''' the trimmed siman, "סעיף" the halacha and "ספר" the book. Any other value joins book, siman
    ''' and halacha.
    ''' </summary>
    Public Function Halacha_Yomit(ByVal selHebdate As Hebrew_Date, ByVal Details As String) As String
        ' Details = "סימן", "ספר", "סעיף"

        Static HalachaYomitJd As Hebrew_Date = HebrewDate(5772, 4, 18, 12.0)
        Static HalachaYomitList() As String
        Static HalachaYomitListRows As Int32

        If HalachaYomitList Is Nothing Then
            HalachaYomitList = My.Resources.res_Fixed_Texts_Dll.Halacha_Yomit1.Split(vbCrLf) : HalachaYomitListRows = HalachaYomitList.Length - 1
        End If

        Dim HalachaYomitJd2 As Int32 = HebDateToJd(HalachaYomitJd, 0)
        Dim SelectedJd As Int32 = Int(HebDateToJd(selHebdate, 0) + 0.5)

        Do While SelectedJd < HalachaYomitJd2
            SelectedJd += HalachaYomitListRows
        Loop
        Dim DifferenceDays As Int32 = SelectedJd - HalachaYomitJd2

        Dim Row As Int32 = DifferenceDays Mod HalachaYomitListRows
        Dim Cols() As String = HalachaYomitList(Row).Split(Chr(9))
        If Cols.Length < 2 Then Return ""
        Select Case Details
            Case "סימן"
                Return Cols(0).Trim
            Case "סעיף"
                Return Cols(1)
            Case "ספר"
                Return Cols(2)
            Case Else
                ' Only this combined form strips line feeds; the single-column cases return the
                ' cell exactly as split.
                Dim Full As String = Cols(2) & " " & Cols(0) & ", " & Cols(1)
                Full = Full.Replace(vbLf, "")

                Return Full
        End Select


    End Function

#End Region

#Region "Shmita"

    ''' <summary>
    ''' Names the year's place in the seven-year cycle from Hyear Mod 7. Remainders 1 to 6 give
    ''' positions one to six, and remainder 0 gives the cycle's final year; for example, 14 Mod 7 =
    ''' 0. Remainders 3 and 6 use a different leading label from 1, 2, 4 and 5.
    ''' </summary>
    Public Function SevenYears(ByVal Hyear As Int16) As String
        Select Case Hyear Mod 7
            Case 1 : Return "שנת מע״ש - ראשונה לשמיטה"
            Case 2 : Return "שנת מע״ש - שניה לשמיטה"
            Case 3 : Return "שנת מ״ע - שלישית לשמיטה"
            Case 4 : Return "שנת מע״ש - רביעית לשמיטה"
            Case 5 : Return "שנת מע״ש - חמישית לשמיטה"
            Case 6 : Return "שנת מ״ע - שישית לשמיטה"
            Case Else : Return "שנת השמיטה"
        End Select
    End Function

#End Region

#Region "Tikun Birurim"

    ''' <summary>
    ''' Builds a seven-line text for the date. The lines are the weekday, a group for the day of the
    ''' month, the month with two further fixed lines, and then the unit, ten, hundred and thousand
    ''' digits of the Hebrew year, each mapped to a name from the fixed arrays below. Lines after
    ''' the first are joined with a line break and a leading "ד".
    ''' </summary>
    Public Function TikunBirurim(ByVal JD As Double, ByVal TP As PlaceProperties) As String
        If Not Password_Is_True Then Return ""
        ' The date is taken in local time, time zone plus summer offset, and the same offset is
        ' used for the weekday.
        Dim selHebdate As Hebrew_Date = JdToHebDate(JD, TP.nTimeZone + TP.nSummer)
        Dim KVZ() As String = {"חסד", "גבורה", "תפארת", "נצח", "הוד", "יסוד"}
        Dim Heb_KVZ_H() As String = {"כתר", "חכמה", "בינה", "חסד", "גבורה", "תפארת", "נצח", "הוד", "יסוד", "מלכות"}
        Dim MonthsCombinations() As String = {"חסד", "גבורה", "ת״ת", "נצח", "הוד", "יסוד", "חסד", "גבורה", "תפארת", "נצח", "הוד", "יסוד"}
        Dim MonthsCombinationsLeap() As String = {"חסד", "גבורה", "ת״ת", "נצח", "הוד", "יסוד", "יסוד", "חסד", "גבורה", "תפארת", "נצח", "הוד", "יסוד"}
        Dim DaysCombinations() As String = {"חכמה", "בינה", "ת״ת", "מלכות"}
        Dim HKVZ() As String = {"חסד", "גבורה", "תפארת", "נצח", "הוד", "יסוד", "מלכות"}
        ' Splits the year into digits: 4321 gives millennium 4, century 3, decade 2 and unit 1.
        Dim HeadMillennium As Int16 = Int(selHebdate.Year / 1000)
        Dim HeadCentury As Int16 = Int((selHebdate.Year - (HeadMillennium * 1000)) / 100)
        Dim HeadDecade As Int16 = Int((selHebdate.Year - (HeadMillennium * 1000) - (HeadCentury * 100)) / 10)
        Dim HeadYear As Int16 = selHebdate.Year - (HeadMillennium * 1000) - (HeadCentury * 100) - (HeadDecade * 10)
        ' For a unit digit of 0, the decade is lowered by one, wrapping -1 to 9, while the unit
        ' still indexes entry 0; so 4320 gives decade 1 and unit 0. The century is not adjusted.
        If HeadYear = 0 Then ' if year = 5000, 4000 etc
            HeadDecade -= 1 : If HeadDecade = -1 Then HeadDecade = 9
        End If
        Dim DayOfWeek As Int16 = JdToDay(JD, TP.nTimeZone + TP.nSummer)


        Dim Tikun(6) As String

        ' HKVZ has seven entries, so DayOfWeek is expected to be in 1 to 7.
        Tikun(0) = HKVZ(DayOfWeek - 1)
        ' Days 1 and 30 take the fixed name. Other days fall into weeks counted from day 2: days
        ' 2-8 give index 0, 9-15 index 1, 16-22 index 2, and 23-29 index 3, the last entry of
        ' DaysCombinations.
        If Not selHebdate.Day = 1 And Not selHebdate.Day = 30 Then
            Dim DailyCount As Int16 = Int((selHebdate.Day - 2) / 7)
            Tikun(1) = DaysCombinations(DailyCount)
        Else
            Tikun(1) = "כתר"
        End If

        ' Only the two year types listed fill the month line; for any other SignYear result,
        ' Tikun(2) stays Nothing and adds nothing to the text.
        Select Case SignYear(selHebdate.Year)
            Case "פשוטה"
                ' Months 1-6 of a common year get the first pair of fixed lines, and months 7-12
                ' get the second.
                Tikun(2) = MonthsCombinations(selHebdate.Month - 1) & vbCrLf
                Select Case selHebdate.Month
                    Case 1 To 6 : Tikun(2) &= "דמ״ה דמ״ה" & vbCrLf & "ומ״ה דב״ן"
                    Case 7 To 12 : Tikun(2) &= "דב״ן דמ״ה" & vbCrLf & "ודב״ן דב״ן"
                End Select

            Case "מעוברת"
                ' The leap-year array repeats its sixth entry, so months 6 and 7 share a name and
                ' later months shift by one. Months 1-7 and 8-13 split the fixed lines.
                Tikun(2) = MonthsCombinationsLeap(selHebdate.Month - 1) & vbCrLf
                Select Case selHebdate.Month
                    Case 1 To 7 : Tikun(2) &= "דמ״ה דמ״ה" & vbCrLf & "ומ״ה דב״ן"
                    Case 8 To 13 : Tikun(2) &= "דב״ן דמ״ה" & vbCrLf & "ודב״ן דב״ן"
                End Select
        End Select

        ' Heb_KVZ_H has ten entries, for digits 0 to 9; the millennium indexes KVZ, which has six.
        Tikun(3) = Heb_KVZ_H(HeadYear)
        Tikun(4) = Heb_KVZ_H(HeadDecade)
        Tikun(5) = Heb_KVZ_H(HeadCentury)
        Tikun(6) = KVZ(HeadMillennium)
        Dim Strring As String = ""
        For i As Int16 = 0 To 6
            If i > 0 Then
                Strring &= vbCrLf & "ד"
            End If

            Strring &= Tikun(i)

        Next
        Return Strring

    End Function

#End Region

#Region "Daily Limud"

#Region "Daily Mishna Yomit"
    ''' <summary>
    ''' Returns the daily Mishna reading for JD as computed by MishnaYomitStrings. Details "פרק"
    ''' gives the chapter or chapter range, and "משנה" gives the mishna range. Any other value gives
    ''' the full reference, written more compactly when the start and end share a tractate or
    ''' chapter. Dates before a fixed threshold return "לא נהג".
    ''' </summary>
    Public Function DailyMishnaYomit(ByVal JD As Double, ByVal TimeZone As Single, ByVal Details As String, Optional ByVal bShort As Boolean = True) As String
        If Not Password_Is_True Then Return ""

        ' The strings are computed before the threshold check, so an early date still runs the
        ' table lookup.
        Dim STR As MishnaYomitData = MishnaYomitStrings(JD, TimeZone)
        If JD < 2423673.4169 Then Return "לא נהג"
        Dim Tmp As String = ""
        Select Case Details
            Case "פרק"
                If STR.Pereq1 = STR.Pereq2 Then Return STR.Pereq1 Else Return STR.Pereq1 & "-" & STR.Pereq2
            Case "משנה"
                Return STR.Mishna1 & "-" & STR.Mishna2
            Case Else
                If STR.Name1 = STR.Name2 Then
                    If STR.Pereq1 = STR.Pereq2 Then
                        Tmp = STR.Name1 & " " & STR.Pereq1 & ", " & STR.Mishna1 & "-" & STR.Mishna2
                    Else
                        Tmp = STR.Name1 & " " & STR.Pereq1 & "," & STR.Mishna1 & " - " & STR.Pereq2 & "," & STR.Mishna2
                    End If
                Else
                    Tmp = STR.Name1 & " " & STR.Pereq1 & "," & STR.Mishna1 & " - " & STR.Name2 & " " & STR.Pereq2 & "," & STR.Mishna2
                End If

        End Select

        ' Shortening applies only to the full form, because the other cases have already returned.
        ' Plain quotes and apostrophes are stripped first, so the ones the abbreviations then
        ' insert survive. The last two lines remove only the Hebrew gershayim and geresh
        ' characters.
        If bShort Then
            Tmp = Replace(Tmp, "'", "")
            Tmp = Replace(Tmp, """", "")
            Tmp = Replace(Tmp, "טבול יום", "טבו""י")
            Tmp = Replace(Tmp, "מקוואות", "מקווא'")
            Tmp = Replace(Tmp, "מכשירין", "מכשיר'")
            Tmp = Replace(Tmp, "סנהדרין", "סנה'")

            Tmp = Replace(Tmp, "בבא בתרא", "ב""ב")
            Tmp = Replace(Tmp, "בבא מציעא", "ב""מ")
            Tmp = Replace(Tmp, "בבא קמא", "ב""ק")
            Tmp = Tmp.Replace("״", "")
            Tmp = Tmp.Replace("׳", "")

        End If
        Return Tmp


    End Function

    ''' <summary>
    ''' Wraps PirkeAvotHeb for a display language. For English, the Hebrew title is replaced by
    ''' PirkeEngStr, and whatever Gim returns for 1 to 6 is replaced by plain digits. Every other
    ''' language gets the Hebrew text unchanged.
    ''' </summary>
    Public Function PirkeAvotLang(ByVal JD As Double, ByVal TimeZone As Single, ByVal Ashkenzi As Boolean, ByVal Lang As Byte, _
                                  Optional ByVal PirkeEngStr As String = "Pirke Avoth", Optional ByVal From8PesachOnShabbat As Boolean = False) As String
        Dim Str As String = PirkeAvotHeb(JD, TimeZone, Ashkenzi, From8PesachOnShabbat)
        Select Case Lang
            Case cLanguage.English
                Str = Str.Replace("פרקי אבות", PirkeEngStr)

                For i As Int32 = 1 To 6
                    Str = Str.Replace(Gim(i, True), i.ToString)
                Next

                Return Str

            Case Else
                Return Str

        End Select
    End Function


    ''' <summary>
    ''' Returns the Pirkei Avot chapter read in the week of JD, or an empty string outside the
    ''' reading weeks. Weeks are counted from the week of an anchor day in month 7, or month 8 in a
    ''' leap year, of the season's year. The plain mode reads one chapter per week for six weeks,
    ''' while the Ashkenzi mode repeats the six chapters and ends with double chapters.
    ''' </summary>
    Public Function PirkeAvotHeb(ByVal JD As Double, ByVal TimeZone As Single, Optional ByVal Ashkenzi As Boolean = False, Optional ByVal From8PesachOnShabbat As Boolean = False) As String

        If Not Password_Is_True Then Return ""

        Dim WeekCount As Int32

        Dim Hyear, Hmonth, Hday As Int16
        Dim CurTime As Single
        Dim HalacaDate As Double

        NJDTHD(JD, TimeZone, 0S, Hyear, Hmonth, Hday, CurTime)
        ' A date in month 1 belongs to the season anchored in the previous Hebrew year.
        If Hmonth = 1 Then Hyear -= 1

        Dim Omer_Hday As Int16 = 21
        ' The anchor is day 21 when From8PesachOnShabbat is set and day 22 otherwise.
        If From8PesachOnShabbat Then
            Omer_Hday = 21
        Else
            Omer_Hday = 22
        End If

        Select Case IsLeap(Hyear)
            Case False : HDTNJD(HalacaDate, TimeZone, 0S, Hyear, 7S, Omer_Hday, 0.0F)
            Case True : HDTNJD(HalacaDate, TimeZone, 0S, Hyear, 8S, Omer_Hday, 0.0F)
        End Select

        Dim tsionDow As Int16 = JdToDay(HalacaDate, TimeZone)
        Dim Tsion As Double

        ' Tsion becomes the first day of the anchor's week, HalacaDate - tsionDow + 1, for
        ' weekdays 1-6. An anchor on day 7 starts the count on the following day.
        Select Case tsionDow

            Case 1 To 6 : Tsion = HalacaDate - tsionDow + 1
            Case 7 : Tsion = HalacaDate + 1

        End Select

        ' Week 1 is the seven days starting at Tsion, so a date 10 days after Tsion gives
        ' Int(10/7) + 1 = 2. Dates before Tsion give 0 or less and so get an empty result.
        WeekCount = Int((JD - Tsion) / 7) + 1


        Dim Simanim As String

        If Not Ashkenzi Then

            If WeekCount > 0 And WeekCount <= 6 Then
                Return "פרקי אבות " & Gim(WeekCount, True)
            Else : Return ""

            End If

        Else
            ' Only the third character of the year's siman string is examined. "א" and "ז" select
            ' the extended schedule below, and any other value falls through to the plain
            ' repeating cycle.
            Simanim = YearSimanString(Hyear)

            Dim Num As Int16 = 0
            Select Case Simanim(2)
                Case "א"c, "ז"c

                    ' Weeks 1 to 14 cycle through the chapters. Week 15 has a reading only when
                    ' From8PesachOnShabbat is set and the character is "ז"; week 16 is empty in
                    ' exactly that case and otherwise reads week 15's chapter. Weeks 17 to 19 lag
                    ' by one week, and weeks 20 to 22 read two chapters each.
                    Select Case WeekCount

                        Case 1 To 14 : Return NormalPirqeAvot(WeekCount)

                        Case 15
                            If Not From8PesachOnShabbat Or Simanim(2) = "א"c Then Return ""
                            Return NormalPirqeAvot(WeekCount)

                        Case 16
                            If From8PesachOnShabbat And Simanim(2) = "ז"c Then Return ""
                            Return NormalPirqeAvot(WeekCount - 1)
                        Case 16 To 19 : Return NormalPirqeAvot(WeekCount - 1)

                        Case 20 : Return "פרקי אבות א-ב"
                        Case 21 : Return "פרקי אבות ג-ד"
                        Case 22 : Return "פרקי אבות ה-ו"
                        Case Else : Return ""

                    End Select
            End Select



            Select Case WeekCount

                Case 1 To 20
                    ' Takes the week number Mod 6, with 0 mapped to 6: week 8 gives 2 and week 12
                    ' gives 6. Weeks 19 and 20 therefore restart at 1 and 2 before the double
                    ' chapters.
                    Num = WeekCount Mod 6
                    If Num = 0 Then Num = 6
                    Return "פרקי אבות " & Gim(Num, True)
                Case 21 : Return "פרקי אבות ג-ד"

                Case 22 : Return "פרקי אבות ה-ו"

                Case Else : Return ""
            End Select

        End If


    End Function

    ''' <summary>
    ''' Same week-to-chapter mapping as the plain branch; WeekCount is an Object, so the Mod is
    ''' evaluated at run time.
    ''' </summary>
    Private Function NormalPirqeAvot(ByVal WeekCount As Object) As String
        Dim Num As Integer = WeekCount Mod 6
        If Num = 0 Then Num = 6
        Return "פרקי אבות " & Gim(Num, True)
    End Function

#End Region


#Region "Weekly Mishna Yomit"

    ''' <summary>
    ''' Returns the Mishna range for the week containing JD: the start of the first day's reading
    ''' joined to the end of the last day's. With שתי_שורות set, the end goes on a second line;
    ''' otherwise both ends share one line and the ending tractate name is dropped when it equals
    ''' the starting one. Details "מסכת" returns only the tractate name or names. The result is
    ''' always shortened, as in the short form of DailyMishnaYomit.
    ''' </summary>
    Public Function WeeklyMishnaYomit(ByVal JD As Double, ByVal שתי_שורות As Boolean, ByVal TimeZone As Single, ByVal Details As String) As String


        If Not Password_Is_True Then Return ""

        If JD < 2423673.4169 Then Return "לא נהג"
        ' Subtracting the weekday gives the day before the week's first day, so JDS + 1 and JDS +
        ' 7 are the week's first and last days.
        Dim JDS As Double = JD - JdToDay(JD, TimeZone)
        Dim Str1 As MishnaYomitData = MishnaYomitStrings(JDS + 1, TimeZone)
        Dim Str2 As MishnaYomitData = MishnaYomitStrings(JDS + 7, TimeZone)
        If שתי_שורות Then
            ' The trailing space separates the name from the chapter, because the join below adds
            ' none.
            Str2.Name2 &= " "
        Else
            If Str1.Name1 = Str2.Name2 Then Str2.Name2 = "" Else Str2.Name2 &= " "
        End If
        Dim Tmp As String

        Select Case Details
            Case "מסכת" : Tmp = Str1.Name1
                If Not Str1.Name1 = Str2.Name1 Then Tmp &= "-" & Str2.Name2
            Case Else
                Tmp = Str1.Name1 & " " & Str1.Pereq1 & "," & Str1.Mishna1
                If Not שתי_שורות Then Tmp &= " - " & Str2.Name2 & Str2.Pereq2 & "," & Str2.Mishna2 Else Tmp &= vbCrLf & Str2.Name2 & Str2.Pereq2 & "," & Str2.Mishna2
        End Select


        ' Same shortening order as in DailyMishnaYomit: plain quotes and apostrophes first, then
        ' the abbreviations that insert their own, then the Hebrew punctuation.
        Tmp = Replace(Tmp, "'", "")
        Tmp = Replace(Tmp, """", "")
        Tmp = Replace(Tmp, "טבול יום", "טבו""י")
        Tmp = Replace(Tmp, "מקוואות", "מקווא'")
        Tmp = Replace(Tmp, "מכשירין", "מכשיר'")
        Tmp = Replace(Tmp, "סנהדרין", "סנה'")
        Tmp = Replace(Tmp, "בבא בתרא", "ב""ב")
        Tmp = Replace(Tmp, "בבא מציעא", "ב""מ")
        Tmp = Replace(Tmp, "בבא קמא", "ב""ק")
        Tmp = Tmp.Replace("״", "")
        Tmp = Tmp.Replace("׳", "")
        Return Tmp

    End Function

    ''' <summary>
    ''' One chapter row of the Mishna table. SumMishnayot is the number of mishnayot in all earlier
    ''' rows, so mishna n of this chapter is number SumMishnayot + n in the whole sequence.
    ''' </summary>
    Public Structure MishnaData
        Dim Name As String
        Dim Pereq As String
        Dim NumMishnayot As Int32
        Dim SumMishnayot As Int32
    End Structure

    ''' <summary>
    ''' The two ends of a reading: fields ending in 1 describe where it starts and fields ending in
    ''' 2 where it ends. The mishna numbers are kept as the text Gim returns.
    ''' </summary>
    Public Structure MishnaYomitData
        Dim Name1 As String
        Dim Name2 As String
        Dim Pereq1 As String
        Dim Pereq2 As String
        Dim Mishna1 As String
        Dim Mishna2 As String
    End Structure

    ''' <summary>
    ''' Finds the two mishnayot read on JD. On the first call, the chapter table is loaded from a
    ''' tab-separated resource and running totals are built. Each day covers two consecutive
    ''' mishnayot, so the day offset from a fixed start, taken modulo half the total, gives the
    ''' position of the day's second mishna, which is then located in the table by its running
    ''' total.
    ''' </summary>
    Public Function MishnaYomitStrings(ByVal JD As Double, ByVal TimeZone As Single) As MishnaYomitData

        If Not Password_Is_True Then Return New MishnaYomitData With {.Mishna1 = "", .Mishna2 = ""}

        Static MishnayotArr(600) As MishnaData
        Static StartMishnayot As Int16
        Static CMishnayot(80) As Int16
        Static CCMishnayot As Int16
        Static NumMishnayot As Int16
        Dim Result As MishnaYomitData
        Dim LineString As String
        Dim Cols() As String
        Dim k As Int16
        Dim CurJD, myJD As Double
        Dim MJD, j As Int32
        Dim MyHebDate As Hebrew_Date
        Dim tmp As Int16
        Dim List() As String
        Dim i As Int16
        Dim y, m, d As Int16
        Dim CurTime As Single

        ' The table is filled on the first call only; later calls find the first row already
        ' named.
        If MishnayotArr(0).Name = "" Then
            CCMishnayot = 0 : StartMishnayot = 0

            ' Rows hold a name, a chapter and a mishna count separated by tabs, and reading stops
            ' at a line "<END>".
            List = Split(My.Resources.res_Fixed_Texts_Dll.Mishnayot_Num, vbCrLf)
            For i = 0 To List.Length - 1
                If List(i).Trim = "<END>" Then Exit For
                LineString = List(i)

                Cols = Split(LineString, Chr(9))
                ' An empty name cell continues the tractate of the row above. A filled one starts
                ' a new tractate, whose starting running total is recorded in CMishnayot, counted
                ' from index 1.
                If Cols(0) = "" Then
                    Cols(0) = MishnayotArr(i - 1).Name
                Else
                    CCMishnayot += 1
                    CMishnayot(CCMishnayot) = StartMishnayot
                End If
                MishnayotArr(i).Name = Cols(0)
                MishnayotArr(i).Pereq = Cols(1)
                MishnayotArr(i).NumMishnayot = Val(Cols(2))
                MishnayotArr(i).SumMishnayot = StartMishnayot
                ' After the loop, StartMishnayot is the total number of mishnayot in the table.
                StartMishnayot += MishnayotArr(i).NumMishnayot
            Next i
            ' NumMishnayot counts the loaded rows: the index of the "<END>" line, or all lines
            ' when there is none.
            NumMishnayot = i
        End If

        ' Converting to local date parts and back with zero time gives the day number at the start
        ' of the day, so the time of day does not matter.
        NJDTLD(JD, TimeZone, 0, y, m, d, CurTime)
        LDTNJD(myJD, 0, 0, y, m, d, 0)
        MyHebDate = HebrewDate(5765, 1, 21, 0)
        CurJD = HebDateToJd(MyHebDate, 0)

        MJD = myJD - CurJD
        ' Half the total is the cycle length in days, and j runs from 1 to that length. A result
        ' of 0 or below is moved up by one cycle, so the start day itself reads the last pair.
        j = MJD Mod (StartMishnayot / 2)
        If j <= 0 Then j = j + StartMishnayot / 2
        ' Finds the first row k whose following row's running total reaches 2j, which is the
        ' chapter holding mishna 2j. If no row qualifies, k is held at the last row.
        For k = 0 To NumMishnayot - 1
            If j * 2 <= MishnayotArr(k + 1).SumMishnayot Then Exit For
        Next
        If k = NumMishnayot Then k = NumMishnayot - 1
        ' tmp is the number of the first mishna inside chapter k. With 11 mishnayot before chapter
        ' k and j = 6, 2j = 12 gives tmp = 0, so the reading starts at the last mishna of chapter
        ' k - 1 and ends at mishna 1 of chapter k. With 10 before, tmp = 1, giving mishnayot 1 and
        ' 2 of chapter k.
        tmp = j * 2 - MishnayotArr(k).SumMishnayot
        tmp = tmp - 1

        If tmp = 0 Then
            Result.Name1 = MishnayotArr(k - 1).Name.Trim.Replace("""", "״")
            Result.Pereq1 = MishnayotArr(k - 1).Pereq.Trim
            Result.Mishna1 = Gim(MishnayotArr(k - 1).NumMishnayot, False)
        Else
            Result.Name1 = MishnayotArr(k).Name.Trim.Replace("""", "״")
            Result.Pereq1 = MishnayotArr(k).Pereq.Trim
            Result.Mishna1 = Gim(tmp, False)
        End If
        Result.Name2 = MishnayotArr(k).Name.Trim.Replace("""", "״")
        Result.Pereq2 = MishnayotArr(k).Pereq.Trim
        Result.Mishna2 = Gim(tmp + 1, False)

        Return Result

    End Function

#End Region

    ''' <summary>
    ''' Returns a line of the maquve resource for the week containing jd. It walks forward a week at
    ''' a time from a fixed start and advances a 15-step cycle only for weeks whose checked day Chag
    ''' does not report as a festival or intermediate day. If the step that passes jd is not
    ''' counted, "- - -" is returned.
    ''' </summary>
    Public Function TehilimOnShabbath_Maquve(ByVal jd As Double, ByVal tp As PlaceProperties) As String
        Const GivenNow As Boolean = True
        Dim TehilimList() As String = Split(My.Resources.res_Fixed_Texts_Dll.maquve, vbCrLf)
        Dim tshuvaJD As Double = 2457803.5
        Dim y As Int16, m As Int16, d As Int16
        Dim TT As Single
        Dim TehilimArrIdx As Int32
        Dim TempJD As Double

        ' jd is replaced by the day number at the start of its local day, with time zone and
        ' summer offset applied, before any comparison.
        NJDTLD(jd, tp.nTimeZone, tp.nSummer, y, m, d, TT)
        LDTNJD(jd, 0.0, 0.0, y, m, d, 0.0)
        TempJD = tshuvaJD
        ' Dates before the start return "לא חושב".
        If jd < tshuvaJD Then Return "לא חושב"

        Dim ShabbatTehilim As Boolean
        TehilimArrIdx = -1

        Do
            TempJD += 7
            ' Each step lands seven days on, and the day before it is checked. Only days Chag does
            ' not mark "חג" or "חוה^מ" advance the index, which wraps from 14 back to 0.
            Dim DayType As String = Chag(TempJD - 1, 2, False)
            If DayType <> "חג" And DayType <> "חוה^מ" Then
                ShabbatTehilim = True

                TehilimArrIdx += 1
                If TehilimArrIdx = 15 Then TehilimArrIdx = 0
            Else : ShabbatTehilim = False
            End If


        Loop While Not jd < TempJD

        If ShabbatTehilim = GivenNow Then


            Return TehilimList(TehilimArrIdx)
        End If
        Return "- - -"

    End Function

    ''' <summary>
    ''' Returns the psalms for the Hebrew day of the month from a 30-part monthly division, filled
    ''' into a Static array once. Days 1-28 read their own part. Day 29 reads part 29 in a 30-day
    ''' month but parts 29 and 30 together in a 29-day month, so the book ends on the month's last
    ''' day either way. Day 30 reads the last part, and any other day returns an empty string.
    ''' </summary>
    Public Function Tehilim(ByVal myHebDate As Hebrew_Date) As String

        Dim TehilimDay As String
        If Not Password_Is_True Then Return ""
        Static TehilimArr(29) As String
        Static FirstLoop As Boolean = False
        If FirstLoop = False Then
            FirstLoop = True

            TehilimArr(0) = "א-ט"
            TehilimArr(1) = "י-יז"
            TehilimArr(2) = "יח-כב"
            TehilimArr(3) = "כג-כח"
            TehilimArr(4) = "כט-לד"
            TehilimArr(5) = "לה-לח"
            TehilimArr(6) = "לט-מג"
            TehilimArr(7) = "מד-מח"
            TehilimArr(8) = "מט-נד"
            TehilimArr(9) = "נה-נט"
            TehilimArr(10) = "ס-סה"
            TehilimArr(11) = "סו-סח"
            TehilimArr(12) = "סט-עא"
            TehilimArr(13) = "עב-עו"
            TehilimArr(14) = "עז-עח"
            TehilimArr(15) = "עט-פב"
            TehilimArr(16) = "פג-פז"
            TehilimArr(17) = "פח-פט"
            TehilimArr(18) = "צ-צו"
            TehilimArr(19) = "צז-קג"
            TehilimArr(20) = "קד-קה"
            TehilimArr(21) = "קו-קז"
            TehilimArr(22) = "קח-קיב"
            TehilimArr(23) = "קיג-קיח"
            TehilimArr(24) = "קיט, אשרי...מצותך מאוד"
            TehilimArr(25) = "קיט, מה ... לא שכחתי"
            TehilimArr(26) = "קכ-קלד"
            TehilimArr(27) = "קלה-קלט"
            TehilimArr(28) = "קמ-קמד"
            TehilimArr(29) = "קמה-קנ"
        End If


        Select Case myHebDate.Day
            Case Is < 29
                TehilimDay = TehilimArr(myHebDate.Day - 1)
            Case 29
                If HebMonthDaysCount(myHebDate.Year, myHebDate.Month) = 30 Then
                    TehilimDay = "קמ-קמד"
                Else
                    TehilimDay = "קמ-קנ"
                End If
            Case 30
                TehilimDay = "קמה-קנ"
            Case Else
                TehilimDay = ""
        End Select

        Return TehilimDay
    End Function

    ''' <summary>
    ''' Returns five psalms a day for month 12 and for days 3 to 8 of month 1, with day 7 of the
    ''' week getting an empty result. Month 12 counts forward from psalm 1, while month 1 counts
    ''' backward from psalm 146, so its day 8 always reads 146-150.
    ''' </summary>
    Public Function Tehilim_Elul(ByVal myHebDate As Hebrew_Date, ByVal TimeZone As Single, ByVal lang As Byte) As String
        If Not Password_Is_True Then Return ""
        Dim FirsHebdate As Hebrew_Date = myHebDate
        Dim mon As Int16 = myHebDate.Month
        ' In a leap year, months above 6 shift down by one, so the same two months are meant in
        ' both kinds of year.
        If IsLeap(myHebDate.Year) And mon > 6 Then mon -= 1

        Dim FirstTehilim As Int16 = 1
        Select Case mon
            Case 12
                If HebDateToDay(myHebDate, TimeZone) = 7 Then Return ""
                ' FirstTehilim is 1 plus 5 for each earlier day of the month that is not day 7 of
                ' the week. If the date is day 4 and none of days 1-3 was day 7, it is 16, giving
                ' 16-20.
                For i As Int16 = 1 To 29
                    FirsHebdate.Day = i
                    If i = myHebDate.Day Then Exit For
                    If Not HebDateToDay(FirsHebdate, TimeZone) = 7 Then FirstTehilim += 5
                Next i
            Case 1
                Select Case myHebDate.Day
                    Case 1 To 2, 9, 10, 11 To 30 : Return ""
                End Select
                If HebDateToDay(myHebDate, TimeZone) = 7 Then Return ""
                FirstTehilim = 146
                ' Counts down from day 8, and each later day that is not day 7 of the week
                ' subtracts five. Day 8 gives 146-150, and day 7, when day 8 is a weekday other
                ' than 7, gives 141-145.
                For i As Int16 = 8 To 2 Step -1
                    FirsHebdate.Day = i
                    If i = myHebDate.Day Then Exit For
                    If Not HebDateToDay(FirsHebdate, TimeZone) = 7 Then FirstTehilim -= 5
                    If i = myHebDate.Day Then Exit For
                Next i
            Case Else : Return ""
        End Select
        ' Hebrew output passes the numbers through Gim; any other language uses plain digits under
        ' the English name.
        Select Case lang
            Case cLanguage.Hebrew : Return "תהילים " & Gim(FirstTehilim, False) & "-" & Gim(FirstTehilim + 4, False)
            Case Else : Return "Psalms" & " " & FirstTehilim.ToString & "-" & (FirstTehilim + 4).ToString
        End Select

    End Function

    ''' <summary>
    ''' Same division and day-29 rule as Tehilim, with chapters written in digits; it keeps its own
    ''' cached table.
    ''' </summary>
    Public Function TehilimEnglish(ByVal myHebDate As Hebrew_Date) As String
        Dim TehilimDay As String
        If Password_Is_True = False Then Return ""
        Static TehilimArr(29) As String
        Static FirstLoop As Boolean = False
        If FirstLoop = False Then
            FirstLoop = True
            TehilimArr(0) = "1-9"
            TehilimArr(1) = "10-17"
            TehilimArr(2) = "18-22"
            TehilimArr(3) = "23-28"
            TehilimArr(4) = "29-34"
            TehilimArr(5) = "35-38"
            TehilimArr(6) = "39-43"
            TehilimArr(7) = "44-48"
            TehilimArr(8) = "49-54"
            TehilimArr(9) = "55-59"
            TehilimArr(10) = "60-65"
            TehilimArr(11) = "66-68"
            TehilimArr(12) = "69-71"
            TehilimArr(13) = "72-76"
            TehilimArr(14) = "77-78"
            TehilimArr(15) = "79-82"
            TehilimArr(16) = "83-87"
            TehilimArr(17) = "88-89"
            TehilimArr(18) = "90-96"
            TehilimArr(19) = "97-103"
            TehilimArr(20) = "104-105"
            TehilimArr(21) = "106-107"
            TehilimArr(22) = "108-112"
            TehilimArr(23) = "113-118"
            TehilimArr(24) = "119 (1-96)"
            TehilimArr(25) = "119 (97-176)"
            TehilimArr(26) = "120-134"
            TehilimArr(27) = "135-139"
            TehilimArr(28) = "140-144"
            TehilimArr(29) = "145-150"
        End If


        Select Case myHebDate.Day
            Case Is < 29
                TehilimDay = TehilimArr(myHebDate.Day - 1)
            Case 29
                If HebMonthDaysCount(myHebDate.Year, myHebDate.Month) = 30 Then
                    TehilimDay = "140-144"
                Else
                    TehilimDay = "140-150"
                End If
            Case 30
                TehilimDay = "145-150"
            Case Else
                TehilimDay = ""
        End Select

        Return TehilimDay
    End Function

#Region "Chumash and Daf Yomi"

    ''' <summary>
    ''' Returns a fixed text naming the day's Chumash portion by weekday. Day 1 gets its own phrase,
    ''' days 2-6 the Hebrew weekday name, and day 7 the word for seventh.
    ''' </summary>
    Public Function Chumash(ByVal MyDate As Date, ByVal TP As PlaceProperties, ByVal Lang As Byte) As String
        Dim w As String = ""
        Dim myJD As Double = DateToJD(MyDate, TP.nTimeZone + TP.nSummer)
        Dim CurTime As Single

        If Not Password_Is_True Then Return ""
        Dim MyWeekDay As Int16 = JdToDay(myJD, TP.nSummer + TP.nTimeZone)

        Dim Hy, Hm, Hd As Int16

        Dim tempJD As Double = myJD + 7 - MyWeekDay 'next sabath 

        NJDTHD(tempJD, TP.nTimeZone, TP.nSummer, Hy, Hm, Hd, CurTime)

        If Chag(Hy, Hm, Hm, IsChool(TP)) = "Hag" Then
            myJD += 7
        End If
        Select Case MyWeekDay
            Case 2 To 6 : w = WeekDayNameLang(MyWeekDay, cLanguage.Hebrew)
            Case 1 : w = "פרשה ראשונה"
            Case 7 : w = "שביעי"
        End Select

        Dim ShabbatHebDate As Hebrew_Date
        With ShabbatHebDate
            .Day = Hd
            .Hours = 0.0
            .Month = Hm
            .Year = Hy

        End With
        Dim ou As String = Parasha(ShabbatHebDate, IsChool(TP), False)
        Dim ch As Int16 = InStr(ou, "שבת")
        If ch > 0 And ch > 2 Then ou = Left(ou, ch - 2)

        ' Replace binds before &, so only the suffix literal has its ^ turned into a double quote.
        Return "חומש, " & w & " עם פרש^י".Replace("^", """")

    End Function

    ''' <summary>
    ''' Returns the Daf Yomi range for the week containing JD by calling DafYomi for the week's
    ''' first and last days. Details "מסכת בלבד" gives only the tractate name, or both names joined
    ''' when they differ. Any other value adds the page numbers through Gim, naming the tractate
    ''' once when both ends share it.
    ''' </summary>
    Public Function WeeklyDafYomi(ByVal JD As Double, ByVal TP As PlaceProperties, Optional ByVal Details As String = "") As String
        Dim TStr As String

        If Not Password_Is_True Then Return ""
        Dim MyWeekDay As Int32 = JdToDay(JD, TP.nTimeZone + TP.nSummer)

        ' JD + 1 - weekday and JD + 7 - weekday are the first and last days of that week. Longly
        ' is passed as True, so abbreviated names come back in full.
        Dim StrD1 As StringAndNumber = DafYomi(JD + 1 - MyWeekDay, TP, True, cLanguage.Hebrew)
        Dim StrD7 As StringAndNumber = DafYomi(JD + 7 - MyWeekDay, TP, True, cLanguage.Hebrew)

        Select Case Details

            Case "מסכת בלבד"
                If StrD1.Str = StrD7.Str Then TStr = StrD1.Str Else TStr = StrD1.Str & " - " & StrD7.Str
            Case Else
                If StrD1.Str = StrD7.Str Then
                    TStr = StrD1.Str & " " & Gim(StrD1.Num, True) & " - " & Gim(StrD7.Num, True)
                Else
                    TStr = StrD1.Str & " " & Gim(StrD1.Num, True) & " - " & StrD7.Str & " " & Gim(StrD7.Num, True)
                End If
        End Select
        Return TStr

    End Function


    ''' <summary>
    ''' Maps a tractate name to its English name through the Shas_Names resource, loaded once into a
    ''' DataTable. The DataView is sorted on the "Object Name" column so that Find can search it,
    ''' and a name not in the table is returned unchanged.
    ''' </summary>
    Friend Function TargumMasechet(ByVal Masechet_Name As String) As String
        Static ShasTable As DataTable
        Static ShasView As DataView
        Dim RowIndex As Int16

        If ShasTable Is Nothing Then

            ShasTable = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.Shas_Names)
            ShasView = ShasTable.DefaultView
            ShasView.Sort = "Object Name"

        End If
        RowIndex = ShasView.Find(Masechet_Name)
        If Not RowIndex = -1 Then
            Return ShasView.Item(RowIndex).Item("English")
        Else : Return Masechet_Name
        End If


    End Function

    ''' <summary>
    ''' Returns the tractate and page for JD in the Daf Yomi cycle. Each tractate contributes its
    ''' page count minus one days, because its first day reads page 2. The day's offset from the
    ''' cycle start is reduced modulo the total and walked through the tractates in order. Index 0
    ''' of the table holds the title and the tractate count, which serves as the loop bound.
    ''' </summary>
    Public Function DafYomi(ByVal JD As Double, ByVal Tp As PlaceProperties, ByVal Longly As Boolean, Optional ByVal TextLanguage As Byte = 1) As StringAndNumber

        Static FirstLoop As Boolean
        Static CountDaf As Int32
        Dim MasechetCountInSimman As Int32
        Dim StartJd1923, Difference, Num, DayJD As Double
        Dim MasechetString As String
        Dim DaysBefore, i As Int32
        Dim y, m, d As Int16
        Dim CurTime As Single


        If Not Password_Is_True Then Return New StringAndNumber With {.Num = 0, .Str = ""}

        Static Masechtot() As Book = New Book(37) {}

        ' Dates before a fixed threshold return "לא נהג" with page 0.
        If JD < 2423673.4169 Then Return New StringAndNumber With {.Str = "לא נהג"}

        ' Moves the date to the start of its local day, with time zone and summer offset applied.
        NJDTLD(JD, Tp.nTimeZone, Tp.nSummer, y, m, d, CurTime)
        LDTNJD(DayJD, 0.0, 0.0, y, m, d, 0.0)

        If Not FirstLoop Then
            FirstLoop = True

            For i = 1 To 37
                Masechtot(i).PageNum1 = False
            Next

            Masechtot(0).Name = "תלמוד בבלי"
            Masechtot(0).NumberPages = 37
            Masechtot(1).Name = "ברכות"
            Masechtot(1).NumberPages = 64
            Masechtot(2).Name = "שבת"
            Masechtot(2).NumberPages = 157
            Masechtot(3).Name = "עירובין"
            Masechtot(3).NumberPages = 105
            Masechtot(4).Name = "פסחים"
            Masechtot(4).NumberPages = 121
            Masechtot(5).Name = "שקלים"
            Masechtot(5).NumberPages = 22
            Masechtot(6).Name = "יומא"
            Masechtot(6).NumberPages = 88
            Masechtot(7).Name = "סוכה"
            Masechtot(7).NumberPages = 56
            Masechtot(8).Name = "ביצה"
            Masechtot(8).NumberPages = 40
            Masechtot(9).Name = "ראש השנה"
            Masechtot(9).NumberPages = 35
            Masechtot(10).Name = "תענית"
            Masechtot(10).NumberPages = 31
            Masechtot(11).Name = "מגילה"
            Masechtot(11).NumberPages = 32
            Masechtot(12).Name = "מועד קטן"
            Masechtot(12).NumberPages = 29
            Masechtot(13).Name = "חגיגה"
            Masechtot(13).NumberPages = 27
            Masechtot(14).Name = "יבמות"
            Masechtot(14).NumberPages = 122
            Masechtot(15).Name = "כתובות"
            Masechtot(15).NumberPages = 112
            Masechtot(16).Name = "נדרים"
            Masechtot(16).NumberPages = 91
            Masechtot(17).Name = "נזיר"
            Masechtot(17).NumberPages = 66
            Masechtot(18).Name = "סוטה"
            Masechtot(18).NumberPages = 49
            Masechtot(19).Name = "גיטין"
            Masechtot(19).NumberPages = 90
            Masechtot(20).Name = "קידושין"
            Masechtot(20).NumberPages = 82
            Masechtot(21).Name = "ב״ק"
            Masechtot(21).NumberPages = 119
            Masechtot(22).Name = "ב״מ"
            Masechtot(22).NumberPages = 119
            Masechtot(23).Name = "ב״ב"
            Masechtot(23).NumberPages = 176
            Masechtot(24).Name = "סנה'"
            Masechtot(24).NumberPages = 113
            Masechtot(25).Name = "מכות"
            Masechtot(25).NumberPages = 24
            Masechtot(26).Name = "שבועות"
            Masechtot(26).NumberPages = 49
            Masechtot(27).Name = "ע״ז"
            Masechtot(27).NumberPages = 76
            Masechtot(28).Name = "הוריות"
            Masechtot(28).NumberPages = 14
            Masechtot(29).Name = "זבחים"
            Masechtot(29).NumberPages = 120
            Masechtot(30).Name = "מנחות"
            Masechtot(30).NumberPages = 110
            Masechtot(31).Name = "חולין"
            Masechtot(31).NumberPages = 142
            Masechtot(32).Name = "בכורות"
            Masechtot(32).NumberPages = 61
            Masechtot(33).Name = "ערכין"
            Masechtot(33).NumberPages = 34
            Masechtot(34).Name = "תמורה"
            Masechtot(34).NumberPages = 34
            Masechtot(35).Name = "כריתות"
            Masechtot(35).NumberPages = 28
            Masechtot(36).Name = "מעילה"
            Masechtot(36).NumberPages = 37
            Masechtot(37).Name = "נידה"
            Masechtot(37).NumberPages = 73

        End If

        ' The page count of index 5 depends on which side of a fixed day number JD falls, so the
        ' total is rebuilt on every call rather than cached.
        If JD > 2442587.4167 Then Masechtot(5).NumberPages = 22 Else Masechtot(5).NumberPages = 13
        CountDaf = 0

        For i = 1 To Masechtot(0).NumberPages
            CountDaf += Masechtot(i).NumberPages - 1
        Next
        ' The same threshold selects the cycle's start date, and one day is subtracted so that the
        ' start day itself gives Num = 1.
        If JD > 2442587.4167 Then
            StartJd1923 = HebDateToJd(HebrewDate(5735, 10, 15, 0), 0)
        Else
            StartJd1923 = HebDateToJd(HebrewDate(5684, 1, 1, 0), 0)
        End If
        StartJd1923 -= 1

        Difference = DayJD - StartJd1923
        ' Num runs from 1 to CountDaf, with a remainder of 0 becoming CountDaf, the cycle's last
        ' day.
        Num = Difference Mod CountDaf
        If Num <= 0 Then Num += CountDaf

        DaysBefore = 0
        i = 1
        Do
            ' Finds the first tractate whose cumulative day count reaches Num; the page is Num
            ' minus the earlier days plus one. Num = 1 gives the first tractate, page 2. With the
            ' first tractate taking 63 days, Num = 64 moves to the second, page 64 - 63 + 1 = 2.
            If DaysBefore + Masechtot(i).NumberPages - 1 >= Num Then
                MasechetCountInSimman = Num - DaysBefore + 1
                MasechetString = Masechtot(i).Name
                ' Inside this tractate, pages 23-25 are labeled "קינים", 26-33 "תמיד" and 34
                ' onward "מידות"; earlier pages keep the table name.
                If MasechetString = "מעילה" Then
                    Select Case MasechetCountInSimman
                        Case Is < 23
                        Case Is >= 23
                            If MasechetCountInSimman < 26 Then MasechetString = "קינים"
                            If MasechetCountInSimman < 34 And MasechetCountInSimman >= 26 Then MasechetString = "תמיד"
                            If Not MasechetCountInSimman < 34 Then MasechetString = "מידות"
                    End Select
                End If
                Exit Do
            End If
            DaysBefore += Masechtot(i).NumberPages - 1
            i += 1
        Loop


        ' Long or English output expands the five abbreviated names; English output then passes
        ' the expanded name to TargumMasechet.
        If Longly Or TextLanguage = cLanguage.English Then
            MasechetString = MasechetString.Replace("ב״מ", "בבא מציעא")
            MasechetString = MasechetString.Replace("ב״ק", "בבא קמא")
            MasechetString = MasechetString.Replace("ב״ב", "בבא בתרא")
            MasechetString = MasechetString.Replace("סנה'", "סנהדרין")
            MasechetString = MasechetString.Replace("ע״ז", "עבודה זרה")
        End If

        If TextLanguage = cLanguage.English Then MasechetString = TargumMasechet(MasechetString)
        Return New StringAndNumber With {.Str = MasechetString, .Num = CShort(MasechetCountInSimman)}


    End Function

#End Region

#End Region

#Region "DafYomiJerusalme"
    ''' <summary>
    ''' Returns the tractate and page of the Jerusalem Talmud daily cycle for JD, with Bool set on a
    ''' tractate's last page. Pages count from 1, so each tractate contributes its full page count.
    ''' Two days in each Hebrew year are not counted, and on those days "-" is returned.
    ''' </summary>
    Public Function DafYomiJerusalme(ByVal JD As Double, ByVal Tp As PlaceProperties, Optional ByVal TextLanguage As Byte = 1) As StringAndNumberAndBoolean

        Static FirstLoop As Boolean
        Static CountDaf As Int32
        Dim MasechetCountInSimman As Int16
        Dim StartJdJer, tJD As Double
        Dim MasechetString As String
        Dim Hy, Hm, Hd As Int16
        Dim CurTime As Single
        Dim i As Int16

        If Not Password_Is_True Then Return New StringAndNumberAndBoolean With {.Num = 0, .Str = "", .Bool = False}

        MasechetString = "" 'return empty in case of empty page num
        Static Masechtot() As Book = New Book(39) {}

        NJDTHD(JD, Tp.nTimeZone, Tp.nSummer, Hy, Hm, Hd, CurTime)
        ' Subtracts the time of day, in hours, so JD falls at the start of the day.
        JD -= CurTime / 24

        If Not FirstLoop Then
            FirstLoop = True
            For i = 1 To 39
                Masechtot(i).PageNum1 = False
            Next
            Masechtot(0).Name = "תלמוד ירושלמי"
            Masechtot(0).NumberPages = 39
            Masechtot(1).Name = "ברכות"
            Masechtot(1).NumberPages = 68
            Masechtot(2).Name = "פאה"
            Masechtot(2).NumberPages = 37
            Masechtot(3).Name = "דמאי"
            Masechtot(3).NumberPages = 34
            Masechtot(4).Name = "כלאים"
            Masechtot(4).NumberPages = 44
            Masechtot(5).Name = "שביעית"
            Masechtot(5).NumberPages = 31
            Masechtot(6).Name = "תרומות"
            Masechtot(6).NumberPages = 59
            Masechtot(7).Name = "מעשרות"
            Masechtot(7).NumberPages = 26
            Masechtot(8).Name = "מעשר שני"
            Masechtot(8).NumberPages = 33
            Masechtot(9).Name = "חלה"
            Masechtot(9).NumberPages = 28
            Masechtot(10).Name = "ערלה"
            Masechtot(10).NumberPages = 20
            Masechtot(11).Name = "ביכורים"
            Masechtot(11).NumberPages = 13
            Masechtot(12).Name = "שבת"
            Masechtot(12).NumberPages = 92
            Masechtot(13).Name = "עירובין"
            Masechtot(13).NumberPages = 65
            Masechtot(14).Name = "פסחים"
            Masechtot(14).NumberPages = 71
            Masechtot(15).Name = "ביצה"
            Masechtot(15).NumberPages = 22
            Masechtot(16).Name = "ראש השנה"
            Masechtot(16).NumberPages = 22
            Masechtot(17).Name = "יומא"
            Masechtot(17).NumberPages = 42
            Masechtot(18).Name = "סוכה"
            Masechtot(18).NumberPages = 26
            Masechtot(19).Name = "תענית"
            Masechtot(19).NumberPages = 26
            Masechtot(20).Name = "שקלים"
            Masechtot(20).NumberPages = 33
            Masechtot(21).Name = "מגילה"
            Masechtot(21).NumberPages = 34
            Masechtot(22).Name = "חגיגה"
            Masechtot(22).NumberPages = 22
            Masechtot(23).Name = "מועד קטן"
            Masechtot(23).NumberPages = 19
            Masechtot(24).Name = "יבמות"
            Masechtot(24).NumberPages = 85
            Masechtot(25).Name = "כתובות"
            Masechtot(25).NumberPages = 72
            Masechtot(26).Name = "סוטה"
            Masechtot(26).NumberPages = 47
            Masechtot(27).Name = "נדרים"
            Masechtot(27).NumberPages = 40
            Masechtot(28).Name = "נזיר"
            Masechtot(28).NumberPages = 47
            Masechtot(29).Name = "גיטין"
            Masechtot(29).NumberPages = 54
            Masechtot(30).Name = "קידושין"
            Masechtot(30).NumberPages = 48
            Masechtot(31).Name = "בבא קמא"
            Masechtot(31).NumberPages = 44
            Masechtot(32).Name = "בבא מציעא"
            Masechtot(32).NumberPages = 37
            Masechtot(33).Name = "בבא בתרא"
            Masechtot(33).NumberPages = 34
            Masechtot(34).Name = "שבועות"
            Masechtot(34).NumberPages = 44
            Masechtot(35).Name = "מכות"
            Masechtot(35).NumberPages = 9
            Masechtot(36).Name = "סנהדרין"
            Masechtot(36).NumberPages = 57
            Masechtot(37).Name = "עבודה זרה"
            Masechtot(37).NumberPages = 37
            Masechtot(38).Name = "הוריות"
            Masechtot(38).NumberPages = 19
            Masechtot(39).Name = "נדה"
            Masechtot(39).NumberPages = 13
            ' Unlike in DafYomi, the total here is fixed and summed only on the first call.
            CountDaf = 0
            For i = 1 To 39
                CountDaf += Masechtot(i).NumberPages
            Next
        End If

        StartJdJer = HebDateToJd(HebrewDate(5740, 5, 15, 0), Tp.nTimeZone + Tp.nSummer)
        ' tJD is 1 on the start day; zero or less means the date precedes the cycle.
        tJD = JD - StartJdJer + 1.0

        Dim CurDafYomi As StringAndNumberAndBoolean = New StringAndNumberAndBoolean With {.Bool = False, .Str = "", .Num = 0}
        If tJD <= 0 Then
            CurDafYomi.Str = "לא נהג"
            Return CurDafYomi
        End If

        ' simims starts as the number of skipped days before the current Hebrew year: 2 × (years
        ' since the start year − 1) + 1, since each full year has two skip days.
        Dim sim2 As Int16 = Hy - 5740
        Dim simims As Int32 = ((sim2 - 1) * 2) + 1
        Dim mcount As Int16
        If Not IsLeap(Hy) Then mcount = 11 Else mcount = 12
        Dim skf As String = YearSimanString(Hy), zii As String = Right(skf, 1)
        Dim tskima As Int16
        ' The second skip day is in month 11, or 12 in a leap year, on day 10 when the year's
        ' siman string ends in "ז" and on day 9 otherwise.
        If zii = "ז" Then tskima = 10 Else tskima = 9

        Dim dSim As Int32 = (100 * mcount) + tskima
        ' Dates are packed as month × 100 + day for comparison, so month 1 day 10 is 110 and month
        ' 11 day 9 is 1109.
        Dim hSim As Int32 = (100 * Hm) + Hd

        If hSim = 110 Or hSim = dSim Then
            CurDafYomi.Str = "-" : Return CurDafYomi
        Else
            ' Days after the first skip day add one more, and days after the second add two. In
            ' the second year after the start, month 3 day 5 (305) removes 3 + 1 = 4 days.
            If hSim > 110 And hSim < dSim Then simims += 1
            If hSim > dSim Then simims += 2

        End If
        tJD -= simims
        ' num runs from 1 to CountDaf, with a remainder of 0 meaning the last page of the cycle.
        Dim dfrom As Int32, num As Int32 = tJD Mod CountDaf
        If num = 0 Then num = CountDaf

        dfrom = 0
        i = 1
        Do
            ' Walks the tractates until the cumulative page count reaches num; the page is num
            ' minus the pages before.
            If dfrom + Masechtot(i).NumberPages < num Then
                dfrom = dfrom + Masechtot(i).NumberPages
            Else
                MasechetCountInSimman = num - dfrom
                MasechetString = Masechtot(i).Name
                Exit Do
            End If
            i += 1
        Loop
        If TextLanguage = cLanguage.English Then MasechetString = TargumMasechet(MasechetString)

        CurDafYomi.Str = MasechetString : CurDafYomi.Num = MasechetCountInSimman
        If MasechetCountInSimman = Masechtot(i).NumberPages Then CurDafYomi.Bool = True
        Return CurDafYomi


    End Function

#End Region

#Region "Parsha yomit - Rambam"


    Public Function Rambam3pereq(ByVal JD As Double, ByVal TP As PlaceProperties) As String
        Static Loaded As Boolean
        Static ShortLawsList() As String
        Dim StartJd3 As Double
        Dim TPnum As Int16
        Dim Hy, Hm, Hd As Int16, TT As Single
        If Not Password_Is_True Then Return ""

        NJDTHD(JD, TP.nTimeZone, TP.nSummer, Hy, Hm, Hd, TT)
        StartJd3 = HebDateToJd(HebrewDate(5766, 11, 13, TT), TP.nSummer + TP.nTimeZone)
        TPnum = CInt(JD - StartJd3 - 1) Mod 339
        If TPnum < 0 Then TPnum += 339
        If Not Loaded Then
            Loaded = True
            ShortLawsList = Split(My.Resources.res_Fixed_Texts_Dll.Rambam_3_Pereq, vbCrLf)
        End If
        Return ShortLawsList(TPnum)

    End Function

#End Region

    ''' <summary>
    ''' Same cycle and start as Rambam3pereq, over the Rambam_613 resource, with ^ in a line shown
    ''' as a double quote. It returns a single space rather than an empty string when
    ''' Password_Is_True is false.
    ''' </summary>
    Public Function Rambam613(ByVal JD As Double, ByVal TP As PlaceProperties) As String
        Static Loaded As Boolean
        Static ShortLawsList() As String
        Dim StartJd3 As Double
        Dim TPnum As Int16
        Dim Hy, Hm, Hd As Int16, TT As Single
        If Not Password_Is_True Then Return " "

        NJDTHD(JD, TP.nTimeZone, TP.nSummer, Hy, Hm, Hd, TT)
        StartJd3 = HebDateToJd(HebrewDate(5766, 11, 13, TT), TP.nSummer + TP.nTimeZone)
        TPnum = CInt(JD - StartJd3 - 1) Mod 339
        If TPnum < 0 Then TPnum += 339
        If Not Loaded Then
            Loaded = True
            ShortLawsList = Split(My.Resources.res_Fixed_Texts_Dll.Rambam_613, vbCrLf)
        End If
        Return ShortLawsList(TPnum).Replace("^", """")


    End Function


    Public Function Rambam1pereq(ByVal JD As Double, ByVal TP As PlaceProperties) As String

        Static Loaded As Boolean
        Static ListofRambam_1_Pereq() As String
        Dim BeginningText As String
        Dim StartJd2 As Double
        Dim TPnum As Int16

        Dim Hy, Hm, Hd As Int16
        Dim CurTime As Single

        If Not Password_Is_True Then Return ""

        BeginningText = ""

        NJDTHD(JD, TP.nTimeZone, TP.nSummer, Hy, Hm, Hd, CurTime)
        StartJd2 = HebDateToJd(HebrewDate(5766, 11, 13, CurTime), TP.nSummer + TP.nTimeZone)
        TPnum = CInt(JD - StartJd2 - 1) Mod 1017
        If TPnum < 0 Then TPnum += 1017
        If Not Loaded Then
            Loaded = True
            ListofRambam_1_Pereq = Split(My.Resources.res_Fixed_Texts_Dll.Rambam_1_Pereq, vbCrLf)
            ' On load, a line containing ~ sets the running heading to the text before it and
            ' loses the ~ itself. Each following line without ~ is prefixed by that heading until
            ' the next ~ line replaces it.
            Dim p As Int16
            For p = 0 To 1016
                If ListofRambam_1_Pereq(p).Contains("~") Then
                    Dim tmpArr() As String = ListofRambam_1_Pereq(p).Split("~")
                    BeginningText = tmpArr(0)
                    ListofRambam_1_Pereq(p) = ListofRambam_1_Pereq(p).Replace("~", "")
                Else

                    ListofRambam_1_Pereq(p) = BeginningText.Trim() & " " & ListofRambam_1_Pereq(p)
                End If
            Next
        End If

        ' A trailing period is cut from the chosen line, and the shortened text is written back
        ' into the cached list.
        If ListofRambam_1_Pereq(TPnum).Chars(ListofRambam_1_Pereq(TPnum).Length - 1) = "." Then
            ListofRambam_1_Pereq(TPnum) = ListofRambam_1_Pereq(TPnum).Substring(0, ListofRambam_1_Pereq(TPnum).Length - 1)
        End If
        Return ListofRambam_1_Pereq(TPnum)

    End Function


#Region "Tanya"

    ''' <summary>
    ''' Returns the Tanya text for a Hebrew day from one of two month-by-day tables, one for common
    ''' years and one for leap years. Both are loaded once from tab-separated resources in which
    ''' each line is a day and each column a month.
    ''' </summary>
    Public Function Tanya(ByVal Hy As Int16, ByVal Hm As Int16, ByVal Hd As Int16) As String
        Const Pashut As Boolean = False
        Dim out As String = ""
        If Not Password_Is_True Then Return out
        Static FirstTanya As Boolean
        Static TanyaPshuta(12, 32) As String
        Static TanyaMaurbet(13, 32) As String
        Dim i As Int16, j As Int16
        Dim str() As String
        Dim tmpStr() As String
        If FirstTanya = False Then
            FirstTanya = True
            tmpStr = Split(My.Resources.res_Fixed_Texts_Dll.TanyaPshuta, vbCrLf)

            ' Line i becomes day i, so the first line fills day 0 and dates index with Hd
            ' directly. The common-year table takes 33 lines of 12 months, and the leap table
            ' takes 32 lines of 13.
            For i = 0 To 32
                str = Split(tmpStr(i), Chr(9))
                For j = 1 To 12
                    TanyaPshuta(j, i) = str(j - 1)

                Next
            Next
            tmpStr = Split(My.Resources.res_Fixed_Texts_Dll.TanyaMeuberet, vbCrLf)

            For i = 0 To 31
                str = Split(tmpStr(i), Chr(9))
                For j = 1 To 13
                    TanyaMaurbet(j, i) = str(j - 1)
                Next
            Next
        End If

        ' Pashut is False, so this case handles the common year.
        Select Case IsLeap(Hy)
            Case Pashut
                out = TanyaPshuta(Hm, Hd)
                ' In months 2 and 3, when they have 29 days, day 29 also shows the day-30 text so
                ' that text is not skipped.
                If (Hm = 2 Or Hm = 3) And Hd = 29 And HebMonthDaysCount(Hy, Hm) = 29 Then out = out & ", " & TanyaPshuta(Hm, 30)
            Case True
                out = TanyaMaurbet(Hm, Hd)
                If (Hm = 2 Or Hm = 3) And Hd = 29 And HebMonthDaysCount(Hy, Hm) = 29 Then out = out & ", " & TanyaMaurbet(Hm, 30)

        End Select
        Return out
    End Function

#End Region

End Module
