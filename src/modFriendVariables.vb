''' <summary>
''' Holds program-wide state (password, demo and license-stage values) plus constant codes for view
''' options and license levels.
''' </summary>
Module modFriendVariables
    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"
    Public Password_Is_True As Boolean = False
    Friend Dll_License_Stage As Byte
    Public Demo As Boolean = False

    ' VIEW IN GENERAL
    Public Const ViewOpt_Herbst_Month As Short = 2000
    Public Const ViewOpt_Herbst_Day As Short = 2001

    ''' <summary>
    ''' License levels use Byte values that match the type of Dll_License_Stage.
    ''' </summary>
    Public Const Dll_License_Stage_Free As Byte = 0
    Public Const DLL_License_Stage_Normal As Byte = 1
    Public Const DLL_License_Stage_Advance As Byte = 2
End Module
