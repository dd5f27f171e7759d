' Works out the weekly Torah reading and its haftara for a Hebrew date from text tables embedded
' as resources. Parasha and SpecialHaftaraOrMaftir share one lookup scheme: the row is the
' zero-based week of the Hebrew year from WeekNumberHeb, and the column is the year's
' YearSimanString plus a common-year or leap-year suffix. HaftaraString takes the names those two
' produce, or a holiday name, and looks them up in a second table sorted by the Parasha column.
' Each table is loaded on first use into a Static local and reused for the rest of the process.
' When Password_Is_True is False, Parasha and HaftaraString return short placeholder text instead.
Partial Public Module ModHebDate

    Function ParashaEng(ByVal Hdate As CSS.Hebrew_Date, ByVal Chool As Boolean) As String
        ' The Hebrew name is looked up first and converted afterwards, because the special-reading
        ' check below compares against the Hebrew values in the table.
        Dim Sparasha As String = ParashaNoAddition(Hdate, Chool, cLanguage.Hebrew)
        Dim SpecialHaftara As String = SpecialHaftaraOrMaftir(Hdate, Chool, "מפטיר")

        Sparasha = ChangeParashaName(Sparasha, True)
        ' Only the listed maftir values add an English suffix; an empty or unlisted value leaves
        ' the name unchanged.
        Select Case SpecialHaftara
            Case "פרשת שקלים"
                Sparasha &= "/Shekalim"
            Case "פרשת זכור"
                Sparasha &= "/Zachor"
            Case "פרשת פרה"
                Sparasha &= "/Parah"
            Case "פרשת החודש"
                Sparasha &= "/Hachodesh"
            Case "שבת הגדול"
                Sparasha &= "/Hagadol"
            Case "שובה"
                Sparasha &= "/Shuvah"
        End Select

        ParashaEng = Sparasha
    End Function

    Function WeekNumberHeb(ByVal MyHebDate As CSS.Hebrew_Date) As Short
        ' Day 1 of month 1 at hour 12 is the start of the count; the same hour is used for the
        ' target date so that the two day numbers differ by whole days.
        Dim HebFirstJD As Integer = CInt(HebDateToJd(HebrewDate(MyHebDate.Year, 1, 1, 12), 0))

        Dim DayOfWeekNumf As Short = ModCivilDate.JdToDay(HebFirstJD, 0)
        Dim JDDate As Integer = CInt(HebDateToJd(HebrewDate(MyHebDate.Year, MyHebDate.Month, MyHebDate.Day, 12), 0))
        ' The weekday number of day one shifts the count so that weeks break on the weekday
        ' boundary. For example, with a weekday number of 3 and a date 10 days after day one,
        ' 10+3-1=12, Int(12/7)=1, so the result is week 2.
        Dim nDaysAfterFirst As Short = CShort(JDDate - HebFirstJD + DayOfWeekNumf - 1)
        WeekNumberHeb = CShort(Int(nDaysAfterFirst / 7) + 1)
    End Function
    Function DayOfHebYear(ByVal SelHebDate As CSS.Hebrew_Date, ByVal nTimeZone As Single) As Short
        Dim JDDate As Double = HebDateToJd(SelHebDate, nTimeZone)
        ' The selected date's hour is reused so that the difference between the two Julian days is
        ' a whole number of days, and day 1/1 gives 1.
        Dim FirstMonthJday As Double = HebDateToJd(HebrewDate(SelHebDate.Year, 1, 1, SelHebDate.Hours), nTimeZone)
        DayOfHebYear = CShort(CInt(1 + JDDate - FirstMonthJday).ToString)
    End Function

    Function HaftaraString(ByVal MyHebDate As CSS.Hebrew_Date, ByVal SelMinhag As String, ByVal Chool As Boolean, ByVal TextLanguage As Byte, Optional ByVal AddPsukim As Boolean = False) As String

        If (Password_Is_True = False) Then
            Return "Haft"
        End If
        ' These Static locals keep the table and its sorted view across calls, so the resource is
        ' parsed only once.
        Static HaftaraTable As DataTable
        Static HaftaraView As DataView
        If HaftaraTable Is Nothing Then
            HaftaraTable = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.Parashot_Data1)
            HaftaraView = HaftaraTable.DefaultView
            ' The sort on Parasha is required, because DataView.Find searches the sort key and
            ' returns -1 when nothing matches.
            HaftaraView.Sort = "Parasha"
        End If

        Dim Haf As String = ""
        Dim ParashaName As String = (Parasha(MyHebDate, Chool))
        Dim RowIdx As Short
        Dim SpecialHaftara As String = SpecialHaftaraOrMaftir(MyHebDate, Chool, "הפטרה")
        ' Double spaces are collapsed so the special name can match a key in the Parasha column.
        SpecialHaftara = SpecialHaftara.Replace("  ", " ")
        If SpecialHaftara <> "" Then
            RowIdx = CShort(HaftaraView.Find(SpecialHaftara))
            ' A special haftara that has no row of its own falls back to the week's regular
            ' parasha.
            If RowIdx = -1 Then RowIdx = CShort(HaftaraView.Find(ParashaName))
        Else
            RowIdx = CShort(HaftaraView.Find(ParashaName))
        End If

        Dim Hname As String = HagNameByDate(MyHebDate, Chool)

        If Hname <> "אין" Then
            ' A holiday name replaces whatever row was chosen above, even if that name is not
            ' found. A row index of -1 then makes the indexing below throw, and the Catch returns
            ' "".
            RowIdx = CShort(HaftaraView.Find(Hname))
        End If

        Try

            Select Case SelMinhag
                Case "אשכנזים", "Askenazim", "Ashknaz"
                    Select Case TextLanguage
                        Case cLanguage.Hebrew
                            Haf = Trim(HaftaraView(RowIdx)("Haftara Ashknaz").ToString)
                        Case Else
                            Haf = Trim(HaftaraView(RowIdx)("Haftara Ashknaz Eng").ToString)
                    End Select
                Case "ספרדים", "תימנים", "Sefaradim", "Temanim"

                    ' An "=" in the Sephardi column means the Ashkenazi reading applies, so the
                    ' Ashkenazi column is read in the requested language.
                    If Trim(HaftaraView(RowIdx)("Haftara Sepharad").ToString) = "=" Then
                        Select Case TextLanguage
                            Case cLanguage.Hebrew
                                Haf = Trim(HaftaraView(RowIdx)("Haftara Ashknaz").ToString)

                            Case Else
                                Haf = Trim(HaftaraView(RowIdx)("Haftara Ashknaz Eng").ToString)
                        End Select
                    Else
                        Select Case TextLanguage
                            Case cLanguage.Hebrew
                                Haf = Trim(HaftaraView(RowIdx)("Haftara Sepharad").ToString)
                            Case Else
                                Haf = Trim(HaftaraView(RowIdx)("Haftara Sepharad Eng").ToString)
                        End Select

                    End If

                Case "חבדים", "Chabadim"

                    ' The Chabad columns are read with no language check, so any language gets the
                    ' Hebrew text.
                    If Trim(HaftaraView(RowIdx)("Haftara Chabad").ToString) = "=" Then
                        Haf = Trim(HaftaraView(RowIdx)("Haftara Ashknaz").ToString)
                    Else
                        Haf = Trim(HaftaraView(RowIdx)("Haftara Chabad").ToString)
                    End If
                Case Else
                    Haf = ""
            End Select

            ' Verse references are added only to a non-empty Hebrew result. The Chabad case adds
            ' nothing.
            If (Haf <> "") And (AddPsukim = True) And (TextLanguage = cLanguage.Hebrew) Then
                Select Case SelMinhag
                    Case "אשכנזים", "Askenazim", "Ashknaz"
                        Haf = Haf & " " & Trim(HaftaraView(RowIdx)("Pasuq Ashknaz").ToString)
                    Case "ספרדים", "תימנים", "Sefaradim", "Temanim"
                        If Trim(HaftaraView(RowIdx)("Haftara Sepharad").ToString) = "=" Then
                            Haf = Haf & " " & Trim(HaftaraView(RowIdx)("Pasuq Ashknaz").ToString)
                        Else
                            Haf = Haf & " " & Trim(HaftaraView(RowIdx)("Pasuq Sepharad").ToString)
                        End If
                    Case "חבדים", "Chabadim"
                End Select
            End If

            Return Haf

        Catch ex As Exception
            ' Any failure yields "", and a message box appears only when ShowMsgBox is set.
            If ShowMsgBox Then
                MsgBox("Function HaftaraByHagOrShabatName" & vbCrLf _
                       & ex.Message)
            End If
            HaftaraString = ""
        End Try


    End Function

    Public Function Parasha(ByVal MyHebDate As CSS.Hebrew_Date, ByVal Chool As Boolean, Optional ByVal Temani As Boolean = False) As String

        Const LEAP As Boolean = True

        If (Password_Is_True = False) Then
            Return "P-P"
        End If

        Static ParashotTable As DataTable

        If ParashotTable Is Nothing Then
            ParashotTable = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.Parashot_14_Kinds1)
        End If

        ' WeekNumberHeb starts counting at 1, but table rows start at 0.
        Dim WeekNum As Short = CShort(WeekNumberHeb(MyHebDate) - 1)

        Dim Simanstr As String = YearSimanString(MyHebDate.Year)
        Dim IsYearLeap As Boolean = IsLeap(MyHebDate.Year)
        If IsYearLeap = False Then
            Simanstr = Simanstr & " פשוטה"
        Else
            ' The column key is the year signature plus a common-year or leap-year suffix, and the
            ' table must have a column with that exact name.
            If IsYearLeap = LEAP Then Simanstr = Simanstr & " מעוברת"
        End If

        Parasha = CStr(ParashotTable.Rows(CInt(WeekNum))(Simanstr))

        If Temani Then
            Dim ShiftReadings As Boolean = False
            Dim YearIsLeap As Boolean = IsLeap((MyHebDate.Year))
            ' Temani shifting applies in every common year, and in a leap year only for the three
            ' signatures listed below.
            If YearIsLeap = False Then
                ShiftReadings = True
            Else
                If YearIsLeap = LEAP Then
                    Select Case YearSimanString(MyHebDate.Year)
                        Case "זשה", "זחג", "בחה"
                            ShiftReadings = True
                        Case Else
                    End Select

                End If
            End If

            If ShiftReadings Then
                ' Each shifted name moves one reading later. For example, a table value of "בלק"
                ' becomes "פינחס", and names not listed stay as they are.
                Select Case Parasha
                    Case "חוקת"
                        Parasha = "חוקת בלק"
                    Case "בלק"
                        Parasha = "פינחס"
                    Case "פינחס"
                        Parasha = "מטות"
                    Case "מטות מסעי"
                        Parasha = "מסעי"
                End Select
            End If

        End If

        If Chool = True Then
            ' The diaspora column uses the same key with a suffix and overrides the name only when
            ' it holds text. An empty cell keeps the name chosen so far, including any Temani
            ' shift.
            Dim ChoolParasha As String = ParashotTable.Rows(CInt(WeekNum))(Simanstr & " חו״ל").ToString
            If ChoolParasha.Trim <> "" Then Parasha = ChoolParasha
        End If
        Parasha = Parasha.Trim

    End Function

    Function SpecialHaftaraOrMaftir(ByVal MyHebDate As CSS.Hebrew_Date, ByVal Chool As Boolean, _
                                    ByVal HaftaraOrMaftir As String) As String

        Const LEAP As Boolean = True

        ' This is a separate Static copy of the same resource that Parasha loads.
        Static SpecialTable As DataTable

        If SpecialTable Is Nothing Then
            SpecialTable = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.Parashot_14_Kinds1)
        End If

        Dim WeekNum As Short = CShort(WeekNumberHeb(MyHebDate) - 1)

        Dim Simanstr As String = YearSimanString(MyHebDate.Year)
        Dim IsYearLeap As Boolean = IsLeap(MyHebDate.Year)
        If IsYearLeap = False Then
            Simanstr = Simanstr & " פשוטה"
        Else
            If IsYearLeap = LEAP Then Simanstr = Simanstr & " מעוברת"
        End If

        ' The caller's word, "הפטרה" or "מפטיר", picks which special-reading column is read for
        ' the week. An empty cell gives "".
        SpecialHaftaraOrMaftir = SpecialTable.Rows(CInt(WeekNum))(Simanstr & " " & HaftaraOrMaftir).ToString.Trim
    End Function


End Module
