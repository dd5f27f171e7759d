''' <summary>
''' Exposes the date, zmanim and calendar routines through one entry object that a caller builds
''' with a password. The constructor checks the password and sets a default place. It then loads the
''' location table and the sorted day-description view from embedded text resources, so both exist
''' before any location lookup. Most members forward to the calculation modules. The place state
''' kept here is MySP, which is replaced whenever a Hebrew location name is assigned. Zmanim methods
''' are chosen by the string constants below, each mapping to one embedded text table, and unknown
''' names fall back to the Ashkenazi one.
''' </summary>
Public Class Gate


    'Zmanim Methods:
    Public Const M_Ashkenazi As String = "Ashkenazi"
    Public Const M_Ashkenazi_Short As String = "Ashkenazi_Short"
    Public Const M_Sefaradi As String = "Sefaradi"
    Public Const M_Europe As String = "Europe"
    Public Const M_Tokatzinski As String = "Tokatzinski"
    Public Const M_Levana As String = "Levana"
    Public Const M_HaKotel As String = "HaKotel"
    Public Const M_Kise_Rachamim As String = "Kise_Rachamim"
    Public Const M_Temanim As String = "Temanim"

    Dim ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"
    Private clsContent1 As New cContent

    Private MyHebLocationName As String

    Private dtLocations As New DataTable
    Private MyPassword As String = ""

    Private mySpecialZmanimFileName As String = ""
    ''' <summary>
    ''' Assigning a path also reads that file as Unicode text, split on CRLF, into
    ''' ModCalculateZmanim.SpecialZmanimArr. If reading fails, the exception is swallowed: the name
    ''' is still stored and the array keeps its previous contents.
    ''' </summary>
    Public Property prSpecialZmanimFileName As String
        Get
            Return mySpecialZmanimFileName
        End Get
        Set(value As String)
            mySpecialZmanimFileName = value
            Try
                ModCalculateZmanim.SpecialZmanimArr = Split(ModFiles.OpenUnicodeTextFile(mySpecialZmanimFileName), vbCrLf)

            Catch ex As Exception

            End Try
        End Set
    End Property

    Friend ReadOnly Property GetPassword As String
        Get
            Return MyPassword
        End Get
    End Property
    ''' <summary>
    ''' The Region index is used only on assignment; the getter returns the last assigned name
    ''' whatever region is passed. Setting a name looks it up in dtLocations and replaces MySP with
    ''' the place found.
    ''' </summary>
    Default Friend Property HebLocationName(Region As String) As String
        Get
            Return MyHebLocationName
        End Get
        Set(value As String)
            MyHebLocationName = value
            MySP = ModCalculateZmanim.NameToLocationProperties(MyHebLocationName, Region, False, dtLocations, False, False, "")
        End Set

    End Property

    ''' <summary>
    ''' Set to PlaceDataByNumber(0) by the constructor until a location name is assigned.
    ''' </summary>
    Public MySP As CSS.PlaceProperties 'PlaceProperties


    ''' <summary>
    ''' Returns three clock strings in the fixed order sunrise, midday, sunset. Rise and set use the
    ''' -0.833 altitude and the event nearest the day's JD. Both the JD and the formatting use TP's
    ''' nTimeZone plus nSummer, not MySP.
    ''' </summary>
    Function Sunrise_Midday_Sunset_Strings(MyDate As CSS.Civil_Date, TP As CSS.PlaceProperties) As String()
        Dim MyStrings(2) As String
        Dim MySunset, MySunrise, MidDay As Double
        Dim Altitude As Single = -0.833
        Dim JD = ModCivilDate.CivilDateToJD(MyDate, TP.nSummer + TP.nTimeZone)
        MySunrise = Set_Rise_JD(JD, TP, "Sun", Altitude, "Rising", "Nearest")
        MySunset = Set_Rise_JD(JD, TP, "Sun", Altitude, "Setting", "Nearest")
        MidDay = ModAstroFunction.Transit_JD(JD, TP, "Sun", False)
        MyStrings(0) = JdToTime(MySunrise, TP.nTimeZone + TP.nSummer, "HH:mm:ss")
        MyStrings(1) = JdToTime(MidDay, TP.nTimeZone + TP.nSummer, "HH:mm:ss")
        MyStrings(2) = JdToTime(MySunset, TP.nTimeZone + TP.nSummer, "HH:mm:ss")
        Return MyStrings
    End Function


    ''' <summary>
    ''' Parses the chosen method's embedded text into a DataTable and then lets AddColumnsToTable
    ''' extend it. The result therefore has more columns than the raw text that ZmanimTableStr
    ''' returns for the same name.
    ''' </summary>
    Function ZmanimTable(MethodName As String) As DataTable
        Dim DT As New DataTable
        Select Case MethodName
            Case M_Ashkenazi
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Ashkenazi)
            Case M_Ashkenazi_Short
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Ashkenazi_Short)
            Case M_Sefaradi
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Sefaradi)
            Case M_Europe
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Europe)
            Case M_Tokatzinski
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Tokatzinski)
            Case M_Levana
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Levana)
            Case M_HaKotel
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.HaKotel)
            Case M_Kise_Rachamim
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Kise_Rachamim)
            Case M_Temanim
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Temanim)
            ' Any name that matches none of the constants yields the Ashkenazi table.
            Case Else
                DT = ConvertTextToDataTable(My.Resources.res_Zmanim.Ashkenazi)
        End Select
        ModCalculateZmanim.AddColumnsToTable(DT)
        Return DT
    End Function

    Function ZmanimTableStr(MethodName As String) As String
        Select Case MethodName
            Case M_Ashkenazi
                Return My.Resources.res_Zmanim.Ashkenazi
            Case M_Ashkenazi_Short
                Return My.Resources.res_Zmanim.Ashkenazi_Short
            Case M_Sefaradi
                Return My.Resources.res_Zmanim.Sefaradi
            Case M_Europe
                Return My.Resources.res_Zmanim.Europe
            Case M_Tokatzinski
                Return My.Resources.res_Zmanim.Tokatzinski
            Case M_Levana
                Return My.Resources.res_Zmanim.Levana
            Case M_HaKotel
                Return My.Resources.res_Zmanim.HaKotel
            Case M_Kise_Rachamim
                Return My.Resources.res_Zmanim.Kise_Rachamim
            Case M_Temanim
                Return My.Resources.res_Zmanim.Temanim
            Case Else
                Return My.Resources.res_Zmanim.Ashkenazi
        End Select
    End Function

    ''' <summary>
    ''' Builds a fresh method table on every call and converts the date with the place's nTimeZone
    ''' alone. It passes both, with the loaded location table, to cContent's website builder.
    ''' </summary>
    Function Content_Daily_Times(MyDate As Date, MethodName As String, MasterPlace As CSS.PlaceProperties, TextLanguage As Byte) As DataTable
        Dim ZmanimTbl As DataTable = ZmanimTable(MethodName)
        Dim JD As Double = DateToJulDay(MyDate, MasterPlace.nTimeZone)
        Return clsContent1.Content_DailyTimes_For_Website(JD, MasterPlace, ZmanimTbl, TextLanguage, dtLocations, 1099511627776L)
    End Function

    Function JulDayToDate(JD As Double, TimeZone As Single) As Date
        Return JdToDate(JD, TimeZone)
    End Function
    Function DateToJulDay(MyDate As Date, TimeZone As Single) As Double
        Dim JD As Double
        Dim Hours = MyDate.TimeOfDay.TotalHours
        ' A 0.000001-hour nudge means a time of exactly midnight reaches LDTNJD as slightly after
        ' zero. The returned JD is whatever LDTNJD leaves in its first argument.
        LDTNJD(JD, TimeZone, 0, MyDate.Year, MyDate.Month, MyDate.Day, Hours + 0.000001)
        Return JD
    End Function
    Function DateToHebDate(myDate As Date, TimeZone As Single) As CSS.Hebrew_Date
        Return DateToHebrew_Date(myDate, TimeZone)
    End Function



    Function GetDtLocations() As DataTable
        Return dtLocations
    End Function
    Function GetDtLocationsString() As String
        Return My.Resources.res_Fixed_Texts_Dll.WorldPlc
    End Function
    ''' <summary>
    ''' The steps run in order: password check, default place, then the location table that later
    ''' HebLocationName assignments search. Last comes the description view, whose Sort on Source is
    ''' the key that DataView.Find and FindRows search by.
    ''' </summary>
    Sub New(Password As String)
        Check_Password(Password)
        MySP = PlaceDataByNumber(0)
        dtLocations = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.WorldPlc)
        dtDescriptionDictionary = ConvertTextToDataTable(My.Resources.res_Fixed_Texts_Dll.Day_Description)
        dvDescriptionDictionary = dtDescriptionDictionary.DefaultView
        dvDescriptionDictionary.Sort = "Source"
    End Sub

    Public Function GetDayNamesString() As String
        Return My.Resources.res_Fixed_Texts_Dll.Day_Description
    End Function
    Public Function Keriah_Pereq_Pasuq(MyHebDate As CSS.Hebrew_Date, Chool As Boolean, TimeZone As Single, Eng As Boolean, Mukafin As Boolean) As System.Data.DataTable
        Return ModHebDate.Keriah_Pereq_Pasuq(MyHebDate, Chool, TimeZone, Eng, Mukafin)
    End Function
    Public Function DataNewViews(Hyear As Short, TP As CSS.PlaceProperties, InterfaceLang As Byte) As DataTable
        Return ModKiddush.DataNewViews(Hyear, TP, InterfaceLang)
    End Function

    Public Function VersionMajor() As String
        Return "8"
    End Function

    Public Function DateToHebrew_Date(CivilDate As Date, TimeZone As Single) As CSS.Hebrew_Date
        Return ModHebDate.DateToHebrew_Date(CivilDate, TimeZone)
    End Function

    ''' <summary>
    ''' ContentList is passed ByRef, so the called routine may hand the caller back a different
    ''' array.
    ''' </summary>
    Public Function CurrentMoonAndSunTable(JD As Double, TP As CSS.PlaceProperties, ByRef ContentList() As String, CheckedList() As Boolean, InterfaceLang As Byte) As DataTable
        Return ModKiddush.DataCurrentMoonAndSunData(JD, TP, ContentList, CheckedList, InterfaceLang)
    End Function
End Class
