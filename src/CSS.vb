''' <summary>
''' Groups the value-type records that the other classes pass around: civil and Hebrew dates, place
''' settings, zmanim base-time templates, star positions, day-name flags and text records. Because
''' they are structures, assigning one copies it. A caller that takes a template such as a BaseTime
''' and edits a field therefore changes only its own copy. Of these, PlaceProperties and BaseTime
''' are read most by the classes here. A place's zone and summer offsets are added together to form
''' its clock offset, and a BaseTime is handed to ModCalculateZmanim.CalcBaseTime.
''' </summary>
Public Class CSS
    Public Structure TwoStrings
        Dim A As String
        Dim B As String
    End Structure
    Public Structure BaseTime
        Dim Type As String  'Sunset, Sunrise, 8_5, JewishDayStart end of Shabat
        Dim Num As Single      'Number of minutes to before or after Base Time
        Dim SetOrRiseAltitude As Single 'Elevation
        ''' <summary>
        ''' This is three-state rather than Boolean; cShabatTimes fills it from a Boolean as 0 or 1,
        ''' never the indeterminate state.
        ''' </summary>
        Dim ConsiderLocationAlt As System.Windows.Forms.CheckState
        Dim JD As Double 'SunRise, SunSet
        Dim HasMaxTime As Boolean
        Dim MaxTimeSeconds As Integer
    End Structure
    Structure Date_And_Message
        Dim dDate As Civil_Date
        Dim tText As String 'Message
    End Structure

    Structure Civil_Date
        Dim Day As Short
        Dim Month As Short
        Dim Year As Short
        Dim Hours As Double 'With days Fraction
    End Structure
    Structure Hebrew_Date
        Dim Day As Short
        Dim Month As Short
        Dim Year As Short
        Dim Hours As Double 'With days Fraction
        Dim DayOfWeek As Short
    End Structure
    Structure Hebrew_Date_1
        Dim Day As Short
        Dim Month As Short
        Dim Ibur As Short
        Dim Year As Short
        Dim Hours As Double 'With days Fraction
        Dim DayOfWeek As Short
    End Structure
    Structure PlaceProperties
        Dim HebName As String
        Dim EngName As String
        Dim nLongitude As Single
        Dim nLatitude As Single
        Dim nTimeZone As Single
        ''' <summary>
        ''' Added to nTimeZone wherever a clock offset is built, e.g. zone 2 plus summer 1 gives the
        ''' offset 3 used for JD conversion and time formatting.
        ''' </summary>
        Dim nSummer As Single
        ''' <summary>
        ''' cHebrewDate uses this height to lower the rise/set altitude when asked to; a negative
        ''' height raises it instead.
        ''' </summary>
        Dim iHeight As Integer
        Dim Candle_Light_Time As Integer
        ''' <summary>
        ''' cHebrewDate.IsChool compares the trimmed value with "Israel".
        ''' </summary>
        Dim sRegion As String
        Dim sTag As String
        Dim ConsiderHeightOnSunset As Boolean
    End Structure
    Structure StarData
        Dim Longitude As Double
        Dim Latitude As Double
        Dim RightAscension As Double
        Dim Declination As Double

        Dim GeoAltitude As Double
        Dim Parallax As Double
        Dim Refraction As Double
        Dim Altitude As Double

        Dim Azimuth As Double
        Dim HourAngle As Double
    End Structure
    Structure DayNamePro
        Dim Zioni As Boolean
        Dim EruvTavshilin As Boolean
        Dim YmeRoshChodesh As Boolean
        Dim ShabatMevarchin As Boolean
        Dim Hilulot As Boolean
        Dim Nesieem As Boolean
        Dim Shovavim As Boolean
        Dim Bahab As Boolean
        Dim GeshamimChool As Boolean
    End Structure
    Structure Book
        Dim Name As String
        Dim NumberPages As Short
        Dim PageNum1 As Boolean
    End Structure
    Structure StringAndNumber
        Dim Str As String
        Dim Num As Short
    End Structure
    Structure StringAndNumberAndBoolean
        Dim Str As String
        Dim Num As Short
        Dim Bool As Boolean
    End Structure
    Structure HaftaraData
        Dim sParasha As String
        Dim sAshknazPasuq As String
        Dim sAshknazPereq As String
        Dim sSpharadPasuq As String
        Dim sSpharadPereq As String
        Dim sChabadPasuq As String

    End Structure


End Class
