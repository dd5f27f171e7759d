' Computes zmanim as Julian days from a table whose rows each describe a base time, plus fixed
' minutes, plus a share of the span between a start time and an end time. CalculateZmanim walks
' the displayed rows, shifts the date for weekday-bound or earliest-of-week rows, and calls
' CalculateZmanFun for each one. CalculateZmanFun parses the row's three slash-separated BaseTime
' strings, resolves each through CalcBaseTime, adds the offsets and applies the day filter.
' CalcBaseTime selects on the English type constant and uses rise, set and transit routines,
' lookup tables, or recursion onto sunrise and sunset. The same code also builds, loads, migrates
' and saves zmanim tables and resolves places, keeping parsed lookup tables and a place view
' cached in module state.
Imports System.Text.RegularExpressions
Imports System.IO
Imports Zmanim_Info_2016.CSS
Imports Microsoft.Office.Interop

Partial Public Module ModCalculateZmanim
    ''' <summary>
    ''' Set to False after a table is opened or saved. When it is True at save time, AcceptChanges
    ''' runs before the table is written.
    ''' </summary>
    Public ZmanimTableChangedDll As Boolean
    Public SelBaseTime As BaseTime

#Region "English"
    ''' <summary>
    ''' The Type field stored in BaseTime strings holds these exact texts.
    ''' Convert_String_To_BaseTime and CalcBaseTime select on them, so changing a text stops saved
    ''' tables from matching their case.
    ''' </summary>
    Public Const Av_Dawn As String = "Dawn"
    Public Const Av_Dawn_Relative_Mintues As String = "Dawn as Relative Mintues"
    Public Const Av_Dawn_Fixed_Minutes As String = "Dawn as Fixed Minutes"
    Public Const Av_Dawn_Minutes_as_Degrees As String = "Dawn Minutes as Degrees"
    Public Const Av_Midday As String = "Midday"
    Public Const Av_MeanMidday As String = "Mean Midday"
    Public Const Av_NextMidnight As String = "Next Midnight"
    Public Const Av_LastMidnight As String = "Last Midnight"
    Public Const Av_FixedMinutes_After_Midnight As String = "Fixed Minutes After Midnight"
    Public Const Av_SpecialSunrise As String = "SpecialSunrise"
    Public Const Av_SpecialSunSet As String = "SpecialSunset"
    Public Const Av_RealSunrise As String = "Real Sunrise"
    Public Const Av_RealSunset As String = "Real Sunset"
    Public Const Av_Sunset As String = "Sunset"
    Public Const Av_Yesterday_Sunset As String = "Yesterday Sunset"
    Public Const Av_Sunrise As String = "Sunrise"
    Public Const Av_System_Time As String = "System Time"
    ''' <summary>
    ''' The identifier contains non-ASCII characters and must be typed exactly as written here
    ''' wherever it is used.
    ''' </summary>
    Public Const Av_Nightfall8٠5º As String = "Nightfall 8.5"
    Public Const Av_Nightfall_Relative_Minutes As String = "Nightfall as Relative Minutes"
    Public Const Av_Nightfall As String = "Nightfall"
    Public Const Av_Nightfall_Fixed_Minutes As String = "Nightfall as Fixed Minutes"
    Public Const Av_Nightfall_Minutes_as_Degrees As String = "Nightfall Minutes as Degrees"
    Public Const Av_RavDebelitski As String = "RavDebelitski"
    Public Const Av_Tokatzinski_Alot As String = "Tokatzinski Alot"
    Public Const Av_Tokatzinski_Sunrise As String = "Tokatzinski Sunrise"
    Public Const Av_Tokatzinski_KS As String = "Tokatzinski KS"
    Public Const Av_Tokatzinski_Mincha As String = "Tokatzinski Mincha"
    Public Const Av_Tokatzinski_Sunset As String = "Tokatzinski Sunset"
    Public Const Av_Tokatzinski_Shabat_End As String = "Tokatzinski Shabat End"


#End Region
#Region "Hebrew"
    ''' <summary>
    ''' These are the display counterparts of the English constants, paired one to one in
    ''' Convert_Eng_Type_To_Heb_Type. Convert_String_To_BaseTime matches only the English texts, so
    ''' a string holding one of these reaches its Case Else branch.
    ''' </summary>
    Public Const Heb_Dawn As String = "עה״ש במעלות"
    Public Const Heb_Dawn_Relative_Mintues As String = "עה״ש בדקות זמניות"
    Public Const Heb_Dawn_Fixed_Minutes As String = "עה״ש בדקות קבועות"
    Public Const Heb_Dawn_Minutes_as_Degrees As String = "עה״ש בדקות מתורגם למעלות"
    Public Const Heb_Midday As String = "חצות היום"
    Public Const Heb_MeanMidday As String = "חצות היום הממוצע"
    Public Const Heb_NextMidnight As String = "חצות הלילה הבא"
    Public Const Heb_LastMidnight As String = "חצות ליל שעבר"
    Public Const Heb_FixedMinutes_After_Midnight As String = "מספר דקות קבוע אחר חצות"
    Public Const Heb_RealSunrise As String = "זריחה נראית"
    Public Const Heb_RealSunset As String = "שקיעה נראית"
    Public Const Heb_Sunset As String = "שקיעה"
    Public Const Heb_RavDebelitski As String = "הרב דבליצקי"
    Public Const Heb_Yesterday_Sunset As String = "שקיעת אמש"
    Public Const Heb_Sunrise As String = "זריחה"
    Public Const Heb_Tk_Alot As String = "טוקצינסקי עה״ש"
    Public Const Heb_Tk_Sunrise As String = "טוקצינסקי זריחה"
    Public Const Heb_Tk_KS As String = "טוקצינסקי ק״ש"
    Public Const Heb_Tk_Mincha As String = "טוקצינסקי מנחה"
    Public Const Heb_Tk_Sunset As String = "טוקצינסקי שקיעה"
    Public Const Heb_Tk_Motz As String = "טוקצינסקי מוצ״ש"
    Public Const Heb_SystemTime As String = "זמן מערכת"
    Public Const Heb_SpecialSunRise As String = "זריחה מיוחדת"
    Public Const Heb_SpecialSunSet As String = "שקיעה מיוחדת"
    Public Const Heb_Nightfall8٠5º As String = "צה״כ 8.5"
    Public Const Heb_Nightfall_Relative_Minutes As String = "צה״כ בדקות זמניות"
    Public Const Heb_Nightfall As String = "צה״כ במעלות"
    Public Const Heb_Nightfall_Fixed_Minutes As String = "צה״כ בדקות קבועות"
    Public Const Heb_Nightfall_Minutes_as_Degrees As String = "צה״כ בדקות מתורגם למעלות"
#End Region

    ''' <summary>
    ''' Replaces the hour of the local Hebrew date with the time modLuchotChay tabulates for this
    ''' place, region and date, then converts back to a Julian day. Spaces in HebName become
    ''' underscores to form the lookup key. The summer offset is added to the table value. Sunset
    ''' values are read as hours after noon, so 12 is added. Example: a table value of 6.5 hours
    ''' with nSummer 1 gives 6.5 + 1 + 12 = 19.5 local hours.
    ''' </summary>
    Function LuchotChay_Sunrise_or_sunset(ByVal TP As PlaceProperties, ByVal JD As Double,
                                 SunMode As String) As Double
        Dim Hd As Hebrew_Date
        Hd = JdToHebDate(JD, TP.nTimeZone + TP.nSummer)
        Hd.Hours = modLuchotChay.GetLuchotChayTimeSpan(TP.HebName.Replace(" ", "_"), TP.sRegion, SunMode, Hd.Year, Hd.Month, Hd.Day).TotalHours + TP.nSummer
        If SunMode = Av_Sunset Then
            Hd.Hours += 12
        End If
        Return HebDateToJd(Hd, TP.nTimeZone + TP.nSummer)
    End Function

#Region "Calculate tokasinsky"
    ''' <summary>
    ''' Holds the parsed azimuth table and the string it was built from. The string is parsed again
    ''' only when a call passes a different string.
    ''' </summary>
    Private dtReal_Sunrise_Diff As DataTable
    Private stReal_Sunrise_Diff As String

    ''' <summary>
    ''' Looks up a correction in seconds, keyed by azimuth, from a space-separated "azimuth=seconds"
    ''' string, and returns it as a fraction of a day. An empty or Nothing string, a missing column
    ''' or a failed lookup all give 0. Example: azimuth 97.3 gives CInt(194.6) = 195, so the column
    ''' is 97.5. A stored value of 120 returns 120 / 3600 / 24 ≈ 0.001389 days.
    ''' </summary>
    Public Function Real_Sunrise_Diff(ByVal Str As String, ByVal Azimuth As Double) As Double

        If Str Is Nothing Then
            Return 0

        ElseIf Str = "" Then
            Return 0
        End If

        If Str <> stReal_Sunrise_Diff Then
            dtReal_Sunrise_Diff = Convert_String_Azimuth_a_Diff_to_Dt(Str)
        End If

        Dim Az As String

        ' Rounds to the nearest half degree so the value matches a column name. CInt rounds halves
        ' to even, so 97.25 becomes CInt(194.5) = 194, which gives 97.
        Azimuth = CInt(Azimuth * 2) / 2

        Az = (Azimuth).ToString

        ' Records the string the cached table now represents, so the next call with the same
        ' string skips parsing.
        stReal_Sunrise_Diff = Str
        Dim Seconds As Integer
        Try
            ' Val reads only a leading number, so an empty cell gives 0 seconds. CInt drops any
            ' fraction of a second.
            Seconds = CInt(Val(dtReal_Sunrise_Diff.Rows(0)(Az)))
            Return Seconds / 3600 / 24
        Catch ex As Exception
            Return 0

        End Try

    End Function

    Private stReal_Sunset_Diff As String
    Public Function Real_sunset_Diff(ByVal Str As String, ByVal Azimuth As Double) As Double
        ' Performs the same lookup as Real_Sunrise_Diff, but keeps the table in a Static local
        ' that is first built from the string of the first call. After that, the table is rebuilt
        ' whenever the string differs from stReal_Sunset_Diff.
        Static dtReal_sunset_Diff As DataTable = Convert_String_Azimuth_a_Diff_to_Dt(Str)

        If Str Is Nothing Then
            Return 0

        ElseIf Str = "" Then
            Return 0
        End If

        If Str <> stReal_Sunset_Diff Then
            dtReal_sunset_Diff = Convert_String_Azimuth_a_Diff_to_Dt(Str)
        End If

        Dim Az As String

        Azimuth = CInt(Azimuth * 2) / 2

        Az = (Azimuth).ToString

        stReal_Sunset_Diff = Str
        Try
            ' No CInt is applied here, so fractional seconds in the table are kept.
            Return Val(dtReal_sunset_Diff.Rows(0)(Az)) / 3600 / 24
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Performs the inverse of Convert_String_Azimuth_a_Diff_to_Dt. It writes each column of row 0
    ''' as "name=value" and separates the pairs with single spaces, with no trailing space. Example:
    ''' columns 90 and 90.5 holding 30 and 45 give "90=30 90.5=45". The table needs at least one
    ''' row.
    ''' </summary>
    Public Function Convert_Dt_Azimuth_a_Diff_To_String(ByVal dt As DataTable) As String
        Dim Str As String = ""

        For n As Int16 = 0 To dt.Columns.Count - 1
            Str += dt.Columns(n).ColumnName + "=" + dt.Rows(0)(n)
            If n < dt.Columns.Count - 1 Then Str &= " "
        Next
        Return Str
    End Function

    ''' <summary>
    ''' Split with no delimiter splits on spaces. Each token becomes a column of a single-row table.
    ''' A token without "=" creates a column with no value. Two tokens with the same name make
    ''' Columns.Add throw DuplicateNameException.
    ''' </summary>
    Public Function Convert_String_Azimuth_a_Diff_to_Dt(ByVal Str As String) As DataTable
        If Str = "" Or Str Is Nothing Then Return Nothing

        Dim StrArr() As String
        StrArr = Split(Str)

        Dim dt As New DataTable
        dt.Rows.Add()
        For n As Int16 = 0 To StrArr.Length - 1
            Dim st() As String = Split(StrArr(n), "=")
            dt.Columns.Add(st(0))
            If st.Length = 2 Then
                dt.Rows(0)(st(0)) = st(1)
            End If
        Next
        Return dt
    End Function
#End Region

    ''' <summary>
    ''' Fills UTtimeArr(i) for every row whose ZmanDisplay is True, and leaves the entries of hidden
    ''' rows unchanged. AddDays moves JD to the day of the current week that a row is tied to, using
    ''' the same 1–7 numbering as the Zman_ weekday codes. Example: with today = 3, Zman_Erev_Shabat
    ''' gives AddDays = 3 and Zman_Last_Shabat gives AddDays = -3.
    ''' </summary>
    Sub CalculateZmanim(JD As Double, ByRef dtZmanim As DataTable, ByVal MasterPlace As PlaceProperties,
                        ByVal dtLocations As DataTable,
                        Optional ByVal Sel_Zman As Int16 = -1)

        Try
            ' Without a valid password nothing is computed, and UTtimeArr keeps its earlier
            ' values.
            If Password_Is_True = False Then Exit Sub
            Dim i As Int16, SelectZman_Low_range As Int16, SelectZman_High_range As Int16

            If Sel_Zman = -1 Then
                SelectZman_Low_range = 0
                SelectZman_High_range = dtZmanim.Rows.Count - 1
            Else
                SelectZman_Low_range = Sel_Zman
                SelectZman_High_range = Sel_Zman
            End If

            ' This is the weekday number that every Special_Day offset below is measured from.
            Dim today As Int16 = JdToDay(JD, MasterPlace.nTimeZone + MasterPlace.nSummer)


            Dim AddDays As Int16 = 0
            For i = 0 To dtZmanim.Rows.Count - 1
                AddDays = 0
                Dim dr As DataRow
                dr = dtZmanim.Rows(i)

                If dr("ZmanDisplay") = True Then

                    If dr("Earliest") = False Then
                        ' Val of an empty or DBNull cell gives 0, which is Zman_None, so such rows
                        ' are computed for JD itself.
                        Dim iSpecial_Day As Byte = CByte(Val(dr("Special_Day").ToString))
                        Select Case iSpecial_Day

                            Case Zman_None
                            Case Zman_Sunday, Zman_Monday, Zman_Tuesday, Zman_Wednesday,
                                                           Zman_Thursday
                                ' A weekday earlier in the week gives a negative shift. Example:
                                ' today 5 with Zman_Monday (2) gives AddDays = -3.
                                AddDays = iSpecial_Day - today
                            Case Zman_Erev_Shabat
                                AddDays = CShort(6 - today)
                            Case Zman_Shabat
                                AddDays = CShort(7 - today)
                            Case Zman_Last_Shabat
                                AddDays = -today

                            ' Day 7 steps back one day and day 6 stays on the same day. Any other
                            ' day scans forward to day 6 for the first day Is_Candle_Light_Day
                            ' accepts. If no day qualifies, AddDays stays 0.
                            Case Zman_NextYomHadlaka
                                Select Case today
                                    Case 7
                                        AddDays = -1

                                    Case 6
                                        AddDays = 0

                                    Case Else
                                        For j As Int16 = today To 6
                                            If Is_Candle_Light_Day(JdToCivilDate(JD + j - today, MasterPlace.nTimeZone + MasterPlace.nSummer),
                                                   IsChool(MasterPlace), MasterPlace.nTimeZone + MasterPlace.nSummer) Then

                                                AddDays = j - today
                                                Exit For
                                            End If
                                        Next

                                End Select


                            ' Scans from today through day 7 for the first day Is_Motzae_Day
                            ' accepts. If no day qualifies, AddDays stays 0.
                            Case Zman_NextMotzae
                                For j As Int16 = today To 7
                                    If Is_Motzae_Day(JdToCivilDate(JD + j - today, MasterPlace.nTimeZone + MasterPlace.nSummer),
                                               IsChool(MasterPlace), MasterPlace.nTimeZone + MasterPlace.nSummer) Then
                                        AddDays = j - today
                                        Exit For
                                    End If
                                Next
                        End Select

                        ' AddDays is passed on so the day filter in CalculateZmanFun can still
                        ' check the original date when FilterByRealZman is off.
                        UTtimeArr(i) = CalculateZmanFun(JD + AddDays, i, dtZmanim, MasterPlace, dtLocations, AddDays)
                    Else
                        ' Earliest zman
                        Dim CurVal As Double = 1E+20
                        ' MinVal and CurVal start at a value larger than any Julian day, so the
                        ' first computed day always replaces it.
                        Dim MinVal As Double = 1E+20
                        Dim indexMin As Int16 = 1
                        ' Computes the row for each day 1..7 of the current week with the day
                        ' filter off (AllwaysShow). It subtracts j - 1 so every result lands on
                        ' day 1's date and only the times of day are compared. Example: day 1 at
                        ' base + 0.32 and day 3 at base + 2.30 give 0.32 against 0.30, so day 3
                        ' wins. The strict < keeps the earlier day on a tie.
                        For j As Int16 = 1 To 7
                            CurVal = CalculateZmanFun(JD + j - today, i, dtZmanim, MasterPlace, dtLocations, 0, True) -
                                  j + 1
                            If CurVal < MinVal Then
                                MinVal = CurVal
                                indexMin = j
                            End If
                        Next
                        ' Recomputes the chosen day with the day filter on, so a filtered-out day
                        ' can still return JdNoView.
                        AddDays = indexMin - today
                        UTtimeArr(i) = CalculateZmanFun(JD + AddDays, i, dtZmanim, MasterPlace, dtLocations, AddDays)
                    End If

                    ' check earliest second zman
                    If i > 0 Then
                        ' Two adjacent rows with the same ZmanName and Hebrew form a pair. The
                        ' earlier row is recomputed with this row's AddDays. A name containing "-"
                        ' caps this row at the earlier row's time; any other name raises it to at
                        ' least that time. Example: 5:10 and 5:20 with "-" give 5:10 for both. The
                        ' pair must sit in consecutive rows.
                        If (dr("ZmanName") = dtZmanim.Rows(i - 1)("ZmanName")) And (dr("Hebrew").ToString =
                                 dtZmanim.Rows(i - 1)("Hebrew").ToString) Then
                            Dim EngName As String = CStr(dr("ZmanName"))
                            UTtimeArr(i - 1) = CalculateZmanFun(JD + AddDays, CShort(i - 1), dtZmanim, MasterPlace, dtLocations, AddDays)
                            If dr("ZmanName").ToString.Contains("-") Then
                                If UTtimeArr(i) > UTtimeArr(i - 1) Then UTtimeArr(i) = UTtimeArr(i - 1)
                            Else
                                If UTtimeArr(i) < UTtimeArr(i - 1) Then UTtimeArr(i) = UTtimeArr(i - 1)
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' An exception leaves the loop, so rows after the failing one keep their earlier
            ' UTtimeArr values.
            If ShowMsgBox Then MsgBox(ex.StackTrace & vbCrLf & ex.Message & vbCrLf & "Calculate Zmanim")
        End Try

    End Sub


    ''' <summary>
    ''' Returns the largest numeric ID, or 0 for an empty table. Val reads only a leading number, so
    ''' IDs "0003" and "0010" give 10, and a non-numeric ID counts as 0.
    ''' </summary>
    Function GetMaxID(Dt As DataTable) As Int32
        Dim iMax As Int32 = 0
        For i As Int16 = 0 To CShort(Dt.Rows.Count) - 1
            Dim Num As Int32 = CInt(Val(Dt.Rows(i)("ID").ToString))
            If Num > iMax Then iMax = Num
        Next
        Return iMax
    End Function

    ''' <summary>
    ''' Builds a row with default values but does not add it to Dt; the caller must add it. The ID
    ''' is one more than the current maximum in the "0000" format, so a maximum of 10 gives "0011".
    ''' The base time is sunrise, and both the start and end times are midday. Any error is
    ''' swallowed, and the row is returned as filled so far.
    ''' </summary>
    Function GetDefaultZmanimRow(Dt As DataTable, Chool As Boolean) As DataRow
        Dim newRow As DataRow
        newRow = Dt.NewRow
        Try
            With newRow
                .Item("ZmanName") = "New Zman"
                Dim Imax As Int32 = GetMaxID(Dt)

                .Item("ID") = Format(Imax + 1, FormatZmanimID)
                .Item("FixedMinutesAddition") = 0
                .Item("RelativeHoursAddition") = 0
                .Item("RelHoursForDay") = 6

                .Item("ViewOption") = "Time/12h Closest minute"
                .Item("FilterByRealZman") = True
                .Item("ZmanDisplay") = True
                .Item("PlaceHeightCal") = False
                .Item("SpecialLoaction") = False
                .Item("Text") = ""
                .Item("Earliest") = False
                .Item("SubtractMinutesByPlaceDT") = False
                .Item("Hebrew") = ""
                .Item("Details") = ""
                .Item("From_1_to_7") = False
                .Item("Special_Day") = Zman_None
                .Item("Today_Is") = SpDay_EveryDay
                .Item("Tommorow_Is") = SpDay_EveryDay
                .Item("Lang") = cLanguage.Hebrew

                Dim BaseTime As BaseTime = DefaultBaseTime(Chool)
                .Item("BaseTime_Properties") = Convert_BaseTime_To_String(TempSunrise)
                .Item("StartTime_Properties") = Convert_BaseTime_To_String(BaseTime)
                .Item("EndTime_Properties") = Convert_BaseTime_To_String(Temp_Midday)

            End With
        Catch ex As Exception
            Dim etr As Exception = ex
            etr = etr
        End Try
        Return newRow
    End Function

    ''' <summary>
    ''' Defines the schema the calculation code reads, then adds one default row. The row is built
    ''' after the columns exist because NewRow takes its layout from the schema. On the empty table
    ''' GetMaxID returns 0, so the first ID is "0001". RoundRule and Region are left unset in that
    ''' row.
    ''' </summary>
    Function CreateNewDtZmanim(Chool As Boolean) As DataTable
        Dim Dt As New DataTable()
        Try
            With Dt
                .TableName = "New Table"
                .Columns.Add("ZmanName", GetType(System.String))
                .Columns.Add("ID", GetType(System.String))
                .Columns.Add("FixedMinutesAddition", GetType(System.Single))
                .Columns.Add("RelativeHoursAddition", GetType(System.Single))
                .Columns.Add("RelHoursForDay", GetType(Int16))
                .Columns.Add("ViewOption", GetType(System.String))
                .Columns.Add("RoundRule", GetType(System.String))
                .Columns.Add("ZmanDisplay", GetType(Boolean))
                .Columns.Add("FilterByRealZman", GetType(Boolean))
                .Columns.Add("PlaceHeightCal", GetType(Boolean))
                .Columns.Add("SpecialLoaction", GetType(Boolean))
                .Columns.Add("Lang", GetType(Byte))
                .Columns.Add("Today_Is", GetType(Byte))
                .Columns.Add("Tommorow_Is", GetType(Byte))
                .Columns.Add("Details", GetType(String))
                .Columns.Add("From_1_to_7", GetType(Boolean))
                .Columns.Add("Special_Day", GetType(Byte))
                .Columns.Add("Text", GetType(System.String))
                .Columns.Add("SubtractMinutesByPlaceDT", GetType(Boolean))
                .Columns.Add("Earliest", GetType(Boolean))
                .Columns.Add("Hebrew", GetType(System.String))
                .Columns.Add("Region", GetType(System.String))
                .Columns.Add("BaseTime_Properties", GetType(System.String))
                .Columns.Add("StartTime_Properties", GetType(System.String))
                .Columns.Add("EndTime_Properties", GetType(System.String))

                .Rows.Add(GetDefaultZmanimRow(Dt, Chool))

            End With
        Catch ex As Exception
            If ShowMsgBox Then MsgBox(ex.Message)
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' Writes the six fields in a fixed order: Type, Num, SetOrRiseAltitude, ConsiderLocationAlt,
    ''' HasMaxTime, MaxTimeSeconds. Convert_String_To_BaseTime reads them back by that position. The
    ''' three-state field is written as its enum name, for example "Unchecked", because
    ''' CovertStringToThreeState compares against those names.
    ''' </summary>
    Public Function Convert_BaseTime_To_String(Av As CSS.BaseTime) As String
        Return Av.Type & "/" & Av.Num.ToString & "/" & Av.SetOrRiseAltitude.ToString & "/" &
        Av.ConsiderLocationAlt.ToString & "/" & Av.HasMaxTime.ToString & "/" & Av.MaxTimeSeconds.ToString

    End Function

    ''' <summary>
    ''' Uses the same layout as Convert_BaseTime_To_String but with a Hebrew type name and a Hebrew
    ''' three-state label, so it is for display only. Convert_String_To_BaseTime does not match
    ''' these type names.
    ''' </summary>
    Function Convert_BaseTime_To_Hebrew_String(ByVal Av As CSS.BaseTime) As String
        Dim Str As String = CStr(Convert_Eng_Type_To_Heb_Type(Av.Type))
        Str &= "/" & Av.Num.ToString & "/" & Av.SetOrRiseAltitude.ToString & "/" &
        HebThreeStates(Av.ConsiderLocationAlt) & "/" & Av.HasMaxTime.ToString & "/" & Av.MaxTimeSeconds.ToString
        Return Str

    End Function

    ''' <summary>
    ''' Checked and Unchecked each get a fixed label. Anything else, meaning Indeterminate, gets the
    ''' third label, which matches AltDifference's rule of deferring to the place's own setting.
    ''' </summary>
    Function HebThreeStates(ByVal ThreeState As CheckState) As String
        Select Case ThreeState
            Case CheckState.Checked
                Return "כן"
            Case CheckState.Unchecked
                Return "לא"
            Case Else
                Return "לפי הטבלה"
        End Select
    End Function

    ''' <summary>
    ''' Returns an empty string for a type not listed here.
    ''' </summary>
    Public Function Convert_Eng_Type_To_Heb_Type(EngType As String) As Object
        Dim Str As Object = ""
        Select Case EngType
            Case Av_RavDebelitski
                Str = Heb_RavDebelitski
            Case Av_Yesterday_Sunset
                Str = Heb_Yesterday_Sunset
            Case Av_LastMidnight
                Str = Heb_LastMidnight
            Case Av_Dawn
                Str = Heb_Dawn
            Case Av_Dawn_Relative_Mintues
                Str = Heb_Dawn_Relative_Mintues
            Case Av_Dawn_Fixed_Minutes
                Str = Heb_Dawn_Fixed_Minutes
            Case Av_Dawn_Minutes_as_Degrees
                Str = Heb_Dawn_Minutes_as_Degrees
            Case Av_Sunrise
                Str = Heb_Sunrise
            Case Av_System_Time
                Str = Heb_SystemTime
            Case Av_Tokatzinski_Alot
                Str = Heb_Tk_Alot
            Case Av_Tokatzinski_Sunrise
                Str = Heb_Tk_Sunrise
            Case Av_Tokatzinski_KS
                Str = Heb_Tk_KS
            Case Av_Tokatzinski_Mincha
                Str = Heb_Tk_Mincha
            Case Av_Tokatzinski_Sunset
                Str = Heb_Tk_Sunset
            Case Av_Tokatzinski_Shabat_End
                Str = Heb_Tk_Motz
            Case Av_RealSunrise
                Str = Heb_RealSunrise
            Case Av_Midday
                Str = Heb_Midday
            Case Av_MeanMidday
                Str = Heb_MeanMidday
            Case Av_FixedMinutes_After_Midnight
                Str = Heb_FixedMinutes_After_Midnight
            Case Av_RealSunset
                Str = Heb_RealSunset
            Case Av_Sunset
                Str = Heb_Sunset
            Case Av_Nightfall
                Str = Heb_Nightfall
            Case Av_Nightfall8٠5º
                Str = Heb_Nightfall8٠5º
            Case Av_Nightfall_Relative_Minutes
                Str = Heb_Nightfall_Relative_Minutes
            Case Av_Nightfall_Fixed_Minutes
                Str = Heb_Nightfall_Fixed_Minutes
            Case Av_Nightfall_Minutes_as_Degrees
                Str = Heb_Nightfall_Minutes_as_Degrees
            Case Av_NextMidnight
                Str = Heb_NextMidnight
            Case Av_SpecialSunrise
                Str = Heb_SpecialSunRise
            Case Av_SpecialSunSet
                Str = Heb_SpecialSunSet

        End Select
        Return Str
    End Function

    ''' <summary>
    ''' Convert_String_To_BaseTime starts from this value, so any field a string does not supply
    ''' keeps these values: Midday, Num 0, altitude -0.833, location height Unchecked.
    ''' </summary>
    Function DefaultBaseTime(ByVal Chool As Boolean) As CSS.BaseTime
        Return New BaseTime With {.Type = Av_Midday, .ConsiderLocationAlt = CheckState.Unchecked,
                                  .Num = 0, .SetOrRiseAltitude = -0.833}
    End Function

    Public Function Convert_Eng_BaseTime_String_To_Hebrew(ByVal Str As String, ByVal MyInterfaceLanguage As Byte) As String
        ' cLanguage.English returns the input unchanged. Otherwise the string is reparsed, so fields the
        ' type ignores return as defaults.
        If MyInterfaceLanguage = cLanguage.English Then Return Str
        Return Convert_BaseTime_To_Hebrew_String(Convert_String_To_BaseTime(Str))
    End Function

    ''' <summary>
    ''' Reads fields by position, and which fields are read depends on Type. Example:
    ''' "Dawn/-16.1/-0.833/Checked/True/21600" gives Num -16.1, Checked, HasMaxTime True and
    ''' MaxTimeSeconds 21600. The altitude field is not read for Dawn and stays at the default
    ''' -0.833. Errors are swallowed, and the fields set so far are returned. An empty string gives
    ''' the default.
    ''' </summary>
    Public Function Convert_String_To_BaseTime(ByVal Str As String) As CSS.BaseTime

        Dim Av As BaseTime = DefaultBaseTime(False)

        Try
            If Str = "" Then Return DefaultBaseTime(False)
            Dim strArr() As String
            strArr = Split(Str, "/")

            Av.Type = strArr(0)
            Select Case Av.Type
                ' These types use nothing beyond Type, apart from the optional max-time fields.
                Case Av_Midday, Av_LastMidnight, Av_NextMidnight, Av_RealSunrise, Av_RealSunset,
                    Av_System_Time, Av_MeanMidday,
                    Av_Nightfall8٠5º

                    ' do nuthing
                    Av = Av
                ' These types read the altitude and three-state fields but not Num. A string with
                ' fewer than four fields keeps the defaults.
                Case Av_Yesterday_Sunset, Av_Sunrise, Av_Sunset
                    If strArr.Length >= 4 Then
                        Av.SetOrRiseAltitude = CSng(Val(strArr(2)))
                        Av.ConsiderLocationAlt = CovertStringToThreeState(strArr(3))
                    Else
                        strArr = strArr
                    End If

                ' For these types Num is the sun's altitude in degrees, as CalcBaseTime uses it.
                ' Index 3 is read without a length check. A shorter string throws, which is
                ' caught, leaving Num set and the other fields at their defaults.
                Case Av_Dawn, Av_Nightfall
                    Av.Num = CSng(Val(strArr(1)))
                    Av.ConsiderLocationAlt = CovertStringToThreeState(strArr(3))

                Case Av_FixedMinutes_After_Midnight
                    Av.Num = CSng(Val(strArr(1)))

                ' Every other type, such as the relative-minute, fixed-minute, Tokatzinski and
                ' special types, reads Num, the altitude and the three-state field when at least
                ' four fields are present.
                Case Else
                    If strArr.Length >= 4 Then
                        Av.Num = CSng(Val(strArr(1)))
                        Av.SetOrRiseAltitude = CSng(Val(strArr(2)))
                        Av.ConsiderLocationAlt = CovertStringToThreeState(strArr(3))
                    End If
            End Select
            ' The max-time part is read only when exactly six fields are present. A four-field
            ' string keeps HasMaxTime False. Text CBool cannot convert also gives False.
            If strArr.Length = 6 Then
                Try
                    Av.HasMaxTime = CBool(strArr(4))
                Catch ex As Exception
                    Av.HasMaxTime = False
                End Try
                Av.MaxTimeSeconds = CInt(Val(strArr(5)))
            End If

        Catch ex As Exception
            ex = ex
        End Try
        Return Av
    End Function

    ''' <summary>
    ''' Matches the enum names written by Convert_BaseTime_To_String. Any other text, including
    ''' "True" and "False", gives Unchecked. This is why ConvertBoolTo3State rewrites those words
    ''' when a table is loaded.
    ''' </summary>
    Function CovertStringToThreeState(ByVal str As String) As CheckState
        Static StrLess As String = CheckState.Unchecked.ToString
        Static StrMore As String = CheckState.Checked.ToString
        Static StrBetween As String = CheckState.Indeterminate.ToString
        Select Case str
            Case StrLess
                Return CheckState.Unchecked
            Case StrMore
                Return CheckState.Checked
            Case StrBetween
                Return CheckState.Indeterminate
            Case Else
                Return CheckState.Unchecked
        End Select
    End Function

    ''' <summary>
    ''' Used as the default base time of a new row and in Convert_BaseTime_To_String output.
    ''' </summary>
    Public Function TempSunrise() As CSS.BaseTime
        Return New CSS.BaseTime With {
            .SetOrRiseAltitude = -0.833,
            .Type = Av_Sunrise,
            .ConsiderLocationAlt = CheckState.Unchecked
        }
    End Function
    Function TempSunset() As CSS.BaseTime
        Return New CSS.BaseTime With {
            .SetOrRiseAltitude = -0.833,
            .Type = Av_Sunset,
            .ConsiderLocationAlt = CheckState.Unchecked
        }
    End Function
    ''' <summary>
    ''' CalcBaseTime uses a fixed -8.5 degrees for this type, so the altitude set here does not
    ''' affect the result.
    ''' </summary>
    Function Temp8_5() As CSS.BaseTime
        Return New CSS.BaseTime With {
            .SetOrRiseAltitude = -0.833,
            .Type = Av_Nightfall8٠5º,
            .ConsiderLocationAlt = CheckState.Unchecked
        }
    End Function

    ''' <summary>
    ''' Only Type is set, so the other fields keep their type defaults.
    ''' </summary>
    Public Function Temp_Midday() As CSS.BaseTime
        Return New BaseTime With {.Type = ModCalculateZmanim.Av_Midday}
    End Function

    ''' <summary>
    ''' Returns the Julian day of the base time Av on the date of JD at place TP, choosing the
    ''' method by Av.Type. The relative-minute, fixed-minute and yesterday-sunset cases call this
    ''' function again on a copy whose Type is Sunrise or Sunset, so the copy keeps the altitude and
    ''' height settings. A max-time cap is applied last. An unlisted type leaves Sun at 0. An
    ''' exception, or a failed password check, returns JD unchanged.
    ''' </summary>
    Function CalcBaseTime(ByVal JD As Double, ByVal Av As BaseTime, TP As PlaceProperties) As Double
        ' check if min or max depend on time of sunset or sunrise 
        If Password_Is_True = False Then Return JD
        Dim Sun As Double
        Try
            Dim RealSunSet_JD_File As Double, RealSunRise_JD_File As Double
            Dim Year As Int16, Month As Int16, Day As Int16, fHour As Single

            ' Replaces the altitude with the negated value from dtRef for the day of the year,
            ' where 1 January is 0. In leap years, days after 58 move back by one so one table
            ' serves both kinds of year. Example: 1 March is day 60 in a leap year, which becomes
            ' 59, the same row as 1 March in other years. A day beyond the table keeps the
            ' existing altitude.
            If Special_altitude_Sunrise_Sunset Then
                Dim JD_Jan_1 As Double
                NJDTLD(JD, TP.nTimeZone, TP.nSummer, Year, Month, Day, fHour)
                ' 1 January is built at the same hour fHour, so the difference in days is a whole
                ' number.
                LDTNJD(JD_Jan_1, TP.nTimeZone, TP.nSummer, Year, 1, 1, fHour)


                Dim days As Int32 = CInt(JD - JD_Jan_1)
                If IsLeapCivil(Year) And days > 58 Then days -= 1
                If dtRef.Rows.Count - 1 >= days Then
                    Av.SetOrRiseAltitude = CSng(-Val(dtRef.Rows(days)(1)))
                Else
                    Av.SetOrRiseAltitude = Av.SetOrRiseAltitude
                End If
            End If

            Select Case Av.Type
                ' Reads a day's sunrise or sunset from SpecialZmanimArr, indexed by the number of
                ' days since the start of a fixed date window. Each entry is comma-separated, with
                ' sunrise in field 1 and sunset in field 2. The sunset value gets 12 hours added.
                ' Outside the window the result is local midnight, with nSummer 0 and hour 0.
                Case Av_SpecialSunrise, Av_SpecialSunSet
                    Dim JD_Special As Double, JD_year2004End As Double, JD_year2046End As Double
                    NJDTLD(JD, TP.nTimeZone, TP.nSummer, Year, Month, Day, fHour)

                    LDTNJD(JD_Special, TP.nTimeZone, 0, Year, Month, Day, 0)
                    LDTNJD(JD_year2004End, TP.nTimeZone, 0, 2004, 12, 31, 0)

                    LDTNJD(JD_year2046End, TP.nTimeZone, 0, 2046, 1, 24, 0)


                    If JD_Special >= JD_year2004End And JD_Special <= JD_year2046End Then
                        Dim iOfset As Int32 = CInt(JD_Special - JD_year2004End)
                        Dim StrSpecial As String() = SpecialZmanimArr(iOfset).Split(CChar(","))
                        Select Case Av.Type
                            Case Av_SpecialSunrise
                                Sun = JD_Special +
                            TimeString_To_Hour(StrSpecial(1).Replace("AM", "")) / 24
                            Case Av_SpecialSunSet
                                Sun = JD_Special + (12 +
                            TimeString_To_Hour(StrSpecial(2).Replace("PM", ""))) / 24
                        End Select
                    Else
                        Sun = JD_Special
                    End If

                    ' The summer offset for this result is worked out with the region replaced by
                    ' a fixed label, and is subtracted because the tabulated times include it.
                    Dim SpecialTP As PlaceProperties = TP
                    SpecialTP.sRegion = "OLD_US"
                    Dim nSummer As Int16 = AutoSummerTime(Sun, SpecialTP)
                    Sun -= nSummer / 24
                ' These types add a time, tabulated by civil month and day, to local midnight
                ' without the summer offset. Sunset and Shabat End are tabulated as afternoon
                ' clock times, so half a day is added. Example: a Tokatzinski sunset of 6.75 hours
                ' gives midnight + 6.75/24 + 0.5, which is 18:45.
                Case Av_RavDebelitski, Av_Tokatzinski_Sunrise, Av_Tokatzinski_Shabat_End, Av_Tokatzinski_Alot,
                    Av_Tokatzinski_Sunset, Av_Tokatzinski_KS, Av_Tokatzinski_Mincha
                    Dim JD_Tokatzinski As Double
                    NJDTLD(JD, TP.nTimeZone, TP.nSummer, Year, Month, Day, fHour)
                    LDTNJD(JD_Tokatzinski, TP.nTimeZone, 0, Year, Month, Day, 0)
                    Select Case Av.Type
                        Case Av_RavDebelitski
                            Dim StrH As String = RavDebelitski(Month, Day, False)
                            Sun = JD_Tokatzinski + TimeString_To_Hour(StrH) / 24

                        Case Av_Tokatzinski_Alot
                            Dim StrH As String = Tokatzinski(Month, Day, False, "Tak_Alot")
                            Sun = JD_Tokatzinski + TimeString_To_Hour(StrH) / 24
                        Case Av_Tokatzinski_Sunrise
                            Dim StrH As String = Tokatzinski(Month, Day, False, "tak_Sunrise")
                            Sun = JD_Tokatzinski + TimeString_To_Hour(StrH) / 24

                        Case Av_Tokatzinski_KS
                            Dim StrH As String = Tokatzinski(Month, Day, False, "tak_Sof_KS")
                            Sun = JD_Tokatzinski + TimeString_To_Hour(StrH) / 24

                        Case Av_Tokatzinski_Mincha
                            Dim StrH As String = Tokatzinski(Month, Day, False, "tak_Mg")
                            Sun = JD_Tokatzinski + TimeString_To_Hour(StrH) / 24

                        Case Av_Tokatzinski_Sunset
                            Dim StrH As String = Tokatzinski(Month, Day, False, "tak_Sunset")
                            Sun = JD_Tokatzinski + TimeString_To_Hour(StrH) / 24 + 0.5

                        Case Av_Tokatzinski_Shabat_End
                            Dim StrH As String = Tokatzinski(Month, Day, False, "tak_Motzae")
                            Sun = JD_Tokatzinski + TimeString_To_Hour(StrH) / 24 + 0.5

                    End Select


                Case Av_System_Time
                    Sun = JD

                ' The target altitude is lowered by AltDifference, so a raised place reaches the
                ' event at a lower geometric altitude. Both events are taken "Nearest" to JD, and
                ' the one matching Type is kept.
                Case Av_Sunset, Av_Sunrise
                    Dim Hgt As Single = Av.SetOrRiseAltitude
                    Hgt -= AltDifference(TP, Av)
                    RealSunRise_JD_File = Set_Rise_JD(JD, TP, "Sun", Hgt, "Rising", "Nearest")
                    RealSunSet_JD_File = Set_Rise_JD(JD, TP, "Sun", Hgt, "Setting", "Nearest")
                    If Av.Type = Av_Sunset Then
                        Sun = RealSunSet_JD_File
                    Else
                        Sun = RealSunRise_JD_File
                    End If
                ' Takes midnight as half a transit-to-transit interval away from today's transit.
                ' Example: if the next transit is 1.0004 days later, the correction is 0.0002, so
                ' last midnight is t1 - 0.5002 and next midnight is t1 + 0.5002. Both use today's
                ' and tomorrow's transits.
                Case Av_LastMidnight, Av_NextMidnight
                    Dim transitJD1 As Double, transitJD2 As Double
                    Dim Midnight As Double   'in julian days

                    transitJD1 = Transit_JD(JD, TP, "Sun", False)
                    transitJD2 = Transit_JD(JD + 1, TP, "Sun", False)
                    If Av.Type = Av_LastMidnight Then
                        Midnight = transitJD1 - 0.5 - (transitJD2 - transitJD1 - 1) / 2
                    End If
                    If Av.Type = Av_NextMidnight Then
                        Midnight = transitJD1 + 0.5 + (transitJD2 - transitJD1 - 1) / 2
                    End If
                    Sun = Midnight

                Case Av_FixedMinutes_After_Midnight
                    NJDTLD(JD, TP.nTimeZone, TP.nSummer, Year, Month, Day, fHour)
                    Dim f As Single = Av.Num / 60
                    ' Num is minutes after local midnight. Example: Num 30 gives f = 0.5 hours. The
                    ' summer offset of that time is taken off below, once.
                    LDTNJD(RealSunSet_JD_File, TP.nTimeZone, 0, Year, Month, Day, f)

                    ' SelDllClock = cClock.Auto means the summer offset is derived from the date. Any other
                    ' value is used directly as the offset in hours.
                    If SelDllClock = cClock.Auto Then
                        TP.nSummer = AutoSummerTime(RealSunSet_JD_File, TP)
                    Else
                        TP.nSummer = SelDllClock
                    End If
                    Sun = RealSunSet_JD_File - TP.nSummer / 24

                ' Midday is the sun's transit on this date.
                Case Av_Midday
                    Sun = Transit_JD(JD, TP, "Sun", False)

                ' These types read the tabulated times through LuchotChay_Sunrise_or_sunset rather
                ' than computing them.
                Case Av_RealSunrise
                    Sun = LuchotChay_Sunrise_or_sunset(TP, JD, Av_Sunrise)
                Case Av_RealSunset
                    Sun = LuchotChay_Sunrise_or_sunset(TP, JD, Av_Sunset)


                ' A fixed -8.5 degrees is used, and both Num and SetOrRiseAltitude are ignored.
                ' The height correction still applies.
                Case Av_Nightfall8٠5º
                    Dim Hgt As Single = -8.5
                    Hgt -= AltDifference(TP, Av)
                    RealSunSet_JD_File = Set_Rise_JD(JD, TP, "Sun", Hgt, "Setting", "Nearest")
                    Sun = RealSunSet_JD_File

                ' Num is the altitude itself, usually negative. Example: Num -16.1 with no height
                ' correction finds the rising at -16.1 degrees.
                Case Av_Dawn
                    Dim Hgt As Single = Av.Num
                    Hgt -= AltDifference(TP, Av)
                    RealSunRise_JD_File = Set_Rise_JD(JD, TP, "Sun", Hgt, "Rising", "Nearest")

                    Sun = RealSunRise_JD_File
                Case Av_Nightfall
                    Dim Hgt As Single = Av.Num
                    Hgt -= AltDifference(TP, Av)
                    RealSunSet_JD_File = Set_Rise_JD(JD, TP, "Sun", Hgt, "Setting", "Nearest")

                    Sun = RealSunSet_JD_File

                ' Takes 12:00 UT on the local civil date and adds nLongitude/15 hours. Example: an
                ' nLongitude of 35 adds 35/15 ≈ 2.333 hours.
                Case Av_MeanMidday
                    NJDTLD(JD, TP.nTimeZone, TP.nSummer, Year, Month, Day, fHour)
                    Dim MeanNoon As Double
                    LDTNJD(MeanNoon, 0, 0, Year, Month, Day, 12)
                    Sun = MeanNoon + TP.nLongitude / 15 / 24
                ' A seasonal hour is (sunset - sunrise) / 12, and the time is Num such minutes
                ' before sunrise. Example: a 12-hour day gives a seasonal hour of 1 hour, so Num
                ' 72 lands 1.2 hours before sunrise.
                Case Av_Dawn_Relative_Mintues
                    Dim BaseTime1 As BaseTime = New BaseTime
                    Dim BaseTime2 As BaseTime = New BaseTime
                    BaseTime1 = Av
                    BaseTime2 = Av
                    BaseTime1.Type = ModCalculateZmanim.Av_Sunrise
                    BaseTime2.Type = ModCalculateZmanim.Av_Sunset

                    Dim RealSunriseJD As Double = CalcBaseTime(JD, BaseTime1, TP)
                    Dim RealSunsetJD As Double = CalcBaseTime(JD, BaseTime2, TP)
                    Sun = RealSunriseJD - (RealSunsetJD - RealSunriseJD) / 12 * Av.Num / 60

                ' Uses the same seasonal-hour rule as the dawn case, but counts Num seasonal
                ' minutes after sunset.
                Case Av_Nightfall_Relative_Minutes
                    Dim BaseTime1 As BaseTime = New BaseTime
                    Dim BaseTime2 As BaseTime = New BaseTime
                    BaseTime1 = Av
                    BaseTime2 = Av
                    BaseTime1.Type = ModCalculateZmanim.Av_Sunrise
                    BaseTime2.Type = ModCalculateZmanim.Av_Sunset

                    Dim RealSunriseJD As Double = CalcBaseTime(JD, BaseTime1, TP)
                    Dim RealSunsetJD As Double = CalcBaseTime(JD, BaseTime2, TP)
                    Sun = RealSunsetJD + (RealSunsetJD - RealSunriseJD) / 12 * Av.Num / 60

                ' Takes the previous day's sunset with the same altitude and height settings.
                Case Av_Yesterday_Sunset
                    Dim BaseTime1 As BaseTime = Av
                    BaseTime1.Type = ModCalculateZmanim.Av_Sunset

                    Sun = CalcBaseTime(JD - 1, BaseTime1, TP)


                ' Num clock minutes are taken before sunrise; for example, Num 72 subtracts
                ' 72/60/24 = 0.05 days.
                Case Av_Dawn_Fixed_Minutes
                    Dim BaseTime1 As BaseTime = Av
                    BaseTime1.Type = ModCalculateZmanim.Av_Sunrise
                    Sun = CalcBaseTime(JD, BaseTime1, TP) - Av.Num / 60 / 24
                ' Num clock minutes are added after sunset.
                Case Av_Nightfall_Fixed_Minutes
                    Dim BaseTime1 As BaseTime = Av
                    BaseTime1.Type = ModCalculateZmanim.Av_Sunset
                    Sun = CalcBaseTime(JD, BaseTime1, TP) + Av.Num / 60 / 24
                ' Converts Num minutes into a solar altitude with MinuteToDeg, starting from the
                ' height-corrected altitude. It then finds the rising time for the dawn type or
                ' the setting time for the nightfall type at that altitude.
                Case Av_Dawn_Minutes_as_Degrees, Av_Nightfall_Minutes_as_Degrees

                    Dim Num As Single = Av.Num
                    Dim Alt As Single = Av.SetOrRiseAltitude
                    Alt -= AltDifference(TP, Av)
                    Dim Hgt As Single = MinuteToDeg(Num, Alt, 32)
                    RealSunRise_JD_File = Set_Rise_JD(JD, TP, "Sun", Hgt, "Rising", "Nearest")
                    RealSunSet_JD_File = Set_Rise_JD(JD, TP, "Sun", Hgt, "Setting", "Nearest")
                    If Av.Type = Av_Dawn_Minutes_as_Degrees Then
                        Sun = RealSunRise_JD_File
                    Else
                        Sun = RealSunSet_JD_File
                    End If
            End Select
            ' MaxTimeSeconds is taken as a local clock time on the same civil date, and the result
            ' is capped so it is never later than that time. Example: MaxTimeSeconds 21600 is
            ' 6:00, so a dawn computed at 6:20 becomes 6:00.
            If Av.HasMaxTime Then
                Dim Hour As Single
                NJDTLD(JD, TP.nTimeZone, TP.nSummer, Year, Month, Day, fHour)
                Hour = CSng(Av.MaxTimeSeconds / 3600)
                LDTNJD(RealSunSet_JD_File, TP.nTimeZone, TP.nSummer, Year, Month, Day, Hour)
                If SelDllClock = cClock.Auto Then
                    TP.nSummer = AutoSummerTime(RealSunSet_JD_File, TP)
                Else
                    TP.nSummer = SelDllClock
                End If

                Dim MinTime As Double = RealSunSet_JD_File
                If MinTime < Sun Then Sun = MinTime
            End If


        Catch ex As Exception
            ' On any error the input JD is returned, so callers receive a plausible date rather
            ' than 0.
            If ShowMsgBox Then MsgBox(Str(Err.Number) & " " & Err.Description & " CalcBaseTime NewAvot")
            Return JD

        End Try


        Return Sun
    End Function

    ' if the check state of TP.ConsiderHeightOnSunriseToSunSet is true the result of Calc height =TP.height is differ form zero
    Function AltDifference(ByVal TP As PlaceProperties,
                       ByVal BaseTime1 As BaseTime) As Single
        ' The existing comment's rule applies per base time. Checked and Unchecked decide
        ' directly, and Indeterminate takes the place's ConsiderHeightOnSunset.
        Dim UseAlitutudeIn_Sunset As Boolean = False
        ' use height of place in sunset only if the TP.ConsiderHeightOnSunsetTOSunSet
        Select Case BaseTime1.ConsiderLocationAlt
            Case CheckState.Checked
                UseAlitutudeIn_Sunset = True
            Case CheckState.Unchecked
                UseAlitutudeIn_Sunset = False
            Case CheckState.Indeterminate
                UseAlitutudeIn_Sunset = TP.ConsiderHeightOnSunset
        End Select

        ' The correction is sign(H) × 0.0353 × sqrt(|H|) degrees. Example: H = 100 gives 0.353, so
        ' callers turn -0.833 into -1.186. H = -400 gives -0.706, which raises the target
        ' altitude. H = 0 gives 0.
        If UseAlitutudeIn_Sunset Then
            With TP
                Dim H As Single = .iHeight
                Return CSng(Math.Sign(H) * 0.0353 * Math.Sqrt(Math.Sign(H) * H))
            End With
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Applies the same formula but decides only from the place's ConsiderHeightOnSunset flag.
    ''' </summary>
    Function AltDifference(ByVal TP As PlaceProperties) As Single
        With TP
            If .ConsiderHeightOnSunset Then
                Dim H As Single = .iHeight
                Return CSng(Math.Sign(H) * 0.0353 * Math.Sqrt(Math.Sign(H) * H))
            Else
                Return 0
            End If
        End With

    End Function

    ''' <summary>
    ''' This view over the embedded place list is built on the first call and reused afterwards. It
    ''' is sorted by ID so Find can locate a row.
    ''' </summary>
    Dim WorldPlacesView As DataView
    Public Function LocationByID(ID As Int16) As PlaceProperties
        If WorldPlacesView Is Nothing Then
            Dim dt As DataTable
            dt = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.WorldPlc)
            WorldPlacesView = dt.DefaultView
            WorldPlacesView.Sort = "ID"
        End If
        ' Find returns -1 when the ID is absent, and the lookup then falls back to
        ' PlaceDataByNumber(0). nSummer is not set from the list.
        Dim n As Int16 = CShort(WorldPlacesView.Find(ID))
        If n = -1 Then Return PlaceDataByNumber(0)

        With WorldPlacesView
            Dim TP As New PlaceProperties
            TP.EngName = .Item(n)("English").ToString
            TP.HebName = .Item(n)("Hebrew").ToString
            TP.iHeight = CInt(Val(.Item(n)("PlaceHeight")))
            TP.ConsiderHeightOnSunset = CBool(.Item(n)("Consider_Height_On_Sunset"))
            TP.Candle_Light_Time = CInt(.Item(n)("Candle_Light_Time"))

            TP.nLatitude = CSng(Val(.Item(n)("Latitude")))
            TP.nLongitude = CSng(Val(.Item(n)("Longitude")))
            TP.nTimeZone = CSng(Val(.Item(n)("TimeZone")))
            TP.sRegion = CStr(.Item(n)("Region"))
            Return TP
        End With

    End Function

#Region "Location properties"

    ''' <summary>
    ''' Scans dtLocations for the first row whose trimmed name, English or Hebrew by
    ''' SelectByEnglishName, matches and whose Region is equal. On a match it copies the place
    ''' fields and clears Err. With no match it sets Err and returns PlaceDataByNumber(0). A Nothing
    ''' table returns place 0 without setting Err. NewPlace returns PlaceDataByNumber(-1).
    ''' </summary>
    Function NameToLocationProperties(ByVal Location_Name_Str As String,
      ByVal oRegion As String, NewPlace As Boolean, ByVal dtLocations As DataTable,
      Optional ByVal SelectByEnglishName As Boolean = False,
      Optional ByRef Err As Boolean = False, Optional ByRef LocationNameErr As String = "") As CSS.PlaceProperties
        Dim ReturnEnglishName As Boolean = True
        NameToLocationProperties = PlaceDataByNumber(0)

        If dtLocations Is Nothing Then Exit Function

        Dim Found_Location As Boolean

        If NewPlace = False Then

            Dim n As Int16
            Dim drow As DataRow
            Dim Hebrew As String, English As String, Region As String
            For n = 0 To dtLocations.Rows.Count - 1
                drow = dtLocations.Rows(n)
                Hebrew = drow("Hebrew").ToString
                English = drow("English").ToString
                Region = drow("Region").ToString
                ' The cases are Boolean values: False matches "Not ReturnEnglishName" and compares
                ' Hebrew names, while True compares English names.
                Select Case SelectByEnglishName

                    Case Not ReturnEnglishName
                        Found_Location = (Trim(Location_Name_Str) = Trim(Hebrew)) And (oRegion = Region)

                    Case ReturnEnglishName
                        Found_Location = (Trim(Location_Name_Str) = Trim(English)) And (oRegion = Region)
                End Select

                If Found_Location = True Then
                    NameToLocationProperties.EngName = drow("English").ToString
                    NameToLocationProperties.HebName = drow("Hebrew").ToString
                    NameToLocationProperties.iHeight = CInt(Val(drow("PlaceHeight").ToString))

                    NameToLocationProperties.ConsiderHeightOnSunset = CBool(drow("Consider_Height_On_Sunset"))
                    NameToLocationProperties.Candle_Light_Time = CInt(Val(drow("Candle_Light_Time").ToString))

                    NameToLocationProperties.nLatitude = CSng(Val(drow("Latitude")))
                    NameToLocationProperties.nLongitude = CSng(Val(drow("Longitude")))
                    NameToLocationProperties.nTimeZone = CSng(Val(drow("TimeZone")))
                    NameToLocationProperties.sRegion = CStr(drow("Region"))

                    Err = False
                    LocationNameErr = ""

                    Return NameToLocationProperties
                End If
            Next

            ' A For loop that ends without returning leaves n equal to Rows.Count. This also holds
            ' for an empty table, so this branch is the not-found path.
            If n = dtLocations.Rows.Count Then

                If ShowMsgBox Then MsgBox(Location_Name_Str & "  No location match. the select place is Jerusalem")
                Err = True
                LocationNameErr = Location_Name_Str


                NameToLocationProperties = PlaceDataByNumber(0)
                Exit Function
            End If
        Else
            Return ModAstroFunction.PlaceDataByNumber(-1)

        End If
        Exit Function
    End Function

#End Region

#Region "ZmanimTable"


    ''' <summary>
    ''' Gives a loaded table every column that CalculateZmanim and CalculateZmanFun read, with the
    ''' defaults shown.
    ''' </summary>
    Sub AddColumnsToTable(ByRef dtZmanim As DataTable)
        AddColumnToTable(dtZmanim, "Hebrew", GetType(String), "")
        AddColumnToTable(dtZmanim, "ID", GetType(String), "")
        AddColumnToTable(dtZmanim, "Text", GetType(String), "")
        AddColumnToTable(dtZmanim, "Region", GetType(String), "")
        AddColumnToTable(dtZmanim, "Lang", GetType(Byte), cLanguage.Hebrew)
        AddColumnToTable(dtZmanim, "Today_Is", GetType(Byte), SpDay_EveryDay)
        AddColumnToTable(dtZmanim, "Tommorow_Is", GetType(Byte), SpDay_EveryDay)
        AddColumnToTable(dtZmanim, "Details", GetType(String), "")

        AddColumnToTable(dtZmanim, "RoundRule", GetType(String), "Closest")
        AddColumnToTable(dtZmanim, "From_1_to_7", GetType(Boolean), False)
        AddColumnToTable(dtZmanim, "Earliest", GetType(Boolean), False)
        AddColumnToTable(dtZmanim, "Special_Day", GetType(Byte), Zman_None)
        AddColumnToTable(dtZmanim, "PlaceHeightCal", GetType(Boolean), False)
        AddColumnToTable(dtZmanim, "SpecialLoaction", GetType(Boolean), False)
        AddColumnToTable(dtZmanim, "FilterByRealZman", GetType(Boolean), True)
        AddColumnToTable(dtZmanim, "SubtractMinutesByPlaceDT", GetType(Boolean), False)
        AddColumnToTable(dtZmanim, "ZmanDisplay", GetType(Boolean), True)
    End Sub


    ''' <summary>
    ''' AllProperties holds fields separated by " | ". The field index is the first character of
    ''' ProName, which each PR_ constant starts with. Example: PR_Region, "1_Region", reads field 1.
    ''' A missing field throws, which sets HasError and returns that property's default.
    ''' </summary>
    Function GetZmanimFileProperty(ProName As String, AllProperties As String,
                                   ByRef HasError As Boolean) As String
        HasError = False
        Dim StrArr() As String
        Dim S As String
        StrArr = Split(AllProperties, " | ")
        S = ProName(0)
        Try
            GetZmanimFileProperty = StrArr(CInt(Val(S)))

        Catch ex As Exception
            HasError = True
            Select Case ProName
                Case PR_MoladotTimeMode
                    GetZmanimFileProperty = "Fixed"
                Case PR_ShortTimeString
                    GetZmanimFileProperty = "False"
                Case PR_Location
                    GetZmanimFileProperty = "ירושלים"
                Case PR_Region
                    GetZmanimFileProperty = "Israel"
                Case PR_SpecialLocation
                    GetZmanimFileProperty = "False"
                Case Else
                    GetZmanimFileProperty = ""
            End Select

        End Try
    End Function

    ''' <summary>
    ''' Fields are joined in the same order as the leading digits of the PR_ constants, so
    ''' GetZmanimFileProperty can read them back.
    ''' </summary>
    Function ZmanimFileProperties(Location As String, Region As String, SpecialLocation As Boolean,
                                  MoladotTimeMode As String, ShortTimeString As Boolean) As String
        Return Location.ToString & " | " & Region.ToString & " | " & SpecialLocation.ToString & " | " &
            MoladotTimeMode.ToString & " | " & ShortTimeString.ToString
    End Function

    ''' <summary>
    ''' On Input, replaces dt with a new table loaded from the file and then brings it to the
    ''' current schema and value rules, returning False on failure. On Output, writes dt and clears
    ''' the change flag. A missing input file shows a message box whether or not ShowMsgBox is set.
    ''' </summary>
    Function ZmanimTable_Save_Or_Open(ByVal Filename As String, ByVal OpenMode As OpenMode,
                                      ByRef dt As DataTable, Optional ByVal Check_Preserved_Name As Boolean = True) As Boolean
        Select Case OpenMode
            Case OpenMode.Input
                If Not FileExist(Filename) Then
                    MsgBox("file not found. " & Filename)
                    Return False
                End If
                Try
                    If Not dt Is Nothing Then
                        dt = New DataTable
                    Else
                        dt = New DataTable
                    End If
                    OpenSimpleDataTable(Filename, dt)
                    Try
                        ' These renames run before AddColumnsToTable, so Region and Hebrew keep
                        ' their data instead of being added empty. If both names exist, the rename
                        ' throws and is caught, and the Remove calls below drop the sRegion or
                        ' sHebName column.
                        If dt.Columns.Contains("sRegion") Then
                            dt.Columns("sRegion").ColumnName = "Region"
                            dt.AcceptChanges()
                        End If
                        If dt.Columns.Contains("sHebName") Then
                            dt.Columns("sHebName").ColumnName = "Hebrew"
                            dt.AcceptChanges()
                        End If
                    Catch ex As Exception
                        ex = ex
                    End Try

                    ' This adds the columns that are read per row below, such as Lang, Today_Is
                    ' and Tommorow_Is.
                    AddColumnsToTable(dt)

                    Remove_Column_From_Table(dt, "CandleLightCal")
                    Remove_Column_From_Table(dt, "iCandleLight")
                    Remove_Column_From_Table(dt, "iHeight")
                    Remove_Column_From_Table(dt, "nLatitude")
                    Remove_Column_From_Table(dt, "nLongitude")
                    Remove_Column_From_Table(dt, "nSummer")
                    Remove_Column_From_Table(dt, "nTimeZone")
                    Remove_Column_From_Table(dt, "Seconds_addition_to_Sunrise")
                    Remove_Column_From_Table(dt, "Seconds_addition_to_Sunset")
                    Remove_Column_From_Table(dt, "sName")
                    Remove_Column_From_Table(dt, "UTtime")
                    Remove_Column_From_Table(dt, "sRegion")
                    Remove_Column_From_Table(dt, "sHebName")

                    Dim drow As DataRow
                    ' Assigning the value that a test just found replaces DBNull with a typed
                    ' value, such as an empty string or 0. A blank ID gets the row index in the
                    ' "0000" format; for example, row 3 becomes "0003". RelHoursForDay may stay 0,
                    ' because CalculateZmanFun replaces 0 with 1.
                    For n As Int16 = 0 To dt.Rows.Count - 1
                        drow = dt.Rows(n)
                        If drow("ZmanName").ToString = "" Then
                            drow("ZmanName") = ""
                        End If

                        If drow("ID").ToString = "" Then
                            drow("ID") = Format(n, FormatZmanimID)
                        End If

                        If Val(drow("FixedMinutesAddition").ToString) = 0 Then
                            drow("FixedMinutesAddition") = 0
                        End If

                        If Val(drow("RelativeHoursAddition").ToString) = 0 Then
                            drow("RelativeHoursAddition") = 0
                        End If
                        If Val(drow("RelHoursForDay").ToString) = 0 Then
                            drow("RelHoursForDay") = 0
                        End If

                        If drow("ViewOption").ToString = "" Then
                            drow("ViewOption") = ""
                        End If

                        If drow("Lang").ToString = "" Then
                            drow("Lang") = cLanguage.Hebrew
                        End If

                        If drow("Today_Is").ToString = "" Then
                            drow("Today_Is") = SpDay_EveryDay
                        End If

                        If drow("Tommorow_Is").ToString = "" Then
                            drow("Tommorow_Is") = SpDay_EveryDay
                        End If


                        ' Rewrites "True" and "False" in short BaseTime strings as enum names, so
                        ' CovertStringToThreeState reads them correctly.
                        drow("BaseTime_Properties") = ConvertBoolTo3State(drow("BaseTime_Properties").ToString)
                        drow("StartTime_Properties") = ConvertBoolTo3State(drow("StartTime_Properties").ToString)
                        drow("EndTime_Properties") = ConvertBoolTo3State(drow("EndTime_Properties").ToString)

                    Next
                    ZmanimTableChangedDll = False
                Catch ex As Exception
                    If ShowMsgBox Then MsgBox("ZmanimTable_Save_Or_Open" & vbNewLine & ex.Message)
                    Return False
                End Try
            Case OpenMode.Output
                Try
                    ' The change flag decides whether pending row states are accepted before
                    ' writing. It is cleared only after a successful save.
                    If ZmanimTableChangedDll = True Then dt.AcceptChanges()
                    SaveSimpleDataTable(Filename, dt)
                    ZmanimTableChangedDll = False
                    Return True
                Catch ex As Exception
                    If ShowMsgBox Then MsgBox("ZmanimTable_Save_Or_Open" & vbNewLine & ex.Message)
                    Return False
                End Try

        End Select
        Return True
    End Function


    ''' <summary>
    ''' Only strings with fewer than six fields are rewritten, because in six-field strings the
    ''' fifth field is HasMaxTime, which must stay "True" or "False". Example:
    ''' "Sunrise/0/-0.833/True" becomes "Sunrise/0/-0.833/Checked".
    ''' </summary>
    Private Function ConvertBoolTo3State(str As String) As String
        Dim StrArr() As String
        StrArr = Split(str, "/")
        If StrArr.Length < 6 Then
            If str.Contains("True") Then
                Return str.Replace("True", "Checked")
            ElseIf str.Contains("False") Then
                Return str.Replace("False", "Unchecked")
            End If
        End If
        Return str
    End Function

    ''' <summary>
    ''' Parses text into a table, adds Hebrew and Region, and drops the place-related columns.
    ''' Unlike ZmanimTable_Save_Or_Open, it does not fill blank values or rewrite three-state
    ''' strings.
    ''' </summary>
    Function Zmanim_Table_From_String(ByVal Str As String) As DataTable
        Dim dtText As New DataTable

        dtText = ConvertTextToDataTable(Str)
        AddColumnToTable(dtText, "Hebrew", GetType(String), "")
        AddColumnToTable(dtText, "Region", GetType(String), "")
        Remove_Column_From_Table(dtText, "CandleLightCal")
        Remove_Column_From_Table(dtText, "iCandleLight")
        Remove_Column_From_Table(dtText, "iHeight")
        Remove_Column_From_Table(dtText, "nLatitude")
        Remove_Column_From_Table(dtText, "nLongitude")
        Remove_Column_From_Table(dtText, "nSummer")
        Remove_Column_From_Table(dtText, "nTimeZone")
        Remove_Column_From_Table(dtText, "Seconds_addition_to_Sunrise")
        Remove_Column_From_Table(dtText, "Seconds_addition_to_Sunset")
        Remove_Column_From_Table(dtText, "sName")
        Return dtText
    End Function

    ''' <summary>
    ''' The column is removed only after a name match, because DataColumnCollection.Remove(name)
    ''' throws when the name is absent.
    ''' </summary>
    Sub Remove_Column_From_Table(ByRef Dt As DataTable, ByVal ColumnName As String)
        Dim IsFind As Boolean = False
        Dim I As Int16
        For I = 0 To Dt.Columns.Count - 1
            If ColumnName = Dt.Columns(I).ColumnName Then
                IsFind = True
                Exit For
            End If
        Next
        If IsFind Then Dt.Columns.Remove(ColumnName)
    End Sub

#End Region


    Function CalculateZmanFun(ByVal JD As Double, SelectZmanIndex As Int16,
                           dtZmanim As DataTable, ByVal MasterPlace As PlaceProperties,
                               dtLocations As DataTable, AddDays As Int16,
                                Optional ByVal AllwaysShow As Boolean = False
                               ) As Double

        ' The result is a Julian day. 0 means no valid row, NoSetting is passed on from the base
        ' time, and JdNoView means the day filter rejected the time.
        Dim UTtime1 As Double = 0
        If SelectZmanIndex < 0 Then Return 0
        If dtZmanim Is Nothing Then Return 0
        If SelectZmanIndex > dtZmanim.Rows.Count - 1 Then Return 0

        'Zman=>UTtime(i)
        Dim FixedMinutesAddition As Single ' fixed minutes addition
        Dim TP As PlaceProperties
        Dim BaseTime As BaseTime = New BaseTime
        Dim EndTime As BaseTime = New BaseTime
        Dim StartTime As BaseTime = New BaseTime

        Try
            Dim drZmanim As DataRow = dtZmanim.Rows(SelectZmanIndex)

            ' Only the text "True" selects the row's own place, looked up by its Hebrew name and
            ' Region. Anything else, including an empty cell, uses MasterPlace.
            Select Case drZmanim("SpecialLoaction").ToString
                Case "True"
                    TP = NameToLocationProperties(drZmanim("Hebrew").ToString,
                                               drZmanim("Region").ToString, False,
                                               dtLocations, False)
                Case Else 'False
                    TP = MasterPlace
            End Select


            BaseTime = Convert_String_To_BaseTime(drZmanim("BaseTime_Properties").ToString)

            EndTime = Convert_String_To_BaseTime(drZmanim("EndTime_Properties").ToString)
            StartTime = Convert_String_To_BaseTime(drZmanim("StartTime_Properties").ToString)
            Dim BaseType As String

            BaseType = BaseTime.Type
            BaseTime.JD = CalcBaseTime(JD, BaseTime, TP)
            ' The NoSetting sentinel is returned as it is, before any additions, so callers can
            ' recognize it.
            If BaseTime.JD = NoSetting Then Return NoSetting

            ' Start and end times are computed only when relative hours are used, saving two
            ' base-time calculations.
            If drZmanim("RelativeHoursAddition") <> 0 Then
                EndTime.JD = CalcBaseTime(JD, EndTime, TP)
                StartTime.JD = CalcBaseTime(JD, StartTime, TP)
            End If

            ' This flag replaces FixedMinutesAddition with minus the place's Candle_Light_Time.
            ' Example: 40 minutes gives -40/1440 of a day.
            If drZmanim("SubtractMinutesByPlaceDT") = True Then
                FixedMinutesAddition = -TP.Candle_Light_Time
            Else
                FixedMinutesAddition = CSng(drZmanim("FixedMinutesAddition"))

            End If

            ' This writes 1 into the row itself, so the division below never uses 0.
            If drZmanim("RelHoursForDay") = 0 Then drZmanim("RelHoursForDay") = 1

            ' Convert to Julian day
            UTtime1 = BaseTime.JD + FixedMinutesAddition / (24 * 60)
            ' Adds RelativeHoursAddition × (end - start) / RelHoursForDay. Example: start sunrise,
            ' end sunset 0.5 days later, RelHoursForDay 12 and RelativeHoursAddition 3 add 3 × 0.5
            ' / 12 = 0.125 days, which is 3 hours.
            If drZmanim("RelativeHoursAddition") <> 0 Then
                UTtime1 += drZmanim("RelativeHoursAddition") * (EndTime.JD - StartTime.JD) /
                       drZmanim("RelHoursForDay")
            End If

            ' The earliest-of-week search in CalculateZmanim passes True here, so every candidate
            ' day produces a time.
            If AllwaysShow = True Then GoTo ExitShow
            Dim FilterByRealZman As Object = drZmanim("FilterByRealZman")
            Dim jd_Check As Double, civil As Civil_Date
            ' When FilterByRealZman is False, the day tested is the originally requested day,
            ' undoing the weekday shift. Otherwise it is the civil date the computed time falls
            ' on, so a time past midnight is tested against the next date.
            Select Case FilterByRealZman
                Case False
                    jd_Check = JD - AddDays
                    If BaseType = Av_Yesterday_Sunset Then
                        BaseType = BaseType
                    End If
                Case Else
                    jd_Check = UTtime1
                    If BaseType = Av_Yesterday_Sunset Then
                        BaseType = BaseType
                    End If
            End Select

            ' 1-7
            civil = JdToCivilDate(jd_Check, TP.nSummer + TP.nTimeZone)

            ' A day the Today_Is or Tommorow_Is rules reject returns the JdNoView sentinel instead
            ' of a time.
            If CheckTodayTomorrow(CByte(drZmanim("Today_Is")),
                                 CByte(drZmanim("Tommorow_Is")), civil, TP, jd_Check, False) = False Then
                Return JdNoView
            End If
        Exit_1_to_7:
ExitShow:

        Catch ex As Exception

        End Try

        ' After a caught exception this returns whatever UTtime1 held, which is 0 if the failure
        ' came before the first addition.
        Return UTtime1
    End Function


End Module
