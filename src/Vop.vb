''' <summary>
''' Apart from ArabicDigits, every member is a Const, so the keys can be read without creating a Vop.
''' </summary>
Public Class Vop
    ''' <summary>
    ''' Each constant's value is the string that is stored or compared, not its name. CurrentTime's
    ''' value matches its name, but the two Bar Mitzva values use spaces where the names run words
    ''' together.
    ''' </summary>
    Public Const CurrentTime As String = "CurrentTime", BarMitzvaAfter As String = "Bar Mitzva After", BarMitzvaBefore As String = "Bar Mitzva Before"
    ''' <summary>
    ''' The c-prefixed constants hold their names without the leading c, so cCivil is "Civil" and
    ''' cTokachinsky is "Tokachinsky".
    ''' </summary>
    Public Const cCivil As String = "Civil"
    Public Const cHebrew As String = "Hebrew"
    Public Const cLimudim As String = "Limudim"
    Public Const cTime As String = "Time"
    Public Const cAstronomy As String = "Astronomy"
    Public Const cTokachinsky As String = "Tokachinsky"

    ''' <summary>
    ''' The character at index n is the Arabic-Indic glyph for digit n, so a digit d maps to
    ''' ArabicDigits.Chars(d). It must stay exactly ten characters in this order. It is a private instance
    ''' field, so only Vop members can reach it.
    ''' </summary>
    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"
    ''' <summary>
    ''' From here on, most names turn each underscore into a space in the value, so Barech_Alenu is
    ''' "Barech Alenu". Exceptions are noted where they occur.
    ''' </summary>
    Public Const Barech_Alenu As String = "Barech Alenu"
    Public Const Begin_Kiddush_3 As String = "Begin Kiddush 3"
    Public Const Begin_Kiddush_7 As String = "Begin Kiddush 7"
    Public Const ChagOrChol As String = "ChagOrChol"
    ''' <summary>
    ''' Civil_Month, Heb_Month and Month all equal "Month". Any lookup or Select Case keyed on the
    ''' string therefore cannot tell these three apart.
    ''' </summary>
    Public Const Civil_Month As String = "Month"
    ''' <summary>
    ''' The "&amp;&amp;" is literally two ampersand characters. A stored key must contain both of
    ''' them to match this constant.
    ''' </summary>
    Public Const Civil_Month_a_Year As String = "Civil Month && Year"
    Public Const Daf_Yerushalmi As String = "Daf Yerushalmi"
    Public Const Daf_Yomi_Bably As String = "Daf Yomi Bably"
    Public Const Daily_Mishna_Yomit As String = "Mishna Yomit"
    Public Const Day_a_Month As String = "Day && Month"
    Public Const Day_a_Month_a_Year As String = "Day && Month && Year"
    Public Const Day_of_month As String = "Day of month"
    Public Const Day_of_week As String = "Day of week"
    Public Const Days_from_Hyear_start As String = "Days from Hyear start"
    Public Const Days_from_year_start As String = "Days from year start"
    Public Const Description As String = "Description"
    Public Const Description_Parasha As String = "Description && Parasha"
    Public Const End_Kiddush As String = "End Kiddush"
    Public Const End_Kiddush_15 As String = "End Kiddush 15"
    Public Const FixedText As String = "Fixed Text"
    ''' <summary>
    ''' The h12h and h24h names add a leading h to form a valid identifier. The values start
    ''' directly with "12h" or "24h".
    ''' </summary>
    Public Const h12h_15_30_45 As String = "12h 15 30 45"
    Public Const h12h_Closest_minute_Plus_Sign As String = "12h Closest minute Plus Sign"
    Public Const h12h_Closest_minute As String = "12h Closest minute"
    Public Const h12h_Next_minute As String = "12h Next minute"
    ''' <summary>
    ''' The value keeps the spelling "mintue" exactly as written. Any stored key compared against it
    ''' must use the same letters.
    ''' </summary>
    Public Const h12h_Previous_mintue As String = "12h Previous mintue"
    Public Const h12h_with_seconds As String = "12h with seconds"
    Public Const h12h_ampm_Closest_minute As String = "12h ampm Closest minute"
    Public Const h12h_ampm_Next_minute As String = "12h ampm Next minute"
    Public Const h12h_ampm_Previous_mintue As String = "12h ampm Previous mintue"
    Public Const h12h_ampm_with_seconds As String = "12h ampm with seconds"


    ''' <summary>
    ''' The name spells the fractions with digits and underscores, but the value holds the single
    ''' Unicode characters ¼, ½ and ¾. A matching key must contain those exact characters.
    ''' </summary>
    Public Const h12h1_4_1_2_3_4 As String = "12h ¼ ½ ¾"
    Public Const h24h_15_30_45 As String = "24h 15 30 45"
    Public Const h24h_Closest_minute As String = "24h Closest minute"
    Public Const h24h_Closest_minute_Plus_Sign As String = "24h Closest minute Plus Sign"
    Public Const h24h_Next_minute As String = "24h Next minute"
    Public Const h24h_Previous_mintue As String = "24h Previous mintue"
    Public Const h24h_with_seconds As String = "24h with seconds"
    Public Const h24h1_4_1_2_3_4 As String = "24h ¼ ½ ¾"
    Public Const Halacha_Yomit As String = "Halacha Yomit"
    Public Const Halacha_Yomit_Weekly As String = "Halacha Yomit Weekly"
    Public Const Heb_Month As String = "Month"
    Public Const Heb_Month_a_Year As String = "Heb Month && Year"
    Public Const Heb_Month_a_Year_Weekly As String = "Heb Month && Year Weekly"
    ''' <summary>
    ''' The value keeps its underscore and drops the _key suffix, giving "Otiyot_Hayom".
    ''' </summary>
    Public Const Otiyot_Hayom_key As String = "Otiyot_Hayom"
    Public Const Kriat_Hatora As String = "Kriat Hatora"
    Public Const LevanaZmanim As String = "Levana Zmanim"
    Public Const Mashiv_Haruach As String = "Mashiv Haruach"
    Public Const Molad As String = "Molad"
    ''' <summary>
    ''' Unlike most neighbours, the underscore stays in the value, giving "Molad_0".
    ''' </summary>
    Public Const Molad_0 As String = "Molad_0"
    Public Const Month As String = "Month"
    Public Const Month_a_Day As String = "Month && Day"
    Public Const Month_a_Day_a_Year As String = "Month && Day && Year"
    Public Const Moon_Rising As String = "Moon Rising"
    Public Const Moon_Setting As String = "Moon Setting"
    Public Const Moon_Transit As String = "Moon Transit"
    Public Const NextParashaIfChag As String = "Next Parasha If Chag"
    Public Const Parasha As String = "Parasha"
    Public Const Personal As String = "Personal"
    Public Const PirkeAvot As String = "Pirke Avot"
    Public Const Rambam_3_pereq As String = "Rambam 3 pereq"
    Public Const Rambam_daily_pereq As String = "Rambam daily pereq"
    Public Const Rambam613 As String = "Rambam 613"
    Public Const Real_Tkufa As String = "Real Tkufa"
    Public Const RelativeHour As String = "Relative Hour"
    Public Const Sefirat_Haomer As String = "Sefirat Haomer"
    Public Const Tachanun As String = "Tachanun"
    Public Const Tachanun_Mincha As String = "Tachanun Mincha"
    ''' <summary>
    ''' These values keep their underscores and letter case. Tak_Alot starts with a capital T while
    ''' the others start lowercase. Under VB's default Option Compare Binary, string comparisons are
    ''' case-sensitive, so the exact case matters.
    ''' </summary>
    Public Const Tak_Alot As String = "Tak_Alot"
    Public Const tak_Mg As String = "tak_Mg"
    Public Const tak_Motzae As String = "tak_Motzae"
    Public Const tak_Sof_KS As String = "tak_Sof_KS"
    Public Const tak_Sof_KS_GR As String = "tak_Sof_KS_GR"
    Public Const tak_Sof_TF_GR As String = "tak_Sof_TF_GR"
    Public Const tak_Sunrise As String = "tak_Sunrise"
    Public Const tak_Sunset As String = "tak_Sunset"
    ''' <summary>
    ''' The value "Weeks numbers" does not follow the name's wording. Stored keys must use the
    ''' value, not the name.
    ''' </summary>
    Public Const Week_number_Civil As String = "Weeks numbers"
    Public Const Week_number_Heb As String = "Week Number Heb"
    Public Const Weekly_Daf_Yomi As String = "Weekly Daf Yomi"
    Public Const Weekly_Mishna_Yomit As String = "Weekly Mishna Yomit"
    Public Const CivilMonthTitle As String = "Civil Month Title"
    ''' <summary>
    ''' Year's value equals its name, as with Parasha and Personal.
    ''' </summary>
    Public Const Year As String = "Year"


End Class
