''' <summary>
''' Hebrew names of the minhag options, given as string constants.
''' </summary>
Public Class cMinhag
    ' Minhagim
    Public Const Askenazim As String = "אשכנזים"
    Public Const Sefardim As String = "ספרדים"
    Public Const Temanim As String = "תימנים"
    Public Const Chabadim As String = "חבדים"
End Class
