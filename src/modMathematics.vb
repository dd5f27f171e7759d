''' <summary>
''' Degree-based math helpers. The forward trig functions first reduce the angle into [0,360) with
''' Fnw360, then convert to radians for System.Math; the inverse functions return degrees. The Fn
''' helpers wrap values into a 24-hour or unit range using floor, so negative inputs wrap upward.
''' Yinterpolation performs a three-point interpolation on angle samples that may cross 0/360.
''' </summary>
Public Module modMathematics

    Private Const YDAYS As Double = 365.2468222059779
    Private Const PI As Double = 3.14159265358979
    Private Const PI2 As Double = 2 * PI
    Private Const rad As Double = 180 / PI
    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"

#Region "-New Convert----------------------"
    Public Function TicksToSeconds(Ticks As Long) As Long
        ' A tick is 100 ns, so dividing by 10^7 gives seconds. CLng rounds half to even rather
        ' than truncating, so 15,000,000 ticks gives 2.
        Return CLng(Ticks / 10 ^ 7)
    End Function

    Public Function FnRad(w As Double) As Double
        Return (PI2 / 360) * w 'rad='
    End Function
    Public Function FNW24(w As Double) As Double
        ' Int floors, so -1 becomes 23 and 25 becomes 1.
        Return w - Int(w / 24) * 24 'rad='
    End Function
    Public Function Fnw1(w As Double) As Double
        ' Fractional part in [0,1); -0.25 gives 0.75.
        Return w - Int(w) 'rad='
    End Function
#End Region

#Region "Trigonometry Functions"

    Public Function Sine(W As Double) As Double
        Return Math.Sin(DegToRad(Fnw360(W)))
    End Function

    Public Function Cosine(W As Double) As Double
        Return Math.Cos(DegToRad(Fnw360(W)))
    End Function

    Public Function Tangent(W As Double) As Double
        Return Math.Tan(DegToRad(Fnw360(W)))
    End Function

    Public Function ArcTangent(W As Double) As Double
        Return RadToDeg(Math.Atan(W))
    End Function

    Public Function ArcSine(W As Double) As Double
        ' Uses asin(w) = 2·atan(w/(1+√(1−w²))). For w = 1 it gives 2·atan(1) = 90. |W| > 1 makes
        ' Sqrt return NaN.
        Return (2 * ArcTangent(W / (Math.Sqrt(1 - W * W) + 1 - (1.0E-22))))
    End Function

    Public Function ArcCosine(W As Double) As Double
        Return 90 - ArcSine(W)
    End Function

#End Region

#Region "General Functions"

    Public Function Fnw360(W As Double) As Double
        ' The result lies in [0,360) for finite input: 370 gives 10 and -30 gives 330.
        Return W - Int(W / 360) * 360
    End Function

    Public Function DegToRad(W As Double) As Double
        Return (PI / 180) * W
    End Function

    Public Function RadToDeg(W As Double) As Double
        Return rad * W
    End Function

#End Region

    Public Sub Swap(ByRef a As Object, ByRef b As Object)

        Dim Temp As Object = a
        a = b
        b = Temp

    End Sub
    Public Function X0to1(X As Double) As Double
        Return X
    End Function
    ''' <summary>
    ''' Quadratic interpolation through three equally spaced samples, with N as the offset from the
    ''' middle one. Differences larger than 300 are taken as crossing 0/360. Example: 350, 355, 2
    ''' gives a=5, b=7, c=2; N=0.5 yields 355+3.25 = 358.25. The result is not reduced into [0,360).
    ''' </summary>
    Public Function Yinterpolation(ByVal N As Double, ByVal y1 As Double, ByVal y2 As Double, ByVal y3 As Double) As Double
        Dim a As Double = y2 - y1
        If a < -300 Then a += 360
        If a > 300 Then a -= 360
        Dim b As Double = y3 - y2
        If b < -300 Then b += 360
        If b > 300 Then b -= 360
        Dim c As Double = b - a
        Return y2 + (N * (a + b + (N * c))) / 2
    End Function
End Module
