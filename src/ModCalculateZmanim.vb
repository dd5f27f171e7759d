' Holds the shared constants of ModCalculateZmanim: the four-digit zman ID format, file-property
' keys whose leading digit is their field index, and the Special_Day codes that CalculateZmanim
' selects on.
Option Explicit On
Option Strict On
Imports System.Web.Script.Serialization

Public Module ModCalculateZmanim
    Public Const FormatZmanimID As String = "0000"
    Public SpecialZmanimArr() As String
    Public LocationTableChanged As Boolean = False
    Public Const PR_Location As String = "0_Locations"
    Public Const PR_Region As String = "1_Region"
    Public Const PR_SpecialLocation As String = "2_SpecialLocation"
    Public Const PR_MoladotTimeMode As String = "3_MoladotTimeMode"
    Public Const PR_ShortTimeString As String = "4_ShortTimeString"

    ''' <summary>
    ''' Codes 1–7 are compared with the JdToDay weekday number, so the shift equals their
    ''' difference. Codes 8 and 9 start forward searches, and code 10 shifts back by today's number.
    ''' </summary>
    Public Const Zman_None As Byte = 0
    Public Const Zman_Sunday As Byte = 1
    Public Const Zman_Monday As Byte = 2
    Public Const Zman_Tuesday As Byte = 3
    Public Const Zman_Wednesday As Byte = 4
    Public Const Zman_Thursday As Byte = 5
    Public Const Zman_Erev_Shabat As Byte = 6
    Public Const Zman_Shabat As Byte = 7
    Public Const Zman_NextYomHadlaka As Byte = 8
    Public Const Zman_NextMotzae As Byte = 9
    Public Const Zman_Last_Shabat As Byte = 10
    Public dtPersonal As DataTable

    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"

  End Module
