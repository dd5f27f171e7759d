Public Class cClock
    ''' <summary>
    ''' Each mode is a distinct Byte; other Byte values match none.
    ''' </summary>
    Public Const Winter As Byte = 0
    Public Const Summer As Byte = 1
    Public Const Auto As Byte = 2
    'Values for DST parameter.
End Class
