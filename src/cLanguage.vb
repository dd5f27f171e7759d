''' <summary>
''' Byte language codes passed as Language or TextLanguage arguments; cHebrewDate tests for Hebrew
''' and English.
''' </summary>
Public Class cLanguage
    'Languages
    Public Const English As Byte = 0
    Public Const Hebrew As Byte = 1
    Public Const Russian As Byte = 2
    Public Const French As Byte = 3
    Public Const Spanish As Byte = 4
    Public Const Yiddish As Byte = 5
    Public Const Persian As Byte = 6
    Public Const Portuguese As Byte = 7

End Class
