' Helper routines for Julian-day conversion, hex and time-string parsing, holiday lookup and a
' month-by-day DataTable. The Julian-day routines combine the daylight-saving and time-zone
' offsets into one value before calling the shared converters. CreateNewDtPersonal lays out the
' grid, and Personal_Save_Or_Open loads or writes dtPersonal. The shared PersonalTableChanged flag
' is cleared after a successful load.
Imports CSS, Zmanim_Info_2016.ModCivilDate, Zmanim_Info_2016.ModHebDate, Zmanim_Info_2016.ModFiles, Zmanim_Info_2016.ModCalculateZmanim

Module ModChangesFunctions

    ''' <summary>
    ''' Only a successful load touches this flag here, and it sets it to False.
    ''' </summary>
    Public PersonalTableChanged As Boolean

    ''' <summary>
    ''' Converts a Julian day to a local Date, with the place's daylight-saving and time-zone values
    ''' summed into one offset.
    ''' </summary>
    Public Function NjdToDateTime(JD As Double, TP As PlaceProperties) As Date

        Return JdToDate(JD, TP.nSummer + TP.nTimeZone)

    End Function

    ''' <summary>
    ''' Builds a Hebrew_Date from the parts and returns its Julian day through JD, using TimeZone
    ''' plus Summer as the offset.
    ''' </summary>
    Public Sub HDTNJD(ByRef JD As Double, TimeZone As Single, Summer As Short, Hy As Short, Hm As Short, Hd As Short, Hrs As Single)
        Dim H As Hebrew_Date
        H.Year = Hy
        H.Month = Hm
        H.Day = Hd
        H.Hours = Hrs
        JD = HebDateToJd(H, TimeZone + Summer)
    End Sub
    ''' <summary>
    ''' Filename is ByRef, so loading a missing file switches the caller's variable to the fallback
    ''' name. OpenMode values other than Input and Output do nothing.
    ''' </summary>
    Public Sub Personal_Save_Or_Open(ByRef Filename As String, OpenMode As OpenMode)
        Select Case OpenMode
            Case OpenMode.Input
                Try
                    If Not FileExist(Filename) Then Filename = "Default.UniPer"
                    If FileExist(Filename) Then
                        OpenSimpleDataTable(Filename, dtPersonal)
                        PersonalTableChanged = False

                    Else
                        MsgBox("Personal_Save_Or_Open  file not found")
                    End If
                Catch ex As Exception
                    MsgBox("Personal_Save_Or_Open" & vbNewLine & ex.Message)
                End Try

            Case OpenMode.Output
                Try
                    MsgBox("   frmEditPersonal.dg1.EndEdit()")

                    ' Commits pending row edits so every row is Unchanged before the table is
                    ' written.
                    dtPersonal.AcceptChanges()

                    SaveSimpleDataTable(Filename, dtPersonal)

                Catch ex As Exception
                    MsgBox("Personal_Save_Or_Open" & vbNewLine & ex.Message)
                End Try
        End Select

    End Sub
    ''' <summary>
    ''' Returns a fraction of a day. Each colon-separated part is divided by 24, then by 60 once per
    ''' position, so "12:30" gives 12/24 + 30/1440 ≈ 0.5208. A third part counts as seconds, and Val
    ''' turns non-numeric parts into zero.
    ''' </summary>
    Public Function TimeString_To_Hours(MyTimeString As String) As Single
        Dim mytimes() As String = Split(MyTimeString, ":")
        Dim m As Single = 0
        Dim i As Short
        For i = 0 To UBound(mytimes)
            m = m + (Val(mytimes(i)) / 24 / (60 ^ i))
        Next i
        Return m
    End Function
    ''' <summary>
    ''' Reads H four hex digits at a time, one character per group, and ignores a shorter trailing
    ''' group. For example "05D0" becomes &amp;H05D0 = 1488, then ChrW(1488). Val skips the padding
    ''' spaces that UnicodeToHex writes.
    ''' </summary>
    Public Function HexToUnicode(ByRef H As String) As String
        Dim s As String = ""
        Dim i As Short
        Dim n As Short
        Dim t As String

        For i = 0 To Len(H) - 4 Step 4

            t = "&H" & Mid(H, i + 1, 4)
            n = Val(t)
            If n = 1524 Then n = 34 '  ״
            If n = 1523 Then n = 39 '  ׳
            ' Code 94 gets the same replacement as 1524.
            If n = 94 Then n = 34
            s = s & ChrW(n)

        Next i

        Return s

    End Function

    ''' <summary>
    ''' Writes each character's code in uppercase hex, left-padded with spaces to four characters,
    ''' so "A" (65) gives "  41" for HexToUnicode to read back.
    ''' </summary>
    Public Function UnicodeToHex(ByRef t As String) As String
        Dim s As String = ""
        Dim i As Short
        Dim p As String
        Dim q As String

        For i = 1 To Len(t)
            p = Mid(t, i, 1)
            q = Hex(AscW(p))
            q = Space(4 - Len(q)) + q
            s = s & q
        Next i

        Return s

    End Function

    ''' <summary>
    ''' Starts from the ordinary-day string and changes it only for listed days of Tishrei, Nisan,
    ''' Sivan (either spelling) and Elul. When Chool is True, the 16th and the day after the closing
    ''' day (Tishrei 23, Nisan 22, Sivan 7) also return the holiday string. Otherwise the 16th is an
    ''' intermediate day and the others stay ordinary.
    ''' </summary>
    Public Function Hag(Hy As Short, Hm As Short, Hd As Short, Chool As Boolean) As String
        Dim s As String = "חול"
        Dim t As String = HebMonthNameHeb(Hy, Hm, False)
        Select Case t
            Case "תשרי"
                Select Case Hd
                    Case 1
                        s = "חג"
                    Case 2
                        s = "חג"
                    Case 9
                        s = "חול"
                    Case 10
                        s = "חג"
                    Case 14
                        s = "חול"
                    Case 15
                        s = "חג"
                    Case 16
                        If Chool Then
                            s = "חג"
                        Else
                            s = "חוה^מ"
                        End If
                    Case 17 To 21
                        s = "חוה^מ"
                    Case 22
                        s = "חג"
                    Case 23
                        If Chool Then s = "חג"
                End Select
            Case "ניסן"
                Select Case Hd
                    Case 14
                        s = "חול"
                    Case 15
                        s = "חג"
                    Case 16
                        If Chool Then
                            s = "חג"
                        Else
                            s = "חוה^מ"
                        End If
                    Case 17 To 20
                        s = "חוה^מ"
                    Case 21
                        s = "חג"
                    Case 22
                        If Chool Then s = "חג"
                End Select
            Case "סיוון", "סיון"
                Select Case Hd
                    Case 6
                        s = "חג"
                    Case 5
                        s = "חול"
                    Case 7
                        If Chool Then s = "חג"
                End Select
            Case "אלול"
                Select Case Hd
                    Case 29
                        s = "חול"
                End Select

        End Select

        Return s
    End Function

    ''' <summary>
    ''' The first word goes to a, the second to b, and everything after the second space to c, so "x
    ''' y z w" gives a="x", b="y", c="z w". Outputs that are not reached keep their earlier values,
    ''' and an empty input leaves all three unchanged.
    ''' </summary>
    Public Sub LongTo3(ByRef LongString As String, ByRef c As String, ByRef b As String, ByRef a As String)
        Dim i, j As Short
        LongString = Trim(LongString)
        '    Remove  excess spaces
        For i = 0 To 10
            LongString = Replace(LongString, "  ", " ")
        Next i

        If LongString = "" Then Return

        i = InStr(1, LongString, " ")
        If i = 0 Then
            a = LongString
        Else
            a = Mid(LongString, 1, i - 1)

            j = i
            j = InStr(j + 1, LongString, " ")
            If j = 0 Then
                b = Mid(LongString, i + 1, Len(LongString) - i)
            Else
                b = Mid(LongString, i + 1, j - i - 1)
                c = Mid(LongString, j + 1, Len(LongString) - j)
            End If

        End If

    End Sub
    Public Sub CreateNewDtPersonal(ByRef DT As DataTable)

        Try

            With DT
                .Rows.Clear()
                .Columns.Clear()

                .Columns.Add("תשרי", GetType(String))
                .Columns.Add("מרחשוון", GetType(String))
                .Columns.Add("כסלו", GetType(String))
                .Columns.Add("טבת", GetType(String))
                .Columns.Add("שבט", GetType(String))

                .Columns.Add("אדר", GetType(String))
                .Columns.Add("אדר א'", GetType(String))
                .Columns.Add("אדר ב'", GetType(String))
                .Columns.Add("ניסן", GetType(String))
                .Columns.Add("אייר", GetType(String))
                .Columns.Add("סיוון", GetType(String))
                .Columns.Add("תמוז", GetType(String))
                .Columns.Add("מנחם אב", GetType(String))
                .Columns.Add("אלול", GetType(String))

                Dim i As Short
                For i = 1 To 30
                    .Rows.Add()
                Next
            End With

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub


End Module
