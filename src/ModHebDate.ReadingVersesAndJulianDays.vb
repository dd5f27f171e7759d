' Builds the Torah-reading table for a Hebrew date and provides the Hebrew-calendar and Julian-day
' conversions that the reading logic and the rest of the module use. Keriah_Pereq_Pasuq loads a
' portion table once, sorts a view of it by portion name, and picks a lookup key and a reader
' count from the weekday and the day's description. It then copies each reader's chapter and verse
' range into a new DataTable. The conversions share the JdFirstDayOfYear array of year-start
' Julian days, which is filled on the first call to either JdToHebDate or HebDateToJd. Both
' conversions walk the month lengths that SetNumDaysMonth derives from the leap flag and
' Siman_Year.
Partial Public Module ModHebDate

    'פרקים ופסוקים לקריאת התורה

#Region "קריאת התורה"
    'FC. מתחיל פרק לפי מנהג אשכנז
    'FP. מתחיל פסוק לפי מנהג אשכנז
    'TC. מגיע עד פרק לפי מנהג אשכנז
    'TP. מגיע עד פסוק לפי מנהג אשכנז
    Private KriahTable As DataTable 'טבלת קריאת התורה
    ''' <summary>
    ''' Sorting by Parasha lets Find look up a row by its exact name; Find returns the position in
    ''' this sorted view, or -1 when there is no match.
    ''' </summary>
    Private KriahView As DataView 'מיון פרשיות השבוע ע"פ סדר א'ב
    ''' <summary>
    ''' Returns six columns: reader, book, from chapter, from verse, to chapter, to verse. Chool
    ''' appends the diaspora suffix to some keys, Mukafin chooses which Purim day gets the Purim
    ''' reading, and Eng changes the book and portion names and the chapter and verse cells. If no
    ''' row matches the key, the table comes back with its columns but no rows.
    ''' </summary>
    Friend Function Keriah_Pereq_Pasuq(ByVal MyHebDate As CSS.Hebrew_Date, ByVal Chool As Boolean, ByVal TimeZone As Single, ByVal Eng As Boolean, ByVal Mukafin As Boolean) As DataTable
        ' The table and view are built on the first call and reused by every later call.
        If KriahTable Is Nothing Then

            KriahTable = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.Parashot_Data1)
            KriahView = KriahTable.DefaultView
            KriahView.Sort = "Parasha"
        End If

        'בדיקות על התאריך
        Dim Wd As Short 'היום בשבוע
        Dim KriahCount As Short = 0  'מספר הקוראים
        Dim IsChag As Boolean = False 'האם חג
        Dim OKRead As New DataTable 'היא זו המוחזרת
        '_______________________________________________________________________________

        Wd = HebDateToDay(MyHebDate, TimeZone) 'היום בשבוע
        ' Day, month name and year in Hebrew letters; this is the table name when nothing is
        ' found, and the first part of the title otherwise.
        Dim LiCopy As String = Gim(MyHebDate.Day, True) & " " & HebMonthNameHeb(MyHebDate.Year, MyHebDate.Month, False) & " " & Gim(MyHebDate.Year, True)
        Dim ParashaSearch As String = ""
        Dim FoundIndex As Short
        Dim Monday_Thursday As Boolean = False
        ' This description drives the holiday Select below and is also written into the title.
        Dim HayomYomTov As String = HebDayDescription(MyHebDate, Wd, Chool, Nusach_Ashkanz, "")
        With OKRead 'קביעת כותרות העמודות
            .TableName = LiCopy
            .Columns.Add("הקורא")
            .Columns.Add("חומש")
            .Columns.Add("מפרק")  'FC. מתחיל פרק לפי מנהג אשכנז
            .Columns.Add("מפסוק") 'FP. מתחיל פסוק לפי מנהג אשכנז
            .Columns.Add("עד פרק")  'TC. מגיע עד פרק לפי מנהג אשכנז
            .Columns.Add("עד פסוק") 'TP. מגיע עד פסוק לפי מנהג אשכנז
#Region "בדיקת היום בשבוע וניתוב בהתאם"
            ' Shabbat path: seven readers from the weekly portion, then a maftir row.
            If Wd = 7 Then
                ParashaSearch = Parasha(MyHebDate, Chool, False)
                'בשבת מסתיר את שקלים זכור פרה החודש
                ParashaSearch = ParashaSearch.Replace(" שקלים", "")
                ParashaSearch = ParashaSearch.Replace(" זכור", "")
                ParashaSearch = ParashaSearch.Replace(" פרה", "")
                ParashaSearch = ParashaSearch.Replace(" החודש", "")
                KriahCount = 7
                ' With no matching row the method returns here, so the table keeps LiCopy as its
                ' name and has no rows.
                FoundIndex = KriahView.Find(ParashaSearch) 'פרשיות השבוע DataView
                If FoundIndex = -1 Then Return OKRead
                ' Each reader's range sits in columns named by the reader number plus Fc, Fp, Tc
                ' or Tp. For example, reader 3 reads 3Fc, 3Fp, 3Tc and 3Tp. The seventh weekday
                ' name is renamed so that the last reader is labelled as the seventh.
                For index As Short = 1 To KriahCount  ' לולאה לפי מספר הקוראים
                    .Rows.Add() 'יצירת שורה לפי מספר הקוראים
                    .Rows(index - 1)("הקורא") = WeekDayNameLang(index, cLanguage.Hebrew).Replace("שבת", "שביעי")
                    .Rows(index - 1)("חומש") = GetChumash(KriahView, FoundIndex, index.ToString, Eng)
                    .Rows(index - 1)("מפרק") = KriahView.Item(FoundIndex)(index.ToString & "Fc")
                    .Rows(index - 1)("מפסוק") = KriahView.Item(FoundIndex)(index.ToString & "Fp")
                    .Rows(index - 1)("עד פרק") = KriahView.Item(FoundIndex)(index.ToString & "Tc")
                    .Rows(index - 1)("עד פסוק") = KriahView.Item(FoundIndex)(index.ToString & "Tp")
                Next
                'קביעת מפטיר

                .Rows.Add()
                ' The maftir goes in row KriahCount, which is index 7, right after rows 0 to 6.
                .Rows(KriahCount)("הקורא") = "מפטיר"
                ' On Shabbat of Chol HaMoed Sukkot the maftir comes from that day's weekday Chol
                ' HaMoed row, using its fourth-reader columns. For example, day 18 looks up the
                ' third-day key, plus the diaspora suffix when Chool is set.
                If ParashaSearch = "שבת חוה״מ סוכות" Then
                    Dim MaftirSearch As String = ""
                    Select Case MyHebDate.Day
                        Case 16
                            MaftirSearch = "א׳ דחוה״מ סוכות"
                        Case 17
                            MaftirSearch = "ב׳ דחוה״מ סוכות"
                        Case 18
                            MaftirSearch = "ג׳ דחוה״מ סוכות"
                        Case 19
                            MaftirSearch = "ד׳ דחוה״מ סוכות"
                        Case 20
                            MaftirSearch = "ה׳ דחוה״מ סוכות"
                    End Select
                    If Chool Then MaftirSearch &= " בחו״ל"
                    Dim MaftirIndex As Short = KriahView.Find(MaftirSearch)
                    .Rows(KriahCount)("חומש") = GetChumash(KriahView, MaftirIndex, "Maftir", Eng)
                    .Rows(KriahCount)("מפרק") = KriahView.Item(MaftirIndex)("4Fc")
                    .Rows(KriahCount)("מפסוק") = KriahView.Item(MaftirIndex)("4Fp")
                    .Rows(KriahCount)("עד פרק") = KriahView.Item(MaftirIndex)("4Tc")
                    .Rows(KriahCount)("עד פסוק") = KriahView.Item(MaftirIndex)("4Tp")
                Else
                    .Rows(KriahCount)("חומש") = GetChumash(KriahView, FoundIndex, "Maftir", Eng)
                    .Rows(KriahCount)("מפרק") = KriahView.Item(FoundIndex)("MafFc")
                    .Rows(KriahCount)("מפסוק") = KriahView.Item(FoundIndex)("MafFp")
                    .Rows(KriahCount)("עד פרק") = KriahView.Item(FoundIndex)("MafTc")
                    .Rows(KriahCount)("עד פסוק") = KriahView.Item(FoundIndex)("MafTp")
                End If
                ' A special maftir key always renames the label. It replaces the range only when
                ' its row has a non-blank MafFc; otherwise the regular maftir range stays under
                ' the new label.
                Dim SpecialMaftir As String = SpecialHaftaraOrMaftir(MyHebDate, Chool, "מפטיר")
                Dim SpecialIndex As Short = -1
                If SpecialMaftir <> "" Then SpecialIndex = KriahView.Find(SpecialMaftir)
                If SpecialIndex >= 0 Then
                    .Rows(KriahCount)("הקורא") = "מפטיר " & SpecialMaftir
                    If KriahView.Item(SpecialIndex)("MafFc").ToString <> "" Then
                        .Rows(KriahCount)("הקורא") = "מפטיר " & SpecialMaftir
                        .Rows(KriahCount)("חומש") = GetChumash(KriahView, SpecialIndex, "Maftir", Eng)

                        .Rows(KriahCount)("מפרק") = KriahView.Item(SpecialIndex)("MafFc")
                        .Rows(KriahCount)("מפסוק") = KriahView.Item(SpecialIndex)("MafFp")
                        .Rows(KriahCount)("עד פרק") = KriahView.Item(SpecialIndex)("MafTc")
                        .Rows(KriahCount)("עד פסוק") = KriahView.Item(SpecialIndex)("MafTp")

                    End If  'MafFc
                End If
            Else
                ' A weekday festival takes its key straight from the day description. Yom Kippur
                ' gets 6 readers, Simchat Torah 7 and any other festival 5. Each of these gets a
                ' maftir row below, because IsChag is set and the count is above 3.
                If Chag(MyHebDate.Year, MyHebDate.Month, MyHebDate.Day, Chool) = "חג" Then
                    ParashaSearch = HayomYomTov
                    IsChag = True
                    Select Case HayomYomTov
                        Case "יום כיפור"
                            KriahCount = 6
                        Case "שמ״ת"
                            KriahCount = 7
                        Case Else
                            KriahCount = 5
                    End Select
                Else
                    IsChag = False
                    Select Case HayomYomTov
#Region "פורים ותשעה באב"
                        ' Only one of the two Purim days gets the Purim reading, chosen by
                        ' Mukafin. The other day jumps to the Monday/Thursday check, so it still
                        ' gets the weekly reading if it falls on day 2 or 5.
                        Case "פורים"
                            If Not Mukafin Then
                                ParashaSearch = "פורים"
                                KriahCount = 3
                            Else
                                ParashaSearch = ""
                                GoTo MondayThursdayCheck
                            End If
                        Case "שושן פורים"
                            If Mukafin Then
                                ParashaSearch = "פורים"
                                KriahCount = 3
                            Else
                                ParashaSearch = ""
                                GoTo MondayThursdayCheck
                            End If
                        ' Both forms of the fast map to one key, and IsChag is set. Because the
                        ' count is 3, no maftir row is added, since the maftir test below requires
                        ' more than three readers.
                        Case "צום תשעה באב", "צום תשעה באב (נדחה)"
                            ParashaSearch = "צום תשעה באב"
                            KriahCount = 3
                            IsChag = True
#End Region

#Region "ראש חודש"
                        ' Every Rosh Chodesh description maps to one row with 4 readers and no
                        ' maftir, since IsChag stays False.
                        Case "א׳ דר״ח", "ב׳ דר״ח", "ר״ח"
                            ParashaSearch = "ר״ח"
                            KriahCount = 4

#End Region
#Region "תעניות ציבור"
                        ' All these public fasts share one row with 3 readers.
                        Case "צום גדליה", "צום גדליה נדחה",
             "צום עשרה בטבת", "תענית אסתר מוקדם",
             "תענית אסתר", "צום י״ז בתמוז", "צום י״ז בתמוז (נדחה)"
                            ParashaSearch = "תענית ציבור"
                            KriahCount = 3
#End Region
#Region "חול המועד סוכות"

                        Case "הושענא רבה"
                            ' The key is spelled differently from the day description and has to
                            ' match the table row exactly.
                            ParashaSearch = "הושענא רבא"
                            If Chool Then ParashaSearch &= " בחו״ל"
                            KriahCount = 4
                        Case "חוה״מ סוכות"
                            KriahCount = 4
                            ' Days 16 to 20 select the first to fifth Chol HaMoed rows. The
                            ' diaspora suffix is then appended, so the table needs a separate row
                            ' for each variant.
                            Select Case MyHebDate.Day
                                Case 16
                                    ParashaSearch = "א׳ דחוה״מ סוכות"
                                Case 17
                                    ParashaSearch = "ב׳ דחוה״מ סוכות"
                                Case 18
                                    ParashaSearch = "ג׳ דחוה״מ סוכות"
                                Case 19
                                    ParashaSearch = "ד׳ דחוה״מ סוכות"
                                Case 20
                                    ParashaSearch = "ה׳ דחוה״מ סוכות"
                            End Select
                            If Chool Then ParashaSearch &= " בחו״ל"

#End Region
#Region "חנוכה וחול המועד פסח"
                        ' Chanukah days have 3 readers. The sixth day always uses the plain
                        ' sixth-day row with 4 readers, even when the description names it as Rosh
                        ' Chodesh.
                        Case "א׳ דחנוכה", "ב׳ דחנוכה", "ג׳ דחנוכה", "ד׳ דחנוכה", "ז׳ דחנוכה", "זאת חנוכה" : KriahCount = 3
                            ParashaSearch = HayomYomTov
                        Case "ה׳ דחנוכה ערב ראש חודש" : KriahCount = 3 : ParashaSearch = "ה׳ דחנוכה"
                        Case "ו׳ דחנוכה", "ו׳ דחנוכה ראש חודש" : KriahCount = 4 : ParashaSearch = "ו׳ דחנוכה"
                        Case "ז׳ דחנוכה ראש חודש"

                            ' The seventh day with Rosh Chodesh uses the combined key only when
                            ' the date is the first of the month. On any other day it falls back
                            ' to the description itself with 3 readers.
                            If MyHebDate.Day = 1 Then
                                KriahCount = 4 : ParashaSearch = "ז׳ דחנוכה ר״ח"
                            Else
                                KriahCount = 3
                                ParashaSearch = HayomYomTov
                            End If
                        Case "חוה״מ פסח"
                            KriahCount = 4

                            ' The third character of YearSimanString is the weekday letter of
                            ' Pesach. When it is ה the middle days follow a different order. For
                            ' example, day 17 gives פסל in that case and קדש in every other year.
                            Select Case YearSimanString(MyHebDate.Year).Chars(2) 'היום בשבוע של פסח
                                Case "ה"c
                                    Select Case MyHebDate.Day
                                        Case 16
                                            ParashaSearch = "תורא"
                                        Case 17
                                            ParashaSearch = "פסל"
                                        Case 18
                                            ParashaSearch = "קדש"
                                        Case 19
                                            ParashaSearch = "בכספא"
                                        Case 20
                                            ParashaSearch = "במדברא"
                                    End Select
                                Case Else
                                    Select Case MyHebDate.Day
                                        Case 16
                                            ParashaSearch = "תורא"
                                        Case 17
                                            ParashaSearch = "קדש"
                                        Case 18
                                            ParashaSearch = "בכספא"
                                        Case 19
                                            ParashaSearch = "פסל"
                                        Case 20
                                            ParashaSearch = "במדברא"
                                    End Select
                            End Select

#End Region
                        Case Else 'קריאה ביום שני וחמישי לפי פרשת השבת הבאה
' Monday and Thursday read from the coming Shabbat's portion. On any other weekday that reaches
' here no key is set, so the lookup below runs with an empty key.
MondayThursdayCheck:
                            If Wd = 2 Or Wd = 5 Then
                                Monday_Thursday = True
                                KriahCount = 3

                                Dim TempGrDate As CSS.Hebrew_Date = MyHebDate
                                ' Moves forward to the coming Sabbath, whose portion is read on
                                ' Monday and Thursday. For example, Wd = 2 adds 5 days and Wd = 5
                                ' adds 2.
                                Dim JDofRunningDate As Double = HebDateToJd(TempGrDate, TimeZone) + 7 - Wd 'השבת הבאה
                                Dim RunningYear, RunningMonth, RunningDay As Short
                                Dim RunningHours As Single
                                ' Checks the coming Shabbat and moves forward a week when it is a
                                ' festival or Chol HaMoed. It checks at most twice, so it adds at
                                ' most 14 days.
                                For WeekCount As Short = 1 To 2
                                    NJDTHD(JDofRunningDate, TimeZone, 0, RunningYear, RunningMonth, RunningDay, RunningHours)
                                    ' A Shabbat on Tishrei 12 to 14 reads Vezot Haberacha
                                    ' directly. Exit Select leaves the whole day-description
                                    ' Select, which skips the portion-name lookup after the loop.
                                    If RunningMonth = 1 And (RunningDay >= 12 And RunningDay < 15) Then ParashaSearch = "זאת הברכה" : Exit Select
                                    Dim RunningChag As String = Chag(RunningYear, RunningMonth, RunningDay, Chool)
                                    If RunningChag = "חג" Or RunningChag = "חוה^מ" Then JDofRunningDate += 7 Else Exit For
                                Next
                                TempGrDate = JdToHebDate(JDofRunningDate, TimeZone)
                                ParashaSearch = ParashaNoAddition(TempGrDate, Chool, cLanguage.Hebrew)
                                ' The longer forms ending in "בשבת" are replaced first. If the
                                ' short form were replaced first, "שמ״ת בשבת" would become "זאת
                                ' הברכה בשבת", and that would match no row.
                                ParashaSearch = ParashaSearch.Replace("שמ״ת בשבת", "זאת הברכה")
                                ParashaSearch = ParashaSearch.Replace("שמ״ת", "זאת הברכה")
                                ParashaSearch = ParashaSearch.Replace("שמ״ע בשבת", "זאת הברכה")
                                ParashaSearch = ParashaSearch.Replace("שמ״ע", "זאת הברכה")
                            End If
                    End Select
                End If

                ' Second lookup, used by all weekday keys; a miss returns the empty table just as
                ' on Shabbat.
                FoundIndex = KriahView.Find(ParashaSearch) 'פרשיות השבוע DataView
                If FoundIndex = -1 Then Return OKRead
#Region "מלא קריאת התורה"

                ' Monday and Thursday ranges come from the H-prefixed columns. For example, reader
                ' 2 reads H2Fc through H2Tp.
                If Monday_Thursday Then
                    For index As Short = 1 To KriahCount ' לולאה לפי מספר הקוראים
                        .Rows.Add() 'יצירת שורה לפי מספר הקוראים
                        .Rows(index - 1)("חומש") = GetChumash(KriahView, FoundIndex, index.ToString, Eng)
                        .Rows(index - 1)("הקורא") = WeekDayNameLang(index, cLanguage.Hebrew)
                        .Rows(index - 1)("מפרק") = KriahView.Item(FoundIndex)("H" & index.ToString & "Fc").ToString 'FC. מתחיל פרק לפי מנהג אשכנז
                        .Rows(index - 1)("מפסוק") = KriahView.Item(FoundIndex)("H" & index.ToString & "Fp").ToString 'FP. מתחיל פסוק לפי מנהג אשכנז
                        .Rows(index - 1)("עד פרק") = KriahView.Item(FoundIndex)("H" & index.ToString & "Tc").ToString 'TC. מגיע עד פרק לפי מנהג אשכנז
                        .Rows(index - 1)("עד פסוק") = KriahView.Item(FoundIndex)("H" & index.ToString & "Tp").ToString 'TP. מגיע עד פסוק לפי מנהג אשכנז
                    Next
                Else
                    For index As Short = 1 To KriahCount ' לולאה לפי מספר הקוראים
                        .Rows.Add() 'יצירת שורה לפי מספר הקוראים
                        .Rows(index - 1)("הקורא") = WeekDayNameLang(index, cLanguage.Hebrew).Replace("שבת", "שביעי")
                        .Rows(index - 1)("חומש") = GetChumash(KriahView, FoundIndex, index.ToString, Eng)
                        .Rows(index - 1)("מפרק") = KriahView.Item(FoundIndex)(index.ToString & "Fc")  'FC. מתחיל פרק לפי מנהג אשכנז
                        .Rows(index - 1)("מפסוק") = KriahView.Item(FoundIndex)(index.ToString & "Fp") 'FP. מתחיל פסוק לפי מנהג אשכנז
                        .Rows(index - 1)("עד פרק") = KriahView.Item(FoundIndex)(index.ToString & "Tc")  'TC. מגיע עד פרק לפי מנהג אשכנז
                        .Rows(index - 1)("עד פסוק") = KriahView.Item(FoundIndex)(index.ToString & "Tp")  'TP. מגיע עד פסוק לפי מנהג אשכנז
                    Next
                    ' The maftir row is added only for festival days with more than three readers.
                    If IsChag And KriahCount > 3 Then
                        .Rows.Add()
                        .Rows(KriahCount)("הקורא") = "מפטיר"
                        .Rows(KriahCount)("חומש") = GetChumash(KriahView, FoundIndex, "Maftir", Eng)
                        .Rows(KriahCount)("מפרק") = KriahView.Item(FoundIndex)("MafFc")
                        .Rows(KriahCount)("מפסוק") = KriahView.Item(FoundIndex)("MafFp")
                        .Rows(KriahCount)("עד פרק") = KriahView.Item(FoundIndex)("MafTc")
                        .Rows(KriahCount)("עד פסוק") = KriahView.Item(FoundIndex)("MafTp")
                    End If

                End If 'סוף
#End Region
            End If
#End Region
        End With

        With OKRead
            If FoundIndex >= 0 Then  'נתוני מקרא טוב
                Dim ParashaOrMo As String = ChangeParashaName(ParashaSearch, Eng)
                ' The row's own reading name wins. When it is blank, the name is built from the
                ' converted portion name, with a Monday/Thursday suffix or a "פרשת" prefix.
                Dim ParashaNoun As String = KriahView.Item(FoundIndex)("קריאה").ToString.Trim

                If ParashaNoun = "" Then
                    If Monday_Thursday Then
                        ParashaNoun = ParashaOrMo & " לשני וחמישי"
                    Else
                        ParashaNoun = "פרשת " & ParashaOrMo
                    End If
                End If
                .TableName = ""
                ' The title joins date, day description, reading name and portion name with " \ "
                ' between them.
                .TableName &= LiCopy & " \ " : .TableName &= HayomYomTov & " \ " : .TableName &= ParashaNoun & " \ " : .TableName &= ParashaOrMo

            Else
                .TableName = LiCopy
            End If

            'השלמת תאים ריקים מהערך הקודם
            If .Rows.Count > 0 Then
                ' Fills blank chapter cells only (columns 2 and 4), scanning row by row from left
                ' to right and carrying the last non-blank chapter forward. For example, if a row
                ' has from chapter 12 and a blank to chapter, the to chapter becomes 12. Blank
                ' verse cells are left as they are.
                Dim StringToChange As String = .Rows(0).Item(2).ToString
                For Index As Short = 0 To .Rows.Count - 1
                    For Col As Short = 2 To 4 Step 2
                        Dim ss As String = .Rows(Index).Item(Col).ToString
                        If ss.Trim = "" Then
                            .Rows(Index).Item(Col) = StringToChange
                        Else
                            StringToChange = CType(.Rows(Index).Item(Col), String)
                        End If
                    Next
                Next
                ' With Eng set, every chapter and verse cell in columns 2 to 5 is passed through
                ' ArcGimNoElef after the blank filling above.
                If Eng Then
                    For Index As Short = 0 To .Rows.Count - 1
                        For Col As Short = 2 To 5
                            .Rows(Index)(Col) = ArcGimNoElef(.Rows(Index).Item(Col).ToString)
                        Next
                    Next

                End If
            End If
        End With
        Return OKRead

    End Function 'Keriah_Pereq_Pasuq
#End Region
#Region "פונקציות JD"


#Region "מספר הימים בחודש מסוים של שנה מסוימת"
    ''' <summary>
    ''' The base is 354 days for a common year and 384 for a leap year, plus Siman_Year. For a
    ''' Siman_Year of -1, 0 or 1 this gives 353 to 355 or 383 to 385. For example, a leap year with
    ''' 1 has 385 days.
    ''' </summary>
    Public Function YearDaysCount(ByVal Hyear As Short) As Short
        If IsLeap(Hyear) Then Return 384 + Siman_Year(Hyear) Else Return 354 + Siman_Year(Hyear)
    End Function
    Public Function HebMonthDaysCount(ByVal Hyear As Short, ByVal Hmonth As Short) As Short

        ' Static values persist across calls, so the month lengths are recomputed only when the
        ' year differs from the last one asked for.
        Static HY As Short = -9999  'השנה שחושבה לאחרונה
        Static Month(13) As Short 'מספר הימים בכל חודש של אותה שנה
        If HY <> Hyear Then
            SetNumDaysMonth(Hyear, Month)
            HY = Hyear
        End If
        Return Month(Hmonth)
    End Function
    ''' <summary>
    ''' Months are numbered from Tishrei. In a common year odd months have 30 days and even months
    ''' 29, which totals 354. In a leap year the parity shifts by one from month 6 on, so months 5
    ''' and 6 both have 30 days and the total is 384. Siman_Year then sets months 2 and 3 both to 29
    ''' for -1 or both to 30 for 1.
    ''' </summary>
    Public Sub SetNumDaysMonth(ByVal Hy As Short, ByRef MonthDaysNum() As Short)
        Dim brz As Boolean = True
        Dim S1 As Short
        Dim IsYearLeap As Boolean = IsLeap(Hy)
        If Not IsYearLeap Then
            For S1 = 1 To 12
                If S1 Mod 2 = 0 Then MonthDaysNum(S1) = 29
                If S1 Mod 2 = 1 Then MonthDaysNum(S1) = 30
            Next
            ' Month 13 is zero in a common year, so asking for month 13 returns 0 days.
            MonthDaysNum(13) = 0
        ElseIf IsYearLeap = brz Then
            For S1 = 1 To 13
                Dim ZN As Short = 0
                If S1 < 6 Then ZN = 0 Else ZN = 1
                If (S1 + ZN) Mod 2 = 0 Then MonthDaysNum(S1) = 29
                If (S1 + ZN) Mod 2 = 1 Then MonthDaysNum(S1) = 30
            Next
        End If
        Dim sym As Short = Siman_Year(Hy)
        'Tishre stays
        Select Case sym
            Case -1
                MonthDaysNum(2) = 29
                MonthDaysNum(3) = 29
            Case 1
                MonthDaysNum(2) = 30
                MonthDaysNum(3) = 30
        End Select
    End Sub
#End Region
    'היום היוליאני של ראש השנה לכל שנה עברית
    Private Sub SetJdFirstDayOfYear()
        ' Year 1 starts at 347998, and each later start is the previous start plus that year's
        ' length, for years up to 7000.
        JdFirstDayOfYear(1) = 347998
        For S1 As Short = 1 To 6999
            JdFirstDayOfYear(S1 + 1) = JdFirstDayOfYear(S1) + YearDaysCount(S1)
        Next
    End Sub

#Region "פונקציה להצגת שם הסימן של כל שנה"
    ''' <summary>
    ''' Returns three characters: the Rosh Hashana weekday letter, a letter for Siman_Year (ח, כ or
    ''' ש), and the Pesach weekday letter. The geresh marks are stripped out. Pesach is month 7 in a
    ''' common year and month 8 in a leap year, since the extra month shifts Nisan's number.
    ''' </summary>
    Public Function YearSimanString(ByVal Hy As Short) As String
        Dim brz As Boolean = True
        Dim YearSiman As Short = Siman_Year(Hy)
        Dim YearSimanZ As String = ""
        Select Case YearSiman
            Case -1 : YearSimanZ = "ח" 'חסרה
            Case 0 : YearSimanZ = "כ" 'כסדרה
            Case 1 : YearSimanZ = "ש" 'שלמה
        End Select

        'היום בשבוע של ראש השנה
        Dim RoshHashanaDay As Short = JdToDay(HebDateToJd(HebrewDate(Hy, 1, 1, 12), 0), 0)
        Dim PesachDay As Short

        Dim IsYearLeap As Boolean = IsLeap(Hy)
        If Not IsYearLeap Then
            PesachDay = JdToDay(HebDateToJd(HebrewDate(Hy, 7, 15, 12), 0), 0) 'היום בשבוע של פסח
        ElseIf IsYearLeap = brz Then
            PesachDay = JdToDay(HebDateToJd(HebrewDate(Hy, 8, 15, 12), 0), 0) 'היום בשבוע של פסח
        End If
        Return (Gim(RoshHashanaDay, True) & YearSimanZ & Gim(PesachDay, True)).Replace("׳", "")
    End Function
#End Region

    ''' <summary>
    ''' Clamps the input, shifts it by the time zone, estimates the year, and corrects the estimate
    ''' downward against JdFirstDayOfYear. It then subtracts whole month lengths to find the month
    ''' and day. DayOfWeek uses the original, unclamped and unshifted JD.
    ''' </summary>
    Public Function JdToHebDate(ByVal JD As Double, ByVal TimeZone As Single) As CSS.Hebrew_Date
        If JdFirstDayOfYear(1) = 0 Then SetJdFirstDayOfYear()
        Dim OutDate As CSS.Hebrew_Date
        Dim JdF As Double = JD
        'גבולות הטווח המותר
        Dim JdOfSiman_rosh_Zman As Double = 2540000
        Dim JdOfShmi_Rosh_Zman As Double = 347997.5
        ' An input outside the range is moved to the nearest boundary, so it returns a boundary
        ' date instead of failing.
        If JD >= JdOfSiman_rosh_Zman Then JD = JdOfSiman_rosh_Zman
        If JD < JdOfShmi_Rosh_Zman Then JD = JdOfShmi_Rosh_Zman
        Dim OrderDaysOfYear As Integer
        Dim DaysInYear, YearStart As Double
        Dim S2 As Short
        Dim YearMonthsDays(13) As Short
        Dim PF As Integer 'סך הימים שעברו עד תחילת החודש
        JD += TimeZone / 24
        OutDate.Hours = (Fnw1(JD + 0.5) * 24)
        ' Adding 0.5 moves the day change from noon to midnight. The count is in days since the
        ' start of year 1.
        OrderDaysOfYear = CInt(Int(JD + 0.5)) - 347998 'ימים שעברו מתחילת המניין
        DaysInYear = 365.2422118946605
        ' The estimate deliberately runs high, and the loop below steps it back. For example, day
        ' 0 gives an estimate of year 2, whose start is after day 0, so the loop steps back to
        ' year 1, which starts at 0.
        OutDate.Year = CType(CInt(OrderDaysOfYear / DaysInYear) + 2, Short)
        YearStart = JdFirstDayOfYear(OutDate.Year) - 347998
        While OrderDaysOfYear < YearStart
            OutDate.Year += -1 : YearStart = JdFirstDayOfYear(OutDate.Year) - 347998
        End While
        SetNumDaysMonth(OutDate.Year, YearMonthsDays)
        PF = CType(YearStart, Integer)
        Dim ScanMonths As Short = 12
        If IsLeap(OutDate.Year) = True Then ScanMonths = 13
        For S2 = 1 To ScanMonths
            ' The month is the first one whose end lies past the day count. PF then holds the days
            ' before that month, which gives Day = OrderDaysOfYear - PF + 1.
            OutDate.Month = S2 : If OrderDaysOfYear < (PF + YearMonthsDays(S2)) Then Exit For Else PF += YearMonthsDays(S2)
        Next
        OutDate.Day = OrderDaysOfYear - PF + 1
        OutDate.DayOfWeek = JdToDay(JdF, TimeZone)
        Return OutDate
    End Function

    Public Sub NJDTHD(ByVal JD As Double, ByVal TimeZone As Single, ByVal Summer As Short, ByRef Hy As Short, ByRef Hm As Short, ByRef Hd As Short, ByRef Hrs As Double)
        ' This sentinel value returns without touching the ByRef outputs, so they keep whatever
        ' the caller passed in.
        If JD = 1.0E+50 Then Exit Sub
        ' Summer is added to the time zone as extra hours.
        Dim TBH As CSS.Hebrew_Date = JdToHebDate(JD, TimeZone + Summer)
        Hy = TBH.Year : Hm = TBH.Month : Hd = TBH.Day : Hrs = TBH.Hours
    End Sub
#Region "המרת תאריך עברי ליום יוליאני"
    ''' <summary>
    ''' Adds the year start, the lengths of the earlier months and Day - 1, then the hour offset
    ''' from noon. It is the inverse of JdToHebDate for dates inside its range.
    ''' </summary>
    Public Function HebDateToJd(ByVal HebDate As CSS.Hebrew_Date, ByVal TimeZone As Single) As Double
        If JdFirstDayOfYear(1) = 0 Then SetJdFirstDayOfYear()
        Dim JD As Double
        JD = JdFirstDayOfYear(HebDate.Year)
        Dim S2 As Short
        Dim YearMonthsDays(13) As Short
        SetNumDaysMonth(HebDate.Year, YearMonthsDays)
        For S2 = 1 To HebDate.Month - 1
            JD += YearMonthsDays(S2)
        Next
        JD += HebDate.Day - 1
        ' Reverses the time-zone shift that JdToHebDate adds. With Hours 12 and TimeZone 0 nothing
        ' is added.
        JD += (HebDate.Hours - 12 - TimeZone) / 24 'היום היוליאני מתחיל בצהריים
        Return JD
    End Function
    Public Function HebDateToDate(ByVal HebDate As CSS.Hebrew_Date, ByVal TimeZone As Single) As Date
        ' The same TimeZone is passed to both steps so that the two shifts match.
        Return JdToDate(HebDateToJd(HebDate, TimeZone), TimeZone)
    End Function
#End Region
#End Region

End Module
