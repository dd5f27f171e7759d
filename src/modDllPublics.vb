''' <summary>
''' Holds the constants and process-wide settings the library shares. These include the SpDay_ codes
''' that IsDayKind maps to day tests, the SpDayStr_ texts that GetDayType returns, and the Hebrew
''' view names. It also holds period, background, window-mode and text-direction codes, option
''' strings, and public mutable flags with their defaults. Public module members are reachable from
''' the whole project without qualification, and each settable field holds one value shared by all
''' callers.
''' </summary>
Public Module modDllPublics
    Public Const DllVersionNum As Single = 43
    Public CalendarTypeDll As String
    Public SelDllClock As Byte
    Public Const Background_Transparent As Byte = 0
    Public Const Background_Solid As Byte = 1
    Public Const Background_Picture As Byte = 2
    Public Const WindowMode_Display As String = "Display"
    Public Const WindowMode_Menu As String = "Menu"
    Public Const Align_TwoSides As Integer = 1234567890
    ''' <summary>
    ''' Day-kind codes read by IsDayKind in modDayProperties. SpDay_EveryDay has no case there and
    ''' so matches every day, as does any code not listed.
    ''' </summary>
    Public Const SpDay_Chol As Byte = 0
    Public Const SpDay_CholHamoed As Byte = 1
    Public Const SpDay_CholOrCholHamoed As Byte = 2
    Public Const SpDay_Shabbath As Byte = 3
    Public Const SpDay_Chag As Byte = 4
    Public Const SpDay_ShabbathOrChag As Byte = 5
    Public Const SpDay_EveryDay As Byte = 6
    Public Const SpDay_Tzom As Byte = 7
    Public Const SpDay_No_YomTovOrShabbat As Byte = 8
    Public Const SpDay_IsCandleLightDay As Byte = 9
    Public Const SpDay_ErevPesach As Byte = 10
    Public Const SpDay_RoshChodesh As Byte = 11
    Public Const SpDay_TzomOrRoshChodesh As Byte = 12
    Public Const SpDay_Sunday As Byte = 13
    Public Const SpDay_Special As Byte = 14
    Public Const SpDay_IsMotzaeiDay As Byte = 15
    Public Const SpDay_Mevarchin As Byte = 16
    Public Const SpDay_FirstShabbat As Byte = 17
    ''' <summary>
    ''' Texts returned by GetDayType. SpDayStr_Chag has the same text as Hg_Chag, but the two are
    ''' separate constants and changing one does not change the other.
    ''' </summary>
    Public Const SpDayStr_Chol As String = "יום חול"
    Public Const SpDayStr_CholHamoed As String = "חול המועד"
    Public Const SpDayStr_Shabbath As String = "שבת"
    Public Const SpDayStr_Chag As String = "חג"
    Public Const SpDayStr_Tzom As String = "צום דרבנן"
    Public Const Type_Hebrew As String = "Hebrew"
    Public Const Type_Civil As String = "Civil"
    ''' <summary>
    ''' View names are Hebrew display texts; changing one changes it wherever the constant is used.
    ''' </summary>
    Public Const View_Daily_One_Col As String = "זמנים יומי עמודה אחת"
    Public Const View_Daily_Zmanim As String = "זמנים יומי"
    Public Const View_Weekly_Zmanim As String = "זמנים שבועי"
    Public Const View_Heb_Month_Zmanim As String = "זמנים חודש עברי"
    Public Const View_Civil_Month_Zmanim As String = "זמנים חודש לועזי"
    Public Const View_Heb_Year_Zmanim As String = "זמנים שנה עברית"
    Public Const View_Civil_Year_Zmanim As String = "זמנים שנה לועזית"
    Public Const View_Calendar As String = "לוח שנה"
    Public Const View_Zmanim As String = "זמנים"
    Public Const View_Moladot_Heb As String = "מולדות השנה - עברית"
    Public Const View_Moladot_Eng As String = "מולדות השנה - אנגלית"
    Public Const View_Moladot_Classic As String = "מולדות קלסי"
    Public Const View_Tkufat_Shemuel As String = "תקופת שמואל"
    Public Const View_Tkufat_Rav_Ada As String = "תקופת רב אדא"
    Public Const View_Tkufat_Real As String = "תקופה אמיתית"
    Public Const View_Shabatot_4_Cities As String = "זמני שבתות וחגים בא״י"
    Public Const View_Year_Properties As String = "תכונות השנה"
    Public Const View_Shabatot_a_Chagim As String = "זמנים שבתות וחגים"
    Public Const View_AstronomyData As String = "נתונים אסטרונומיים"
    Public Const View_DailyHamodia As String = "זמנים המודיע יומי"
    Public Const View_WeeklyHamodia As String = "זמנים המודיע שבועי"
    Public Const View_NewViews As String = "הראיות הראשונות"
    Public Const View_BetterViewData As String = "נתוני הזמן המיטבי"
    Public Const View_SomeDays As String = "מספר ימים"
    Public Const View_Hamodia_French_Yearly As String = "המודיע בצרפתית שנתי"
    Public Const View_Hamodia_French_Daily As String = "המודיע בצרפתית יומי"
    Public Const View_Hamodia_French_Weekly As String = "המודיע בצרפתית שבועי"
    Public Const View_Chabad_Daily As String = "לוח חב״ד יומי"
    Public Const View_Chabad_Yearly As String = "לוח חב״ד שנתי"

    ''' <summary>
    ''' Period codes in ascending span, from day to year.
    ''' </summary>
    Public Const Period_Day As Byte = 0
    Public Const Period_Week As Byte = 1
    Public Const Period_Month As Byte = 2
    Public Const Period_Year As Byte = 3
    Public Const A_RightToLeft As String = "RightToLeft"
    Public Const A_LeftToRight As String = "LeftToRight"
    Public Const JdNoView As Double = -0.000000000000000001
    Public Const Details_Mukdam As String = "Mukdam"
    Public Const Details_Temani As String = "תימני"
    Public Const Details_Omer_NumOnly As String = "NumOnly"
    Public Const Details_Omer_DaysAndWeeksAsWord As String = "DaysAndWeeksAsWord"
    Public Const Details_Omer_DaysLaomerAsGim As String = "DaysLaomerAsGim"
    Public Const Details_Omer_Sefardi As String = "Sefardi"
    ''' <summary>
    ''' Details_Minhag_Sefardi and Details_Omer_Sefardi share the same text, so a stored value alone
    ''' does not tell which option it belongs to.
    ''' </summary>
    Public Const Details_Minhag_Sefardi As String = "Sefardi"
    Public Const Details_Minhag_Ashkenazi As String = "Ashkenazi"
    Public Const Ev_EventText As String = "EventText"
    Public Const Ev_Text_Enable As String = "Text_Enable"

    ''' <summary>
    ''' Separator made of a pipe with a space on each side.
    ''' </summary>
    Public Const sepString As String = " | "
    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"
    ''' <summary>
    ''' These module-level fields are shared state: a change made by one caller applies to every
    ''' later caller in the process.
    ''' </summary>
    Public ShortTimeString As Boolean = False
    Public Return_Midnight_If_No_Setting As Boolean = True
    Public NewIsraelSummerTime As Boolean = True
    Public Summer2013 As Boolean = True

    Public ShowMsgBox As Boolean = False
    ''' <summary>
    ''' Declared with upper bound 1000, so it has 1001 elements, indexes 0 to 1000.
    ''' </summary>
    Public UTtimeArr(1000) As Double
    Public zalvaria As Boolean = False
    Public Special_altitude_Sunrise_Sunset As Boolean = False
End Module
