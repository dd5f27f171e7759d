Public Class cCivilDate

    Private JD As Double, Hrs As Single
    ''' <summary>
    ''' Short holds each calendar field only within -32768 through 32767.
    ''' </summary>
    Private Year, Month, Day As Short

End Class
