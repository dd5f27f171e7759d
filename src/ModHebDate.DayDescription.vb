' Builds the Hebrew text that describes a given Hebrew date, such as festivals, fasts, Rosh
' Chodesh and optional commemorative notes, and a separate three-letter code built from the
' weekday and the month. HebDayDescription is the main entry point. It first sets a Rosh Chodesh
' label from the day of the month alone, then lets a month-specific case overwrite or extend it.
' After that it passes the string through the optional layers enabled by the parsed DayNamePro
' flags. Each layer receives the text built so far and returns it, and AddComma is the shared way
' pieces are joined. Months are matched by their Hebrew name with apostrophes stripped, not by
' month number, so leap-year Adar variants and spelling variants select their own cases. Wd is the
' weekday, 1 to 7 from Sunday to Shabbat, and Chool selects the two-day festival forms.
Partial Public Module ModHebDate

    ''' <summary>
    ''' Appends fixed-date commemorations for the given month name and day to C through AddComma and
    ''' returns the result. Dates that have no entry return C unchanged.
    ''' </summary>
    Function Hilulot(ByVal Hdate As CSS.Hebrew_Date, ByVal Wd As Int16, ByVal C As String) As String
        Dim HebMname As String = HebMonthNameHeb(Hdate.Year, Hdate.Month, False)

        ' Both the ASCII apostrophe and the Hebrew geresh are stripped, so a name such as "אדר ב׳"
        ' matches the plain case label "אדר ב".
        HebMname = HebMname.Replace("'", "")
        HebMname = HebMname.Replace("׳", "")

        Select Case HebMname
            Case "תשרי" : Select Case Hdate.Day
                    Case Else
                End Select
            Case "מרחשון", "מרחשוון", "חשוון"
                Select Case Hdate.Day
                    Case 11 : C = AddComma(C, "יום פטירת רחל אמנו")
                    Case 20 : C = AddComma(C, "הילולת רבי מרדכי שרעבי זיע״א")
                End Select
            Case "כסליו", "כסלו"

            Case "טבת" : Select Case Hdate.Day
                    Case 20 : C = AddComma(C, "הילולת הרמב״ם זיע״א, הילולת ר' יעקב אבוחצירא זיע״א")
                End Select
            Case "שבט" : Select Case Hdate.Day
                    Case 4 : C = AddComma(C, "הילולת הבבא סאלי זיע״א")
                    Case 10 : C = AddComma(C, "הילולת הרש״ש זיע״א")
                End Select
            Case "אדר א"
            ' In a leap year these dates are attached only to the second Adar, because the first
            ' Adar falls into the empty case above. In a common year, "אדר" takes them.
            Case "אדר", "אדר ב" : Select Case Hdate.Day
                    Case 7 : C = AddComma(C, "הילולת משה רבינו זיע״א")
                    Case 11 : C = AddComma(C, "הילולת הרב החיד״א זיע״א")
                End Select
            Case "ניסן" : Select Case Hdate.Day
                    Case 1
                    Case 13 : C = AddComma(C, "הילולת מרן הבית יוסף זיע״א")
                End Select
            Case "אייר" : Select Case Hdate.Day
                    Case 14 : C = AddComma(C, "הילולת רבי מאיר בעל הנס זיע״א")
                    Case 18 : C = AddComma(C, "הילולת רשב״י זיע״א")
                    Case 28 : C = AddComma(C, "הילולת שמואל הנביא זיע״א")
                End Select
            Case "סיוון", "סיון"
            Case "תמוז" : Select Case Hdate.Day
                    Case 15 : C = AddComma(C, "הילולת ״אור החיים״ הקדוש זיע״א")
                    Case 21 : C = AddComma(C, "הילולת הצדיק משטפנשט זיע״א")
                End Select
            Case "אב", "מנחם אב" : Select Case Hdate.Day
                    Case 5 : C = AddComma(C, "הילולת האר״י הקדוש זיע״א")
                End Select
            Case "אלול" : Select Case Hdate.Day
                    Case 13 : C = AddComma(C, "הילולת הבן איש חי זיע״א")
                    Case 24 : C = AddComma(C, "הילולת החפץ חיים זיע״א")
                End Select
        End Select

        Return C
    End Function


    ''' <summary>
    ''' Only on Shabbat from the 23rd onward, this appends the weekday or weekdays of the coming
    ''' Rosh Chodesh. Each weekday comes from HebDateToDay on a built date and is written with
    ''' StringsFunctions.Gim. In Elul, C is returned before any date is built.
    ''' </summary>
    Function YmeRoshChodedh(ByVal Hdate As CSS.Hebrew_Date, ByVal Wd As Int16, ByVal Chool As Boolean, ByVal C As String) As String
        ' Find and display the next Rosh-Chodesh days
        Dim RoshChodeshDate As CSS.Hebrew_Date
        RoshChodeshDate.Year = Hdate.Year
        RoshChodeshDate.Hours = 12

        Dim HebMName As String = HebMonthNameHeb(Hdate.Year, Hdate.Month, False)

        Select Case HebMName
            Case "אלול" : Return C
        End Select

        ' A 29-day month has a single Rosh Chodesh day, the 1st of the next month. A 30-day month
        ' has two, the 30th of this month and the 1st of the next. Both weekdays are listed,
        ' joined with "וביום".
        If Hdate.Day >= 23 And Wd = 7 Then
            Dim HebMcount As Int16 = HebMonthDaysCount(Hdate.Year, Hdate.Month)
            If HebMcount = 29 Then
                RoshChodeshDate.Month = Hdate.Month + 1
                RoshChodeshDate.Day = 1
                Dim Str As String = "ר""ח ביום " & StringsFunctions.Gim(HebDateToDay(RoshChodeshDate, 0), True)
                C = AddComma(C, Str)
            Else
                ' RoshChodeshDate is reused. Month and Day are overwritten between the two
                ' HebDateToDay calls, so the 30th must be read before the date is moved to the
                ' next month.
                RoshChodeshDate.Month = Hdate.Month
                RoshChodeshDate.Day = 30
                Dim DayIndex As Byte = HebDateToDay(RoshChodeshDate, 0)
                Dim Str As String = "ר""ח ביום " & StringsFunctions.Gim(DayIndex, True)
                RoshChodeshDate.Month = Hdate.Month + 1
                RoshChodeshDate.Day = 1
                DayIndex = HebDateToDay(RoshChodeshDate, 0)
                Str &= " וביום " & StringsFunctions.Gim(DayIndex, True)
                C = AddComma(C, Str)
            End If
        End If

        Return C
    End Function


    ''' <summary>
    ''' Passes the letter code from OtiyotHayom through StringsFunctions.ArcGimNoElef and returns
    ''' its string form.
    ''' </summary>
    Function OtiyotHayomGim(ByVal Hdate As CSS.Hebrew_Date, ByVal Wd As Int16) As String
        Return StringsFunctions.ArcGimNoElef(OtiyotHayom(Hdate, Wd)).ToString
    End Function

    ''' <summary>
    ''' Concatenates three letters: a weekday letter from DayLetters, a month letter from
    ''' MonthLetters and one of the three Point letters chosen by month group. A fixed set of these
    ''' combinations is then returned in a different letter order.
    ''' </summary>
    Function OtiyotHayom(ByVal Hdate As CSS.Hebrew_Date, ByVal Wd As Int16) As String
        ' Returns the hebrew letters of the weekday and the month
        Const DayLetters As String = "בגדכפרת"
        ' One letter per month position from 1 to 12, indexed by the leap-adjusted MonthIndex.
        Const MonthLetters As String = "לנסעצקהוזחטי"

        ' Point(0) serves positions 1–3 and 7–9, Point(1) serves 4–6 and Point(2) serves 10–12.
        Const Point As String = "אמש"

        ' Wd must be 1..7 (Sunday..Shabbat), or indexing DayLetters throws.
        Dim DayPointer As String = DayLetters(Wd - 1)

        Dim Point_Char As String = ""
        Dim Ochen_Char As String = ""

        Dim MonthIndex As Int16 = Hdate.Month

        ' In a leap year every month after 6 is shifted down by one, so MonthIndex stays within
        ' 1..12 and MonthLetters(MonthIndex - 1) stays in range (month 13 becomes 12).
        If IsLeap(Hdate.Year) And Hdate.Month > 6 Then MonthIndex -= 1

        ' In a leap year, months 6 and 7 both map to position 6 and share the sixth month letter.
        Ochen_Char = MonthLetters(MonthIndex - 1)

        Select Case MonthIndex
            Case 1, 2, 3, 7, 8, 9 : Point_Char = Point(0)
            Case 4, 5, 6 : Point_Char = Point(1)
            Case 10, 11, 12 : Point_Char = Point(2)
        End Select

        Dim DayPro As String = DayPointer & Ochen_Char & Point_Char

        ' Only codes whose second letter is "ל" or "נ" and whose third letter is "א" are
        ' rearranged. For example, with Wd = 3 and month 1 of a common year, the code built is
        ' "דלא" and "אלד" is returned.
        Select Case DayPro
            Case "גלא" : Return "גאל"
            Case "בלא" : Return "באל"
            Case "דלא" : Return "אלד"
            Case "כלא" : Return "אכל"
            Case "רלא" : Return "אלר"
            Case "תלא" : Return "לאת"

            Case "כנא" : Return "אכן"
            Case "פנא" : Return "אפן"
            Case "רנא" : Return "ארן"
            Case "תנא" : Return "אתן"

            Case Else : Return DayPro

        End Select

    End Function


    ''' <summary>
    ''' DayNameProString is parsed by StringToDayNamePro into flags that switch optional labels on.
    ''' SelNusach is compared with Nusach_Sefaradi and Nusach_Chabad to choose custom-specific
    ''' labels.
    ''' </summary>
    Function HebDayDescription(ByVal Hdate As CSS.Hebrew_Date, ByVal Wd As Int16, ByVal Chool As Boolean, _
                               Optional ByVal SelNusach As String = "אשכנז", _
                               Optional ByVal DayNameProString As String = "") As String
        'Description: Date description
        'Returns: 
        '    String

        Dim DayNamePro As CSS.DayNamePro = StringToDayNamePro(DayNameProString)

        Dim HebMName As String = HebMonthNameHeb(Hdate.Year, Hdate.Month, False)

        HebMName = HebMName.Replace("'", "")
        HebMName = HebMName.Replace("׳", "")

        Dim DayDescr As String = ""

        ' This base layer depends only on the day of the month, so it applies to every month.
        ' Month cases below may replace it with "=" or extend it with "&=".
        Select Case Hdate.Day

            Case 29 : DayDescr = "ערב ר״ח"
            Case 30 : DayDescr = "א׳ דר״ח"
                If Wd = 7 Then DayDescr = "שבת ר״ח"
            ' The 1st is called the second day of Rosh Chodesh only when the previous month had 30
            ' days, because that month's 30th was the first day. After a 29-day month it is a
            ' single day.
            Case 1 : Dim DaysCount As Int16 = HebMonthDaysCount(Hdate.Year, Hdate.Month - 1)
                If DaysCount = 30 Then
                    DayDescr = "ב׳ דר״ח"
                Else
                    DayDescr = "ר״ח"
                End If
                If Wd = 7 Then DayDescr = "שבת ר״ח"
        End Select


        Dim PrevMonth As Int16
        Select Case HebMName
            Case "תשרי" : Select Case Hdate.Day
                    Case 1
                        If Wd = 7 Then
                            DayDescr = "א׳ דר״ה בשבת"
                        Else
                            DayDescr = "א׳ דר״ה"
                        End If
                    Case 2 : DayDescr = "ב׳ דר״ה"
                    ' When the 3rd falls on Shabbat, its fast label is cleared and the fast
                    ' appears instead on the 4th, which is then a Sunday (Wd = 1).
                    Case 3 : If Wd = 7 Then DayDescr = "" Else DayDescr = "צום גדליה"
                    Case 4 : If Wd = 1 Then DayDescr = "צום גדליה נדחה" Else DayDescr = ""
                    Case 9 : DayDescr = "ערב יום כיפור"
                    Case 10 : DayDescr = "יום כיפור"
                    Case 14 : DayDescr = "ערב סוכות"
                    Case 15
                        If Wd = 7 Then DayDescr = "א׳ דסוכות בשבת" Else DayDescr = "א׳ דסוכות"
                    Case 16, 17, 18, 19, 20
                        ' With Chool, the 16th is the second festival day. Otherwise, and for the
                        ' 17th to 20th, the intermediate-day label is used, with its own form on
                        ' Shabbat.
                        If Hdate.Day = 16 And Chool Then
                            DayDescr = "ב׳ דסוכות"
                        ElseIf Wd = 7 Then
                            DayDescr = "שבת חוה״מ סוכות"
                        Else
                            DayDescr = "חוה״מ סוכות"
                        End If
                    Case 21 : DayDescr = "הושענא רבה"
                    Case 22 : If Chool Then DayDescr = "שמ״ע" Else DayDescr = "שמ״ת"
                    Case 23 : If Chool Then DayDescr = "שמ״ת" Else DayDescr = "אסרו חג"
                End Select
            Case "מרחשון", "חשון", "מרחשוון"
                ' Under the Bahab flag, the listed days are labelled only when they fall on Monday
                ' (Wd = 2) or Thursday (Wd = 5). Each weekday has its own set of day numbers.
                If DayNamePro.Bahab Then
                    Select Case Wd
                        Case 2
                            Select Case Hdate.Day
                                Case 5, 6, 8, 10 : DayDescr = "תענית שני קמא"
                                Case 12, 13, 15, 17 : DayDescr = "תענית שני בתרא"
                            End Select
                        Case 5
                            Select Case Hdate.Day
                                Case 8, 9, 11, 13 : DayDescr = "תענית חמישי"
                            End Select
                    End Select
                End If

                Select Case Hdate.Day
                    Case 61
                        If SelNusach = Nusach_Sefaradi Then
                            DayDescr = "בערב אומרים ברך עלינו"
                        Else
                            DayDescr = "בערב אומרים ותן טל ומטר"
                        End If
                    Case 7 : If Not Chool Then DayDescr = "ותן טל ומטר"
                End Select
            Case "כסליו", "כסלו"
                Select Case Hdate.Day
                    Case 19
                        If SelNusach = Nusach_Chabad Then DayDescr = "חג הגאולה"
                    ' The Hanukkah day number is Day minus 24, so the 25th is day 1 and the 30th
                    ' is day 6. The cases for the 29th and 30th also replace the base Rosh Chodesh
                    ' label with a combined text.
                    Case 25 To 28 : DayDescr = StringsFunctions.Gim(Hdate.Day - 24, True) & " דחנוכה"
                    Case 29 : DayDescr = StringsFunctions.Gim(Hdate.Day - 24, True) & " דחנוכה ערב ראש חודש"
                    Case 30 : DayDescr = StringsFunctions.Gim(Hdate.Day - 24, True) & " דחנוכה ראש חודש"
                End Select
            Case "טבת"
                ' Check if the previous Kislev month is 29 or 30 days
                PrevMonth = HebMonthDaysCount(Hdate.Year, 3)
                Dim AddDayCount As Int16 = PrevMonth - 29
                Select Case Hdate.Day
                    ' The count is 1 + AddDayCount + 5, giving day 7 after a 30-day month and day
                    ' 6 after a 29-day month. The eighth day therefore falls on the 2nd or the
                    ' 3rd, which the next two cases handle.
                    Case 1 : DayDescr = StringsFunctions.Gim(Hdate.Day + AddDayCount + 5, True) & " דחנוכה ראש חודש"
                    Case 2 : If PrevMonth = 30 Then DayDescr = "זאת חנוכה" Else DayDescr = "ז׳ דחנוכה"
                    Case 3 : If PrevMonth = 30 Then DayDescr = "" Else DayDescr = "זאת חנוכה"
                    Case 10
                        DayDescr = "צום עשרה בטבת"
                        If DayNamePro.Zioni Then DayDescr &= " יום הקדיש הכללי"
                End Select
            Case "שבט"

                Select Case Hdate.Day
                    Case 15 : DayDescr = "ראש השנה לאילנות"
                End Select
            Case "אדר א"
                Select Case Hdate.Day
                    Case 14 : DayDescr = "פורים קטן"
                    Case 15 : DayDescr = "שושן פורים קטן"
                End Select

            Case "אדר", "אדר ב"
                Select Case Hdate.Day
                    ' If the 13th would be Shabbat, the fast is labelled two days earlier on
                    ' Thursday the 11th, and the 13th gets no fast label.
                    Case 11 : If Wd = 5 Then DayDescr = "תענית אסתר מוקדם"
                    Case 13
                        If Wd <> 7 Then DayDescr = "תענית אסתר"
                    Case 14 : DayDescr = "פורים"
                    Case 15 : DayDescr = "שושן פורים"
                End Select

            Case "ניסן"
                Select Case Hdate.Day
                    ' The text is appended with "&=" so that the base Rosh Chodesh label from the
                    ' 1st stays in front.
                    Case 1 : If DayNamePro.Nesieem Then DayDescr &= ", ברכת האילנות, פרשת הנשיאים יום א׳"
                    ' Each day from the 2nd to the 11th is numbered with its own day of the month
                    ' through StringsFunctions.Gim.
                    Case 2 To 11 : If DayNamePro.Nesieem Then DayDescr = "פ. הנשיאים יום " & StringsFunctions.Gim(Hdate.Day, True)
                    Case 12 : If Wd = 5 Then
                            If DayNamePro.Nesieem Then DayDescr = "פ. הנשיאים יום י״ב, בערב ביעור חמץ"
                        Else
                            If DayNamePro.Nesieem Then DayDescr = "פ. הנשיאים יום י״ב"
                        End If
                    ' When the 13th is Friday (Wd = 6), it is left without the evening note.
                    Case 13 : If Wd <> 6 Then DayDescr = "בערב בדיקת חמץ"
                    Case 14 : If Wd = 7 Then DayDescr = "ערב פסח שחל בשבת" Else DayDescr = "ערב פסח"
                    Case 15 : If Wd = 7 Then DayDescr = "א׳ דפסח בשבת" Else DayDescr = "א׳ דפסח"
                    Case 16, 17, 18, 19, 20
                        If Hdate.Day = 16 And Chool Then
                            DayDescr = "ב׳ דפסח"
                        ElseIf Wd = 7 Then
                            DayDescr = "שבת חוה״מ פסח"
                        Else
                            DayDescr = "חוה״מ פסח"
                        End If
                    Case 21 : DayDescr = "ז׳ דפסח"
                    Case 22 : If Chool Then
                            If Wd = 7 Then DayDescr = "ח׳ דפסח בשבת" Else DayDescr = "ח׳ דפסח"
                        Else : DayDescr = "אסרו חג"
                        End If
                    ' Shown on the 27th unless it is Friday or Sunday. When the 27th is Friday it is
                    ' shown on Thursday the 26th, and when it is Sunday on Monday the 28th.
                    Case 26
                        If DayNamePro.Zioni Then
                            If Wd = 5 Then
                                DayDescr = "יום הזכרון לשואה ולגבורה"
                            End If
                        End If
                    Case 27
                        If DayNamePro.Zioni Then
                            If Wd <> 6 And Wd <> 1 Then
                                DayDescr = "יום הזכרון לשואה ולגבורה"
                            End If
                        End If
                    Case 28
                        If DayNamePro.Zioni Then
                            If Wd = 2 Then
                                DayDescr = "יום הזכרון לשואה ולגבורה"
                            End If
                        End If
                End Select


            Case "אייר"

                ' These are the same Monday and Thursday fast labels as in Cheshvan, but with
                ' different day lists. Because the Zioni block and the fixed-day block run after
                ' them, either can overwrite their label. For example, Monday the 14th ends as
                ' "פסח שני".
                If DayNamePro.Bahab Then
                    Select Case Wd
                        Case 2
                            Select Case Hdate.Day
                                Case 5, 7, 8, 10 : DayDescr = "תענית שני קמא"
                                Case 12, 14, 15, 17 : DayDescr = "תענית שני בתרא"
                            End Select
                        Case 5
                            Select Case Hdate.Day
                                Case 8, 10, 11, 13
                                    DayDescr = "תענית חמישי"
                            End Select
                    End Select
                End If

                ' The memorial day and the independence day move by weekday. Each day from the 2nd
                ' to the 6th is labelled only for the weekdays listed, which yields the early,
                ' regular and late forms.
                If DayNamePro.Zioni Then
                    Select Case Hdate.Day
                        Case 2 : If Wd = 4 Then DayDescr = "יום הזכרון לחללי מערכות ישראל (מוקדם)"
                        Case 3
                            Select Case Wd
                                Case 4 : DayDescr = "יום הזכרון לחללי מערכות ישראל(מוקדם)"
                                Case 5 : DayDescr = "יום העצמאות (מוקדם)"
                            End Select
                        Case 4
                            Select Case Wd
                                Case 2, 3, 4 : DayDescr = "יום הזכרון לחללי מערכות ישראל"
                                Case 5 : DayDescr = "יום העצמאות (מוקדם)"
                            End Select
                        Case 5
                            Select Case Wd
                                Case 2 : DayDescr = "יום הזכרון לחללי מערכות ישראל (מאוחר)"
                                Case 4 : DayDescr = "יום העצמאות"
                            End Select
                        Case 6 : Select Case Wd
                                Case 3 : DayDescr = "יום העצמאות (מאוחר)"
                            End Select
                        Case 28 : DayDescr = "יום שחרור ירושלים"

                    End Select
                End If


                Select Case Hdate.Day
                    Case 14 : DayDescr = "פסח שני"
                    Case 18 : DayDescr = "ל״ג בעומר"
                End Select

            Case "סיוון", "סיון"

                Select Case Hdate.Day
                    Case 5 : DayDescr = "ערב שבועות"
                    Case 6 : DayDescr = "א׳ דשבועות"
                    Case 7 : If Chool Then DayDescr = "ב׳ דשבועות" Else DayDescr = "אסרו חג"
                End Select
            Case "תמוז"

                Select Case Hdate.Day
                    ' This appends with "&=" to whatever the base layer set, which is empty on
                    ' this day. The Shabbat case is left unlabelled and moves to Sunday the 18th,
                    ' as in Av below.
                    Case 17 : If Wd <> 7 Then DayDescr &= "צום י״ז בתמוז"
                    Case 18 : If Wd = 1 Then DayDescr &= "צום י״ז בתמוז (נדחה)"
                End Select

            Case "אב", "מנחם אב"

                Select Case Hdate.Day
                    ' The eve note is given only from Sunday to Thursday (Wd below 6). On Shabbat
                    ' the 9th gets no fast label, and the fast appears on Sunday the 10th.
                    Case 8 : If Wd < 6 Then DayDescr &= "ערב תשעה באב"
                    Case 9 : If Wd <> 7 Then DayDescr &= "צום תשעה באב"
                    Case 10 : If Wd = 1 Then DayDescr &= "צום תשעה באב (נדחה)"
                    Case 15 : DayDescr = "ט״ו באב"
                End Select
            Case "אלול"
                Select Case Hdate.Day
                    ' The start of the Sefaradi selichot is the 2nd, unless that day is Shabbat,
                    ' in which case it is shown on Sunday the 3rd.
                    Case 2 : If Wd <> 7 And SelNusach = Nusach_Sefaradi Then DayDescr = "התחלת סליחות לספרדים"
                    Case 3 : If Wd = 1 And SelNusach = Nusach_Sefaradi Then DayDescr = "התחלת סליחות לספרדים"
                    Case 21 To 26
                        ' For other customs, the label goes on the Sunday that falls between the
                        ' 21st and the 26th.
                        If Wd = 1 And SelNusach <> Nusach_Sefaradi Then DayDescr = "א׳ דסליחות"
                    ' This replaces the base "ערב ר״ח" label that every month's 29th receives.
                    Case 29 : DayDescr = "ערב ראש השנה"
                    Case 27
                    Case 28
                End Select
        End Select

        ' The optional layers run in this fixed order, and each one is given the text built so
        ' far. Hilulot and YmeRoshChodedh add to that text through AddComma.
        If DayNamePro.EruvTavshilin Then DayDescr = EruvTavshilin(Hdate, Wd, Chool, DayDescr)
        If DayNamePro.ShabatMevarchin Then DayDescr = Mevarchin(Hdate, Wd, DayDescr)
        If DayNamePro.Hilulot Then DayDescr = Hilulot(Hdate, Wd, DayDescr)
        If DayNamePro.YmeRoshChodesh Then DayDescr = YmeRoshChodedh(Hdate, Wd, Chool, DayDescr)
        ' The note is added only on Monday or Thursday, and only when the first space-separated
        ' word of the weekly Parasha text is one of the six names listed.
        If DayNamePro.Shovavim And (Wd = 2 Or Wd = 5) Then
            Dim ParashaWords() As String = Split(Parasha(Hdate, Chool, False), " ")
            Select Case ParashaWords(0)
                Case "שמות", "וארא", "בא", "בשלח", "יתרו", "משפטים"
                    DayDescr = AddComma(DayDescr, "שובבי״ם")
                Case Else
            End Select
        End If

        ' With the GeshamimChool option, the rain-prayer note appears only on the first day the
        ' check turns true (true today, false yesterday), not on every later day.
        Dim PrevHebDate As CSS.Hebrew_Date = AddDaysToHebrewDate(Hdate, -1)

        Dim MustShiluvGeshamim As Boolean = שאילת_גשמים(Hdate.Year, Hdate.Month, Hdate.Day, Hdate.Hours, True)
        Dim MustShiluvGeshamimPrev As Boolean = שאילת_גשמים(PrevHebDate.Year, PrevHebDate.Month, PrevHebDate.Day, PrevHebDate.Hours, True)

        If DayNamePro.GeshamimChool And MustShiluvGeshamim And Not MustShiluvGeshamimPrev Then
            DayDescr = AddComma(DayDescr, "שאילת גשמים בחו״ל")
        End If

        Return DayDescr
    End Function


    ''' <summary>
    ''' Joins two pieces with ", ". When SrcStr is empty, AddStr is returned alone; for example, ""
    ''' with "X" gives "X", and "A" with "B" gives "A, B".
    ''' </summary>
    Function AddComma(ByVal SrcStr As String, ByVal AddStr As String) As String
        If SrcStr <> "" Then
            SrcStr &= ", " & AddStr
        Else
            SrcStr = AddStr
        End If
        Return SrcStr
    End Function


End Module
