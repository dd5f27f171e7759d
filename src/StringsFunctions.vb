''' <summary>
''' Module-level helpers that convert text and values: RTF to HTML, time and date strings to Date
''' and TimeSpan values and back, integers to and from Hebrew letter numerals, a line split into
''' three word fields, and text to and from four-hex-digit groups with or without a key shift. The
''' functions keep no state between calls. The module's fields HebLetters, Meot and MeotGeresh are
''' shared by Gim, Gim_0_to_99 and Gim100_to_900, which index into them. Pairs such as UnicodeToHex
''' and HexToUnicode, the two Enecryption functions, TimeToString and StringToTime, and
''' ConvertDateToStr and ConvertStrToDate write and read the same layouts, so a format change on one
''' side must be matched on the other. Several parsers return zero or a fixed fallback value on bad
''' input instead of throwing.
''' </summary>
Public Module StringsFunctions
    Public Const ucMediaPlaylist_SepLetter As String = "|||"
    ''' <summary>
    ''' Loads the RTF into a hidden RichTextBox and walks its text one character at a time, reading
    ''' the selection's font to decide which tags to emit.
    ''' </summary>
    Public Function Rtf_to_Html(ByVal RichText As String) As String
        Dim rtb As New RichTextBox

        rtb.Rtf = RichText

        ' These flags track which inline tags are currently open, so a tag is written only when a
        ' character's style differs from the previous one.
        Dim boldOn, italicOn, underlineOn As Boolean
        boldOn = False
        italicOn = False
        underlineOn = False
        ' Font and FontSize start equal to the opening span written below, so text already in
        ' Arial 12pt adds no extra span.
        Dim Font As String = "Arial"
        Dim FontSize As Integer = 12

        'form the html
        Dim html As String
        html = String.Format("{0}<html>{0}<head><title></title></head>{0}<body>{0}" _
          & "<div style=""text-align: left;""><span style=""font-family: Arial; font-size: 12pt;"">", vbNewLine)

        Dim I As Integer = 0
        Do While I < rtb.Text.Length

            'select one character at time to get properties
            rtb.Select(I, 1)

            'build up font string
            'bold
            If rtb.SelectionFont.Bold = True And boldOn = False Then
                html &= ("<b>")
                boldOn = True
            ElseIf rtb.SelectionFont.Bold = False And boldOn = True Then
                html &= ("</b>")
                boldOn = False
            End If
            'italic
            If rtb.SelectionFont.Italic = True And italicOn = False Then
                html &= ("<i>")
                italicOn = True
            ElseIf rtb.SelectionFont.Italic = False And italicOn = True Then
                html &= ("</i>")
                italicOn = False
            End If
            'underline
            If rtb.SelectionFont.Underline = True And underlineOn = False Then
                html &= ("<u>")
                underlineOn = True
            ElseIf rtb.SelectionFont.Underline = False And underlineOn = True Then
                html &= ("</u>")
                underlineOn = False
            End If
            'font type
            If Font <> rtb.SelectionFont.FontFamily.Name Then
                ' Each font change closes the current span and opens a new one that carries both
                ' family and size, so the span nesting stays one level deep.
                html &= String.Format("</span><span style=""font-family: {0}; font-size: {1}pt;"">", rtb.SelectionFont.FontFamily.Name, FontSize)
                Font = rtb.SelectionFont.FontFamily.Name
            End If
            'font size
            If FontSize <> rtb.SelectionFont.SizeInPoints Then
                html &= String.Format("</span><span style=""font-family: {0}; font-size: {1}pt;"">", Font, rtb.SelectionFont.SizeInPoints)
                FontSize = rtb.SelectionFont.SizeInPoints
            End If

            Dim s As String = rtb.SelectedText
            'write out if any special chars found
            Select Case s
                Case vbCr, vbLf
                    s = "<br />"
                    I += ("<br />".Length - 1)
                Case "&"
                    s = "&amp;"
                    'jump ahead extra chars in loop
                    I += ("&amp;".Length - 1)
                Case "<"
                    s = "&lt;"
                    I += ("&lt;".Length - 1)
                Case ">"
                    s = "&gt;"
                    I += ("&gt;".Length - 1)
                ' A space becomes &nbsp; so runs of spaces keep their width in HTML.
                Case " "
                    s = "&nbsp;"
                    I += ("&nbsp;".Length - 1)
            End Select
            rtb.SelectedText = s
            html &= s
            I += 1
        Loop
        rtb.Dispose()
        Dim rt As String
        ' The DOCTYPE line is placed in front of the assembled markup only after the loop
        ' finishes.
        rt = "<!DOCTYPE HTML PUBLIC "" -// W3C // DTD HTML 4.0 Transitional//EN"" >" & " "
        html = rt & html & String.Format("</span></div>{0}</body>{0}</html>", vbNewLine)
        Rtf_to_Html = html
    End Function
    Public Function ReverseString(ByVal value As String) As String
        Dim chars As Char() = value.ToCharArray()
        Array.Reverse(chars)
        Return New String(chars)
    End Function
    ''' <summary>
    ''' Parts are not zero-padded, so 9:05:03 gives "9:5:3". StringToTime reads this back through
    ''' Val.
    ''' </summary>
    Function TimeToString(DateTime As Date) As String
        Return DateTime.Hour.ToString & ":" & DateTime.Minute.ToString & ":" & DateTime.Second.ToString
    End Function
    ''' <summary>
    ''' Input without a colon gives midnight on 1 Jan 2000. Otherwise the parts are read as hour,
    ''' minute and second, and Val turns any non-numeric part into 0.
    ''' </summary>
    Function StringToTime(Str As String) As Date
        Dim T() As String
        T = Split(Str, ":")
        If T.Length = 1 Then Return New Date(2000, 1, 1, 0, 0, 0)
        Return New Date(2000, 1, 1, Val(T(0)), Val(T(1)), Val(T(2)))
    End Function
    ''' <summary>
    ''' Needs at least two colon-separated parts and every part numeric. "12:30" passes, while "12",
    ''' "12:" and "12:x" fail.
    ''' </summary>
    Function IsTime(Str As String) As Boolean
        Dim Split() As String
        Dim i As Int16
        Split = Microsoft.VisualBasic.Split(Str, ":")
        If Split.Length < 2 Then Return False
        For i = 0 To Split.Length - 1
            If Not IsNumeric(Split(i)) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' A single space may separate the time from an am or pm suffix, in any case. "7:30 PM" passes;
    ''' a double space makes three parts and fails.
    ''' </summary>
    Function IsTimeAmPm(Str As String) As Boolean
        Dim Split() As String
        Split = Microsoft.VisualBasic.Split(Str, " ")
        Select Case Split.Length
            Case 1
                Return IsTime(Str)
            Case 2
                Split(1) = Split(1).ToLower
                Return IsTime(Split(0)) And (Split(1) = "am" Or Split(1) = "pm")
            Case Else
                Return False
        End Select
    End Function
    'HasFraction
    Function HasFraction(str As String) As Boolean
        Return str.Contains("½") Or str.Contains("¼") Or str.Contains("¾")
    End Function
    'HasTimeInDataRow
    Function HasTimeInDataRow(selRow As DataRow) As Boolean
        Dim CellText As String
        Dim Parts() As String
        For i = 0 To selRow.Table.Columns.Count - 1
            CellText = selRow.Item(i).ToString
            If CellText <> "" Then
                Parts = Microsoft.VisualBasic.Split(CellText, ":")
                If Parts.Length > 1 Then
                    Dim ok As Boolean
                    ok = True
                    For j As Int16 = 0 To Parts.Length - 1
                        ok = ok And IsNumeric(Parts(j))
                    Next
                    If ok Then Return ok
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Each character's code is formatted with a leading space and at least two digits, and the
    ''' outer spaces are trimmed, so "AB" gives "65 66".
    ''' </summary>
    Function EnglishLettersToNumeric(EnglishLetters As String) As String
        Dim i As Int16
        Dim OneLetter As String
        Dim OneLetterNumeric As Int16
        Dim NumericStr As String
        NumericStr = ""
        For i = 1 To Len(EnglishLetters)
            OneLetter = Mid(EnglishLetters, i, 1)
            OneLetterNumeric = Asc(OneLetter)
            NumericStr = NumericStr & Format(OneLetterNumeric, " 00")
        Next
        EnglishLettersToNumeric = NumericStr.Trim
    End Function
    'ConvertStrToDate
    Function ConvertStrToDate(str As String, Optional Order As String = "dmy") As Date
        Try
            Dim strs() As String
            strs = str.Split("-")
            If strs.Length < 3 Then Return #9/9/1999#
            Select Case Order
                Case "dmy"
                Case "ymd"
                    Return New Date(2000 + CInt(strs(0)), CInt(strs(1)), CInt(strs(2)))
            End Select
            Return New Date(2000 + CInt(strs(2)), CInt(strs(1)), CInt(strs(0)))
        Catch ex As Exception
        End Try
        Return #9/9/1999#
    End Function
    'ConvertDateToStr
    Function ConvertDateToStr(selDate As Date, Optional Order As String = "dmy") As String
        Select Case Order
            Case "dmy"
            Case "ymd"
                Return Format(selDate.Year - 2000, "00") & "-" & Format(selDate.Month, "00") & "-" & Format(selDate.Day, "00")
        End Select
        Return Format(selDate.Day, "00") & "-" & Format(selDate.Month, "00") & "-" & (selDate.Year - 2000).ToString
    End Function
    ''' <summary>
    ''' Swaps the first and third dash-separated parts and pads each to two digits, so "5-3-7" gives
    ''' "07-03-05". Fewer than three parts raise an index error, which returns "99-09-09".
    ''' </summary>
    Function DmyToYmd(str As String) As String
        Try
            Dim strs() As String
            strs = str.Split("-")
            Return Format(Val(strs(2)), "00") & "-" & Format(Val(strs(1)), "00") & "-" & Format(Val(strs(0)), "00")
        Catch ex As Exception
        End Try
        Return "99-09-09"
    End Function
    ''' <summary>
    ''' Two parts are hours and minutes. A minute part ending in a quarter, half or three-quarter
    ''' sign adds 15, 30 or 45 seconds, so "3:12½" gives 3h 12m 30s. Three parts are h:m:s; any
    ''' other count gives zero.
    ''' </summary>
    Function StringToTimeSpan(Str As String) As TimeSpan
        Dim T() As String
        Dim Result As TimeSpan
        T = Split(Str, ":")
        Dim HasFra As Boolean = True
        Select Case T.Length
            Case 2
                HasFra = HasFraction(T(1))
                If Not HasFra Then
                    Result = New TimeSpan(Val(T(0)), Val(T(1)), 0)
                ElseIf HasFra = True Then
                    Dim Fraction As String
                    Dim Min As Int16
                    ' Only the last character is taken as the fraction. When the sign sits
                    ' elsewhere, no case matches and Result stays a zero TimeSpan.
                    Fraction = Right(T(1), 1)
                    Min = Val(T(1).Replace(Fraction, ""))
                    Select Case Fraction
                        Case "¼"
                            Result = New TimeSpan(Val(T(0)), Min, 15)
                        Case "½"
                            Result = New TimeSpan(Val(T(0)), Min, 30)
                        Case "¾"
                            Result = New TimeSpan(Val(T(0)), Min, 45)
                        Case Else
                    End Select
                End If
            Case 3
                Result = New TimeSpan(Val(T(0)), Val(T(1)), Val(T(2)))
            Case Else
                Result = New TimeSpan(0)
        End Select
        Return Result
    End Function
    Function TimeSpanToString(TS As TimeSpan) As String
        ' The span's ticks become a Date counted from 1 Jan 0001, and only the clock part is
        ' formatted. Whole days are therefore dropped: 26 hours gives "02:00:00".
        TimeSpanToString = Format(New Date(TS.Ticks), "HH:mm:ss")
    End Function
    ''' <summary>
    ''' Str puts a sign space before the digits, which Trim removes. Each decimal digit d is then
    ''' replaced by the character at position d+1 of PNum.
    ''' </summary>
    Public Function ParsiNumbers(I As Int16) As String
        Dim PNum As String
        Dim ONum As String
        PNum = "۰۱۲۳۴۵۶۷۸۹"
        Dim IStr As String = ""
        Dim IDig As String = ""
        Dim ID As Int16
        ParsiNumbers = ""
        IStr = Trim(Str(I))
        For ID = 1 To Len(IStr)
            IDig = Mid(IStr, ID, 1)
            ONum = Mid(PNum, Val(IDig) + 1, 1)
            ParsiNumbers = ParsiNumbers & ONum
        Next
    End Function
    ''' <summary>
    ''' Removes a single trailing CR-LF pair, so "abc" followed by two CR-LF pairs keeps one.
    ''' </summary>
    Function DeleteLastEnter(Str As String)
        Try
            If Str = "" Then Return Str
            With Str
                If .Length >= 2 AndAlso .Substring(.Length - 2, 2) = vbCrLf Then
                    Return .Substring(0, .Length - 2)
                Else
                    Return Str
                End If
            End With
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Function LastDirectory(FileName As String) As String
        Dim I As Int16 = 1
        Dim J As Int16 = 1
        Do
            J = InStr(I, FileName, "\")
            If J = 0 Then Exit Do
            I = J + 1
        Loop
        LastDirectory = Mid(FileName, I)
    End Function
    ''' <summary>
    ''' Reads the input in four-character hex groups and subtracts a key value from each code; a
    ''' trailing group shorter than four characters is ignored. KeyIndex is advanced before use, so
    ''' the key is read from index 1 and wraps to 0, the same sequence UnicodeToHexEnecryption adds
    ''' with.
    ''' </summary>
    Function HexToUnicodeEnecryption(H As String, Key() As Integer) As String
        HexToUnicodeEnecryption = ""
        Dim I As Integer
        Dim KeyIndex As Integer = 0
        For I = 0 To H.Length - 4 Step 4
            KeyIndex += 1
            If KeyIndex > Key.Length - 1 Then KeyIndex = 0
            ' Val skips the spaces that the encoder uses as padding, so "&H  41" reads as 65.
            Dim O As String = "&H" + Mid(H, I + 1, 4)
            Dim sh As Integer
            sh = Val(O) - Key(KeyIndex)
            HexToUnicodeEnecryption = HexToUnicodeEnecryption & ChrW(sh)
        Next
    End Function
    ''' <summary>
    ''' Adds a cycling key value to each character code and writes it as four hex digits,
    ''' left-padded with spaces. A code plus key above FFFF would need five digits, and Space would
    ''' then be given a negative count.
    ''' </summary>
    Function UnicodeToHexEnecryption(t As String, Key() As Integer) As String
        UnicodeToHexEnecryption = ""
        Dim I As Integer
        Dim KeyIndex As Int16 = 0
        Dim s As String
        Dim OneIns As String
        Dim Ins As String = ""
        Dim InsCount As Int16 = 0
        For I = 1 To Len(t)
            KeyIndex = KeyIndex + 1
            If KeyIndex > Key.Length - 1 Then KeyIndex = 0
            s = Mid(t, I, 1)
            OneIns = Hex(AscW(s) + Key(KeyIndex))
            OneIns = Space(4 - Len(OneIns)) & OneIns
            Ins = Ins & OneIns
            InsCount = InsCount + 1
            ' Groups are collected in Ins and appended to the result every 501 characters, which
            ' keeps most concatenations on a short string.
            If InsCount > 500 Then
                UnicodeToHexEnecryption = UnicodeToHexEnecryption & Ins
                Ins = ""
                InsCount = 0
            End If
        Next
        UnicodeToHexEnecryption = UnicodeToHexEnecryption & Ins
    End Function
    Function TimeStrToTimeSpan(TimeStr As String) As TimeSpan
        TimeStr = TimeStr.ToLower
        Dim Result As New TimeSpan()
        ' Am is set by any "a" in the lowered text, checked before the suffixes are removed.
        Dim ToAdd As Int16 = 0, Am As Boolean = TimeStr.Contains("a")
        If TimeStr.Contains("am") Then TimeStr = TimeStr.Replace("am", "")
        If TimeStr.Contains("a") Then TimeStr = TimeStr.Replace("a", "")
        ' The pm or p suffix adds 12 to the hour, so 7:30 pm gives 19:30, while 12 pm stays 12:00
        ' and 12 am is 0:00. Val ignores the space left before the suffix. More than three parts
        ' give zero.
        If TimeStr.Contains("pm") Then
            TimeStr = TimeStr.Replace("pm", "")
            ToAdd = 12
        End If
        If TimeStr.Contains("p") Then
            TimeStr = TimeStr.Replace("p", "")
            ToAdd = 12
        End If
        Dim strs() As String
        strs = TimeStr.Split(":")
        ' The hour test uses strs(0) after the suffix letters are stripped.
        If Val(strs(0)) = 12 And (ToAdd = 12 Or Am) Then ToAdd -= 12
        Select Case strs.Length
            Case 1
                Result = New TimeSpan(ToAdd + Val(strs(0)), 0, 0)
            Case 2
                Result = New TimeSpan((ToAdd + Val(strs(0))), Val(strs(1)), 0)
            Case 3
                Result = New TimeSpan(ToAdd + Val(strs(0)), Val(strs(1)), Val(strs(2)))
            Case Else
                Result = New TimeSpan(0)
        End Select
        Return Result
    End Function
    ''' <summary>
    ''' Reverses UnicodeToHex, group by group. Three codes are remapped before conversion: 1524 and
    ''' 94 become 34, and 1523 becomes 39.
    ''' </summary>
    Function HexToUnicode(H As String) As String
        Dim I As Int16
        Dim M As String
        Dim N As Int16
        HexToUnicode = ""
        For I = 0 To Len(H) - 4 Step 4
            M = "&H" & Mid(H, I + 1, 4)
            N = Val(M)
            If N = 1524 Then N = 34
            If N = 1523 Then N = 39
            If N = 94 Then N = 34
            HexToUnicode = HexToUnicode & ChrW(N)
        Next
    End Function
    ''' <summary>
    ''' Each character becomes its code in hex, left-padded with spaces to four characters, so "A"
    ''' gives "  41".
    ''' </summary>
    Function UnicodeToHex(t As String) As String
        Dim I As Int16
        Dim S As String
        Dim N As String
        UnicodeToHex = ""
        For I = 1 To Len(t)
            S = Mid(t, I, 1)
            N = Hex(AscW(S))
            N = Space(4 - Len(N)) & N
            UnicodeToHex = UnicodeToHex & N
        Next
    End Function
    ''' <summary>
    ''' If the text starts with a quote, the local part must be quoted. Otherwise it is made of
    ''' allowed symbols with no two dots in a row and must end in a letter or digit before "@". The
    ''' domain is either four bracketed 1–3 digit groups or dotted labels ending in 2 to 6 letters.
    ''' </summary>
    Function IsValidEmail(strIn As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(strIn, "^(?(" & """" & ")("".+?""@)|(([0-9a-zA-Z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-zA-Z])@))(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,6}))$")
    End Function
    ''' <summary>
    ''' Splits a line into a, b and c by word count. Up to three words give one word each; four give
    ''' a="w1 w2", b="w3", c="w4"; five or more give a="w1 w2", b="w3 w4" and c as the rest, so "A B
    ''' C D E F" gives "A B", "C D", "E F".
    ''' </summary>
    Sub LongTo3Advance(LongString As String, ByRef c As String, ByRef b As String, ByRef a As String)
        Dim a1 As String = ""
        Dim b1 As String = ""
        Dim c1 As String = ""
        Dim a2 As String = ""
        Dim b2 As String = ""
        Dim c2 As String = ""
        ' LongTo3 takes its outputs in c, b, a order, so here c1 is the first word, a2 the second
        ' and a1 the rest of the line.
        LongTo3(LongString, a1, a2, c1)
        ' The rest is split again only when it has at least two words; b2 is then its first word,
        ' b1 its second and c2 anything after.
        If InStr(a1, " ") > 0 Then
            LongTo3(a1, c2, b1, b2)
        Else
            c2 = ""
            b1 = ""
            b2 = ""
        End If
        If b2 = "" Then ' only one
            a = c1
            b = a2
            c = a1
        ElseIf b1 = "" Then
            a = c1 & " " & a2
            b = a1
            c = b2
        ElseIf c2 = "" Then
            a = c1 & " " & a2
            b = b2
            c = b1
        Else
            a = c1 & " " & a2
            b = b2 & " " & b1
            c = c2
        End If
    End Sub
    ''' <summary>
    ''' The parameters are named c, b, a in that order: a gets the first word, b the second and c
    ''' everything after. Outputs that are not reached keep the caller's values, so callers pass
    ''' them in as "".
    ''' </summary>
    Sub LongTo3(ByRef LongString As String, ByRef c As String, ByRef b As String, ByRef a As String)
        Dim i As Int16
        Dim M, N As Int16
        LongString = Trim(LongString)
        ' Eleven passes of double-to-single replacement collapse long runs of spaces, and the
        ' caller's string is left normalised because LongString is ByRef.
        For i = 0 To 10
            LongString = Replace(LongString, "  ", " ")
        Next i
        If LongString = "" Then Exit Sub
        M = InStr(1, LongString, " ")
        If M = 0 Then
            a = LongString
            Exit Sub
        Else
            a = Mid(LongString, 1, M - 1)
        End If
        N = M
        N = InStr(N + 1, LongString, " ")
        If N = 0 Then
            b = Mid(LongString, M + 1, Len(LongString) - M)
        Else
            b = Mid(LongString, M + 1, N - M - 1)
            c = Mid(LongString, N + 1, Len(LongString) - N)
        End If
    End Sub 'STRINGS
    ''' <summary>
    ''' Reads a thousands letter, a geresh and then letters that are summed: the part before the
    ''' mark is valued ×1000. A string without the mark leaves no Splits(1). Characters missing from
    ''' LetterValue, such as gershayim, add 0.
    ''' </summary>
    Public Function ArcGim(GimStr As String) As Int16
        If GimStr.Substring(0, 1) <> "׳" And 0 Then
            If ShowMsgBox Then MsgBox("ArcGim לא חושב")
            Return 0
        End If
        Dim Splits() As String
        Splits = Split(GimStr, "׳")
        ArcGim = LetterValue(Splits(0)) * 1000
        For i As Int16 = 0 To Splits(1).Length - 1
            ArcGim = ArcGim + LetterValue(Splits(1).Substring(i, 1))
        Next
    End Function
    ''' <summary>
    ''' Sums the letter values of every character, with no thousands handling. Unknown characters
    ''' count 0.
    ''' </summary>
    Public Function ArcGimNoElef(GimStr As String) As Int16
        Dim res As Int16 = 0
        For i As Int16 = 0 To GimStr.Length - 1
            res = res + LetterValue(GimStr(i))
        Next
        Return res
    End Function

    ''' <summary>
    ''' Only the single letters in the table have values; any other string, including one of several
    ''' characters, returns 0.
    ''' </summary>
    Function LetterValue(Letter As String) As Int16
        LetterValue = 0
        Select Case Letter
            Case ""
                Return 0
            Case "א"
                Return 1
            Case "ב"
                Return 2
            Case "ג"
                Return 3
            Case "ד"
                Return 4
            Case "ה"
                Return 5
            Case "ו"
                Return 6
            Case "ז"
                Return 7
            Case "ח"
                Return 8
            Case "ט"
                Return 9
            Case "י"
                Return 10
            Case "כ"
                Return 20
            Case "ל"
                Return 30
            Case "מ"
                Return 40
            Case "נ"
                Return 50
            Case "ס"
                Return 60
            Case "ע"
                Return 70
            Case "פ"
                Return 80
            Case "צ"
                Return 90
            Case "ק"
                Return 100
            Case "ר"
                Return 200
            Case "ש"
                Return 300
            Case "ת"
                Return 400
        End Select

    End Function
    ''' <summary>
    ''' Writes the octal form and expands each octal digit into three bits, so leading zeros appear:
    ''' 5 gives "101" and 8 ("10") gives "001000".
    ''' </summary>
    Public Function Binary(Num As Int16) As String
        Dim I As Int16
        Dim S As String
        Dim ocnum As String
        ocnum = Oct(Num)
        Binary = ""
        For I = 0 To ocnum.Length - 1
            S = ocnum.Substring(I, 1)
            Select Case S
                Case "0"
                    Binary = Binary + "000"
                Case "1"
                    Binary = Binary + "001"
                Case "2"
                    Binary = Binary + "010"
                Case "3"
                    Binary = Binary + "011"
                Case "4"
                    Binary = Binary + "100"
                Case "5"
                    Binary = Binary + "101"
                Case "6"
                    Binary = Binary + "110"
                Case "7"
                    Binary = Binary + "111"
            End Select
        Next
    End Function

    ''' <summary>
    ''' Builds a Hebrew letter numeral. The thousands digit becomes one letter from HebLetters, with
    ''' a geresh when WithGeresh is set. The remainder is built greedily from the values in M,
    ''' highest first, each used at most once per pass, with an extra 400 taken first. Zero returns
    ''' a fixed phrase, values above 9999 return "####", and a negative number gets "-" appended to
    ''' the numeral of its absolute value.
    ''' </summary>
    Public Function Gim(Number As Int16, Optional WithGeresh As Boolean = True) As String
        Dim I, V, N, Tk, Tr As Int16
        Dim M(22) As String
        Dim S As String = ""
        Dim ISneg As Int16
        N = Number
        If N > 9999 Then
            Return "####"
        ElseIf N = 0 Then
            Return "לפני הבריאה"
        ElseIf N < 0 Then
            ISneg = -1
            N = Math.Abs(N)
        End If
        ' M(1..9) hold 1–9, M(10..18) hold 10–90 and M(19..22) hold 100–400, matching the 1-based
        ' positions in HebLetters used by Mid below.
        For I = 1 To 9
            M(I) = CInt(I)
        Next
        For I = 1 To 9
            M(I + 9) = I * 10
        Next
        For I = 1 To 4
            M(I + 18) = I * 100
        Next
        Tk = Int(N / 1000)
        If Tk >= 1 Then
            S = Mid(HebLetters, Tk, 1)
        End If
        If WithGeresh And S.Length > 0 Then S = S + "׳"
        Tr = N Mod 1000
        ' An exact multiple of 1000 gets a word instead of letters. For 1000 that word replaces S;
        ' for larger multiples it is appended after the letter.
        If Tr = 0 Then
            If Tk = 1 Then
                S = " אלף"
            ElseIf Tk > 1 Then
                S = S + " אלפים"
            ElseIf Tk = 0 Then
            End If
            If ISneg = -1 Then S = S + "-"
            Return S
        End If
        ' Worked example for 785: ת takes 400 leaving 385, then 300 leaves 85, 80 leaves 5, and 5
        ' ends at 0, giving four letters.
        If Tr >= 400 Then
            S = S + "ת"
            Tr = Tr - 400
        End If
        For I = 22 To 0 Step -1
            V = M(I)
            If V > 0 Then
                If Tr >= V Then
                    S = S + Mid(HebLetters, I, 1)
                    Tr = Tr - V
                End If
            End If
        Next I
        ' The greedy pass would end 15 and 16 in י followed by ה or ו; those pairs are replaced
        ' with ט followed by ו or ז.
        If Len(S) > 1 Then
            If Mid(S, Len(S), 1) = "ה" And Mid(S, Len(S) - 1, 1) = "י" Then S = Left(S, Len(S) - 2) & "טו" '15
            If Mid(S, Len(S), 1) = "ו" And Mid(S, (Len(S) - 1), 1) = "י" Then S = Left(S, Len(S) - 2) & "טז" '16
        End If
        ' N is the position of the thousands geresh, or 0 without one. When at least two letters
        ' follow it, gershayim go before the last letter; a lone letter gets a geresh.
        If WithGeresh Then
            N = InStr(S, "׳")
            If Len(S) - N >= 2 Then S = Left(S, Len(S) - 1) + "״" + Right(S, 1)
            If Len(S) = 1 Then S = S + "׳"
        End If
        If ISneg = -1 Then S = S + "-"
        Return S
    End Function

    ''' <summary>
    ''' N / 100 is a floating division that is rounded when used as an index, so N is expected in
    ''' whole hundreds: 300 selects index 3.
    ''' </summary>
    Function Gim100_to_900(N As Int16, WithGeresh As Boolean) As String
        If WithGeresh Then Return MeotGeresh(N / 100)
        Return Meot(N / 100)
    End Function
    ''' <summary>
    ''' Tens letters come from HebLetters(Tens + 8) with 0-based Chars indexing, so Tens=2 selects
    ''' the 11th letter. Ones=5 or 6 with Tens=1 use ט plus the next ones letter, giving 9+6 and
    ''' 9+7.
    ''' </summary>
    Function Gim_0_to_99(N As Byte, WithGeresh As Boolean) As String
        If N > 99 Then MsgBox("N=" & N.ToString)
        Dim Tens, Ones As Byte
        Gim_0_to_99 = ""
        Tens = Int(N / 10)
        Ones = N - Tens * 10
        Select Case Tens
            Case 0
                Gim_0_to_99 = ""
            Case 1
                If Ones = 5 Or Ones = 6 Then
                    Gim_0_to_99 = "ט"
                    Ones = Ones + 1
                Else
                    Gim_0_to_99 = "י"
                End If
            Case Else
                Gim_0_to_99 = HebLetters(Tens + 8)

        End Select
        ' A round ten returns a single letter without marks; otherwise gershayim are placed
        ' between the tens and ones letters when requested.
        If Ones = 0 Then Exit Function
        If Tens > 0 Then If WithGeresh Then Gim_0_to_99 = Gim_0_to_99 & "״"
        Gim_0_to_99 = Gim_0_to_99 & HebLetters(Ones - 1)
    End Function

    ''' <summary>
    ''' Part J is divided by 24 and by 60 to the power J, so the result is a fraction of a day:
    ''' "12:30" gives 0.5 + 30/1440 ≈ 0.521.
    ''' </summary>
    Public Function TimeString_To_Hours(MyTimeString As String) As Single
        Dim Split() As String
        Dim J As Int16
        Split = Microsoft.VisualBasic.Split(MyTimeString, ":")
        TimeString_To_Hours = 0
        For J = 0 To UBound(Split)
            TimeString_To_Hours = TimeString_To_Hours + Val(Split(J)) / 24 / 60 ^ J
        Next
    End Function

    ''' <summary>
    ''' Only characters with code below 256 are remapped, through their ANSI code: 224–250 shift up
    ''' by 1264 (224 becomes 1488), 39 becomes 1523, 34 and 94 become 1524, and 58 becomes 1475.
    ''' Others pass unchanged.
    ''' </summary>
    Public Function AnsiToUnicode(ByRef a As String) As String
        Dim W, I As Int16
        Dim S As String
        AnsiToUnicode = ""
        For I = 1 To Len(a)
            S = Mid(a, I, 1)
            W = AscW(S)
            If W < 256 Then
                W = Asc(S)
                Select Case W
                    Case 224 To 250
                        W = W + 1264
                    Case 39
                        W = 1523
                    Case 34, 94
                        W = 1524
                    Case 58
                        W = 1475
                    Case Else
                        W = W
                End Select
            End If
            AnsiToUnicode = AnsiToUnicode & ChrW(W)
        Next
    End Function 'STRINGS
    ''' <summary>
    ''' A fixed TimeSpan of 99 days, 9 hours, 9 minutes and 9 seconds.
    ''' </summary>
    Public NoTimeSpanZman As New TimeSpan(99, 9, 9, 9)
    Public sLanguage() As String = {"English", "Hebrew", "Russian", "French", "Spanish", "Yiddish", "Persian"}
    ''' <summary>
    ''' The 22 letters in ascending numeric value. Gim reads them 1-based with Mid, and Gim_0_to_99
    ''' reads them 0-based by index.
    ''' </summary>
    Private Const HebLetters As String = "אבגדהוזחטיכלמנסעפצקרשת"
    ''' <summary>
    ''' Indexed by hundreds 0–9. MeotGeresh holds the same letters with gershayim before the last
    ''' letter of multi-letter entries.
    ''' </summary>
    Private Meot() As String = {"", "ק", "ר", "ש", "ת", "תק", "תר", "תש", "תת", "תתק"}
    Private MeotGeresh() As String = {"", "ק", "ר", "ש", "ת", "ת״ק", "ת״ר", "ת״ש", "ת״ת", "תת״ק"}

End Module
