Option Explicit On


Public Module modLuchotChay
    Public Const Luchot_Chay_Ext = ".Luchot"
    ''' <summary>
    ''' Forms each table's file path as LuchotChayPath &amp; table name &amp; this extension, both
    ''' when loading and when saving.
    ''' </summary>
    Public dsLuchotChay As New DataSet
    ''' <summary>
    ''' A bare folder prefix: the path is built by plain concatenation, so it needs its own trailing
    ''' separator.
    ''' </summary>
    Public LuchotChayPath As String = ""
    ''' <summary>
    ''' Status of the last lookup. It is "OK" after success, otherwise the table name plus a reason;
    ''' failed lookups still return a zero TimeSpan, so callers must read this to tell failure from
    ''' midnight.
    ''' </summary>
    Public LuchotChayErr As String = "OK"
    ''' <summary>
    ''' Percent-encodes characters whose Asc code lies in 224–250 as "%D7%" plus the hex of the code
    ''' minus 80, and passes all others through unchanged. Example: code 224 gives 224-80 = 144 =
    ''' &amp;H90, so "%D7%90".
    ''' </summary>
    Function ChangeHebStrToCode(Str As String) As String
        Dim Result As String = ""
        Dim AscNum As Short
        For Index As Short = 0 To Str.Length - 1
            AscNum = Asc(Str(Index))
            Select Case AscNum
                Case 224 To 250
                    Result += "%D7%" & Hex(Asc(Str(Index)) - 80)
                Case Else
                    Result += Str(Index)
            End Select
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Shifts each UTF-16 code by one key element, cycling through Key. With Inv True it subtracts,
    ''' so running it again with Inv flipped restores characters whose codes stay below 32000 both
    ''' before and after the shift. Example: Key {3,5} turns "AB" into "DG". An empty Key raises an
    ''' index error.
    ''' </summary>
    Function Luchotu_ENECRYPTION(str As String, Key() As Integer, Inv As Boolean) As String
        Dim j As Integer = -1
        Dim Result As String = ""
        For i As Integer = 0 To str.Length - 1
            j += 1
            If j > Key.Length - 1 Then j = 0
            Dim Achar As Integer = AscW(str(i))

            ' Codes of 32000 and above pass through unshifted.
            If Achar < 32000 Then
                If Inv = True Then
                    Achar -= Key(j)
                Else
                    Achar += Key(j)
                End If
            End If

            Result += ChrW(Achar)
        Next i

        Return Result
    End Function
    ''' <summary>
    ''' Returns the time for a city, region, Hebrew year and set/rise kind. The table is loaded from
    ''' disk on first use; the row comes from the day and the column from the month code. Any
    ''' failure returns zero and records the reason in LuchotChayErr.
    ''' </summary>
    Function GetLuchotChayTimeSpan(ByVal CityName As String, ByVal Region As String, ByVal Set_Or_Rise As String, ByVal HebYear As Short, ByVal HebMonth As Short, ByVal HebDay As Short) As TimeSpan
        Dim TableName As String = Luchot_Chay_Table_Name(CityName, Region, HebYear.ToString, Set_Or_Rise)
        '-----------------------------------------------------------------------
        If dsLuchotChay.Tables.Contains(TableName) = False Then
            ' Loading goes through Luchot_Chay_Add_Table_to_Dataset, so the file is also rewritten
            ' right after it is read.
            If Luchot_Chay_Add_Table_to_Dataset_From_File(LuchotChayPath & TableName & Luchot_Chay_Ext, CityName, Region, HebYear.ToString, Set_Or_Rise) = False Then
                LuchotChayErr = TableName & " not Found"
                Return TimeSpan.FromTicks(0)
            End If
        End If
        '-----------------------------------------------------------------------
        Dim monthName As String = HebMonthNameHeb(HebYear, HebMonth, False)
        '-----------------------------------------------------------------------
        Try
            ' Day 1 maps to row 0. Column names were converted through MonthNameToNum when the
            ' table was added, so the lookup must use the same conversion. A day beyond the table
            ' or a missing month column falls into the Catch below.
            Dim STR As String = dsLuchotChay.Tables(TableName).Rows(HebDay - 1).Item(MonthNameToNum(monthName))
            LuchotChayErr = "OK"
            Return StringToTimeSpan(STR)
        Catch ex As Exception
            LuchotChayErr = TableName & " " & ex.Message
            Return TimeSpan.FromTicks(0)
        End Try
    End Function
    ''' <summary>
    ''' Returns False silently when the file is missing; any other error shows a message box and
    ''' also returns False.
    ''' </summary>
    Public Function Luchot_Chay_Add_Table_to_Dataset_From_File(ByVal Filename As String, ByVal CityName As String, ByVal Region As String, ByVal Year As String, ByVal Set_Or_Rise As String) As Boolean
        Dim DT As New DataTable
        Try
            If FileExist(Filename) = False Then Return False
            OpenSimpleDataTable(Filename, DT)
            Return Luchot_Chay_Add_Table_to_Dataset(DT, CityName, Region, Year, Set_Or_Rise)
        Catch ex As Exception
            MsgBox("Luchot_Chay_Add_Table" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' DT is used only to carry the computed name, and its TableName is overwritten. The function
    ''' returns True even when no table by that name was loaded.
    ''' </summary>
    Public Function Luchot_Chay_Remove_Table_from_Dataset(ByVal DT As DataTable, ByVal CityName As String, ByVal Region As String, ByVal Year As String, ByVal Set_Or_Rise As String) As Boolean
        Try
            DT.TableName = Luchot_Chay_Table_Name(CityName, Region, Year, Set_Or_Rise)
            If dsLuchotChay.Tables.Contains(DT.TableName) Then dsLuchotChay.Tables.Remove(DT.TableName)
            Return True
        Catch ex As Exception
            MsgBox("Luchot_Chay_Add_Table" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function
    Public Function Luchot_Chay_Table_Name(ByVal CityName As String, ByVal Region As String, ByVal Year As String, ByVal Set_Or_Rise As String) As String
        ' Key format is "City~Region~Year~Kind". Luchot_Chay_Add_Table_to_Dataset builds the same
        ' string itself, so both must change together or lookups stop finding loaded tables.
        Luchot_Chay_Table_Name = CityName & "~" & Region & "~" & Year & "~" & Set_Or_Rise
    End Function
    Public Function Luchot_Chay_Add_Table_to_Dataset(ByVal DT As DataTable, ByVal CityName As String, ByVal Region As String, ByVal Year As String, ByVal Set_Or_Rise As String) As Boolean
        Try
            DT.TableName = CityName & "~" & Region & "~" & Year & "~" & Set_Or_Rise
            For i As Short = 0 To DT.Columns.Count - 1
                ' Headers are renamed to the form GetLuchotChayTimeSpan asks for, whatever
                ' spelling the file used.
                DT.Columns(i).ColumnName = MonthNameToNum(DT.Columns(i).ColumnName)
            Next
            If dsLuchotChay Is Nothing Then dsLuchotChay = New DataSet
            ' A DataSet rejects duplicate table names, so an existing table is replaced rather
            ' than added twice.
            If dsLuchotChay.Tables.Contains(DT.TableName) Then dsLuchotChay.Tables.Remove(DT.TableName)
            dsLuchotChay.Tables.Add(DT)
            ' Persists the table under the same name the loader looks for, so the next run can
            ' find it on disk.
            SaveSimpleDataTable(LuchotChayPath & DT.TableName & Luchot_Chay_Ext, DT)
            Return True
        Catch ex As Exception
            MsgBox(DT.TableName & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, , "Luchot_Chay_Add_Table_to_Dataset")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Strips apostrophes, geresh and the substring "מר", then maps Hebrew month names to
    ''' "01A".."12A", with Adar I/II as "06B"/"06C". Unknown names come back trimmed. Example:
    ''' "מרחשוון" becomes "חשוון", which returns "02A".
    ''' </summary>
    Function MonthNameToNumOLD(MonthName As String) As String
        MonthName = MonthName.Replace("'", "")
        MonthName = MonthName.Replace("׳", "")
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
        Return MonthName.Trim
    End Function
End Module
