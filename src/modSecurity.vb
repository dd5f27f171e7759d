Imports System.Math

Friend Module modSecurity

    ''' <summary>
    ''' Doubles the name until it reaches at least 20 characters and keeps the first 16. Each
    ''' character becomes a digit from its code plus a table entry, taken mod 10. The 16 digits are
    ''' parsed as a Long. An empty name is first replaced by a fixed string.
    ''' </summary>
    Friend Function User_Name_String_To_Number(Username As String) As Long
        Dim i As Short
        Dim x As Short = 0
        Dim Numb As String = ""
        If Len(Username) = 0 Then Username = "24242454356345*"
        Do
            If Len(Username) < 20 Then
                Username = Username & Username
            Else
                Exit Do
            End If
        Loop
        Username = Mid(Username, 1, 16)
        Dim Tab1() As Byte = {0, 2, 1, 4, 6, 5, 7, 9, 6, 8, 0, 2, 1, 4, 6, 5, 7, 9, 6, 8, 2}
        ' i starts at 1, so Tab1(0) is never read.
        For i = 1 To Len(Username)
            x = Asc(Mid(Username, i, 1))
            Try
            Catch ex As Exception
                ex = ex
            End Try
            Numb = Numb & Chr(48 + ((x + Tab1(i)) Mod 10))
        Next i
        User_Name_String_To_Number = CType(Numb, Long)
    End Function
    ''' <summary>
    ''' Pads the name the same way to 20 characters and turns each pair of characters into one
    ''' character with code 47–120, producing 10 characters.
    ''' </summary>
    Public Function UserNameToPassword(Username As String) As String
        Dim i As Short
        Dim x As Short = 0
        Dim N As Short = 0
        UserNameToPassword = ""
        If Len(Username) = 0 Then Username = "24242454356345*"
        Do
            If Len(Username) < 20 Then
                Username = Username & Username
            Else
                Exit Do
            End If
        Loop
        Username = Mid(Username, 1, 20)
        Dim Tab1() As Byte = {21, 45, 34, 46, 87, 101, 117, 223, 242, 255}
        For i = 1 To Len(Username) Step 2
            x = Asc(Mid(Username, i, 1))
            Try
                N = Asc(Mid(Username, i + 1, 1))
            Catch ex As Exception
            End Try
            ' "/" binds tighter than Mod, so i/2 is taken first; the fractional index is then
            ' rounded half to even when used to index Tab1.
            UserNameToPassword = UserNameToPassword & Chr(CInt(47 + ((x + N + Tab1(i / 2 Mod 9)) Mod 74)))
        Next i
    End Function
    ''' <summary>
    ''' Converts Password with User_Name_String_To_Number and compares it against eight stored
    ''' numbers. A match sets Password_Is_True and Dll_License_Stage and ends the search.
    ''' </summary>
    Friend Sub Check_Password(Password As String)
        Password = Password
        Dim True_Password(7) As Long
        True_Password(0) = 2507943301229367
        True_Password(1) = 1234566222987532
        True_Password(2) = 7646223881809107
        True_Password(3) = 8178799400002250
        True_Password(4) = 8246578104928407
        True_Password(5) = 5010121771755110
        True_Password(6) = 5898547221058762
        True_Password(7) = 5851120537399118
        ' Reset first so that a password matching nothing leaves the flag False.
        Password_Is_True = False
        For i As Short = 0 To True_Password.Length - 1
            If (True_Password(i) = User_Name_String_To_Number(Password)) Then

                Password_Is_True = True
                Select Case i
                    Case 0
                        Dll_License_Stage = 2
                    Case 1
                        Dll_License_Stage = 2
                    Case 2
                        Dll_License_Stage = 2
                    Case 3
                        Dll_License_Stage = 2
                    Case 4
                        Dll_License_Stage = 2
                    Case 5
                        Dll_License_Stage = 2
                        ' Entries 5 and 6 are also checked against the system clock and rejected
                        ' after a fixed cut-off.
                        If Now > #10/31/2010# Then Password_Is_True = False
                    Case 6
                        Dll_License_Stage = 2
                        If Now > #4/30/2011# Then Password_Is_True = False
                    Case 7
                        Dll_License_Stage = 2
                End Select
                Exit For
            End If
        Next
    End Sub
End Module
