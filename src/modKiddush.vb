''' <summary>
''' Computes the Moon's ecliptic longitude, latitude and distance by summing fixed-width tables of
''' periodic terms over mean arguments. It turns these into equatorial and horizon coordinates,
''' finds the conjunction by Newton iteration, and derives crescent-visibility figures: lag, best
''' viewing time, KR, ArcV, Daz, the Indian test, horn angle and illuminated percentage.
''' DataCurrentMoonAndSunData feeds MoonAndSunData, which calls MoonData and the coordinate
''' functions, all of which start from Moon_Lp_M_Mp_D_f_E. DataNewViews and DataBetterView go
''' through DataOneNewMoonData instead. Static locals hold the term tables, several functions' last
''' input and result, and SSS's row counter, so SSS must see Index 0 first for each table.
''' </summary>
Module modKiddush

    Private ArabicDigits As String = "٠١٢٣٤٥٦٧٨٩"
    ''' <summary>
    ''' Adding DeltaT/SecondInDay turns a UT Julian day into an ephemeris one, and subtracting it
    ''' goes back; every such conversion in the module uses this constant.
    ''' </summary>
    Private Const SecondInDay As Double = 86400

    ''' <summary>
    ''' Fills the ByRef outputs with the mean elements used by all three series: T in Julian
    ''' centuries of 36525 days from JD 2451545.0, the factor E that scales terms containing M, and
    ''' the angles Lp, d, M, Mp and f in degrees from fourth-order polynomials in T. Callers pass an
    ''' ephemeris Julian day and convert the angles to radians themselves. For ET = 2451545.0, T =
    ''' 0, E = 1 and Lp = 218.3164591.
    ''' </summary>
    Sub Moon_Lp_M_Mp_D_f_E(ByVal ET As Double, ByRef T As Double, ByRef Lp As Double, ByRef M As Double, ByRef Mp As Double, ByRef d As Double, ByRef f As Double, ByRef E As Double)

        T = (ET - 2451545.0) / 36525.0
        ' E is quadratic in T and stays near 1, about 0.99975 at T = 0.1; it is not reduced like
        ' the angles.
        E = 1.0 - 0.002516 * T - 0.0000074 * (T ^ 2)
        Lp = 218.3164591 + 481267.88134236 * T - 0.0013268 * T ^ 2 + (T ^ 3) / 538841 - (T ^ 4) / 65194000

        d = 297.8502042 + 445267.1115168 * T - 0.00163 * T ^ 2 + (T ^ 3) / 545868 - (T ^ 4) / 113065000
        M = 357.5291092 + 35999.05029 * T - 0.0001536 * T ^ 2 + (T ^ 3) / 24490000
        Mp = 134.9634114 + 477198.8676313 * T + 0.008997 * T ^ 2 + (T ^ 3) / 69699 - (T ^ 4) / 14712000
        f = 93.2720993 + 483202.0175273 * T - 0.0034029 * T ^ 2 - (T ^ 3) / 3526000 + (T ^ 4) / 863310000

        ' Only the five angles are reduced into 0..360 by Fnw360; T and E keep their raw values.
        Lp = Fnw360(Lp)
        M = Fnw360(M)
        Mp = Fnw360(Mp)
        d = Fnw360(d)
        f = Fnw360(f)

    End Sub

#Region "Moon Coordinates"
    ''' <summary>
    ''' Returns the Moon's geocentric ecliptic longitude in degrees for ephemeris day ET, as the
    ''' mean longitude Lp plus 60 sine terms and three additive terms, all in millionths of a
    ''' degree. The last ET and result stay in Static locals, so a repeated call with the same ET
    ''' returns the stored value without recomputing. MoonRightAscension, MoonDeclination, MoonData
    ''' and Molad benefit from this when they ask for the same instant.
    ''' </summary>
    Function MoonLongitude(ByVal ET As Double) As Double

        ' Static, so the 60 row strings are built once and kept across calls; index 0 is never
        ' used.
        Static Args(60) As String
        Static nD As Integer, nM As Integer, nMp As Integer, nF As Integer
        Static SinCoef As Long
        Static Del_S As Double, Lp As Double, D As Double, M As Double, Mp As Double, f As Double, E As Double, T As Double
        Static PrevLongTMoon As Double, PrevETM As Double
        Dim CorrA As Double, CorrL As Double, Del_A As Double
        Dim k As Short, sDist As String
        Dim EFactor As Double

        If ET = PrevETM Then
            MoonLongitude = PrevLongTMoon
            Exit Function
        End If

        ' The mean elements come back in degrees and are converted to radians because Math.Sin
        ' works in radians.
        Moon_Lp_M_Mp_D_f_E(ET, T, Lp, M, Mp, D, f, E)
        Lp = DegToRad(Lp)
        M = DegToRad(M)
        Mp = DegToRad(Mp)
        D = DegToRad(D)
        f = DegToRad(f)

        ' Args(1) starts with "1" only after the table has been filled once, so later calls jump
        ' past the assignments to label A.
        If Microsoft.VisualBasic.Left(Args(1), 1) = "1" Then GoTo A
        ' Each row holds, at fixed character positions, a row number, the integer multipliers of
        ' D, M, Mp and f, the sine coefficient and a last field. The loop reads them with Mid at
        ' fixed columns, so any change in spacing shifts the parsed fields. MoonDistance holds the
        ' same rows and spacing and reads the last field as its cosine coefficient.
        Args(1) = "1   0    0    1     0    6288774       -20905355"
        Args(2) = "2   2    0   -1     0    1274027        -3699111"
        Args(3) = "3   2    0    0     0     658314        -2955968"
        Args(4) = "4   0    0    2     0     213618         -569925"
        Args(5) = "5   0    1    0     0    -185116           48888"
        Args(6) = "6   0    0    0     2    -114332           -3149"
        Args(7) = "7   2    0   -2     0      58793          246158"
        Args(8) = "8   2   -1   -1     0      57066         -152138"
        Args(9) = "9   2    0    1     0      53322         -170733"
        Args(10) = "10  2   -1    0     0      45758         -204586"
        Args(11) = "11  0    1   -1     0     -40923         -129620"
        Args(12) = "12  1    0    0     0     -34720          108743"
        Args(13) = "13  0    1    1     0     -30383          104755"
        Args(14) = "14  2    0    0    -2      15327           10321"
        Args(15) = "15  0    0    1     2     -12528               0"
        Args(16) = "16  0    0    1    -2      10980           79661"
        Args(17) = "17  4    0   -1     0      10675          -34782"
        Args(18) = "18  0    0    3     0      10034          -23210"
        Args(19) = "19  4    0   -2     0       8548          -21636"
        Args(20) = "20  2    1   -1     0      -7888           24208"
        Args(21) = "21  2    1    0     0      -6766           30824"
        Args(22) = "22  1    0   -1     0      -5163           -8379"
        Args(23) = "23  1    1    0     0       4987          -16675"
        Args(24) = "24  2   -1    1     0       4036          -12831"
        Args(25) = "25  2    0    2     0       3994          -10445"
        Args(26) = "26  4    0    0     0       3861          -11650"
        Args(27) = "27  2    0   -3     0       3665           14403"
        Args(28) = "28  0    1   -2     0      -2689           -7003"
        Args(29) = "29  2    0   -1     2      -2602               0"
        Args(30) = "30  2   -1   -2     0       2390           10056"
        Args(31) = "31  1    0    1     0      -2348            6322"
        Args(32) = "32  2   -2    0     0       2236           -9884"
        Args(33) = "33  0    1    2     0      -2120            5751"
        Args(34) = "34  0    2    0     0      -2069               0"
        Args(35) = "35  2   -2   -1     0       2048           -4950"
        Args(36) = "36  2    0    1    -2      -1773            4130"
        Args(37) = "37  2    0    0     2      -1595               0"
        Args(38) = "38  4   -1   -1     0       1215           -3958"
        Args(39) = "39  0    0    2     2      -1110               0"
        Args(40) = "40  3    0   -1     0       -892            3258"
        Args(41) = "41  2    1    1     0       -810            2616"
        Args(42) = "42  4   -1   -2     0        759           -1897"
        Args(43) = "43  0    2   -1     0       -713           -2117"
        Args(44) = "44  2    2   -1     0       -700            2354"
        Args(45) = "45  2    1   -2     0        691               0"
        Args(46) = "46  2   -1    0    -2        596               0"
        Args(47) = "47  4    0    1     0        549           -1423"
        Args(48) = "48  0    0    4     0        537           -1117"
        Args(49) = "49  4   -1    0     0        520           -1571"
        Args(50) = "50  1    0   -2     0       -487           -1739"
        Args(51) = "51  2    1    0    -2       -399               0"
        Args(52) = "52  0    0    2    -2       -381           -4421"
        Args(53) = "53  1    1    1     0        351               0"
        Args(54) = "54  3    0   -2     0       -340               0"
        Args(55) = "55  4    0   -3     0        330               0"
        Args(56) = "56  2   -1    2     0        327               0"
        Args(57) = "57  0    2    1     0       -323            1165"
        Args(58) = "58  1    1   -1     0        299               0"
        Args(59) = "59  2    0    3     0        294               0"
        Args(60) = "60  2    0   -1    -2          0            8752"

A:
        ' Two extra arguments, in degrees reduced by Fnw360 and then converted to radians, used
        ' only by the additive terms after the loop.
        CorrA = DegToRad(Fnw360(119.75 + 131.849 * T))
        CorrL = DegToRad(Fnw360(53.09 + 479264.29 * T))

        Del_S = 0.0
        ' For each row the argument is nD·D + nM·M + nMp·Mp + nF·f in radians. Row 2, for example,
        ' has nD = 2, nMp = -1 and coefficient 1274027, so it adds 1274027·sin(2D − Mp) millionths
        ' of a degree, up to about 1.27 degrees.
        For k = 1 To 60
            ' Characters 4 and 5 hold the D multiplier, right-aligned at column 5 for both one-
            ' and two-digit row numbers; CInt accepts the padding space.
            nD = CInt(Mid(Args(k), 4, 2))
            nM = CInt(Mid(Args(k), 9, 2))
            nMp = CInt(Mid(Args(k), 14, 2))
            nF = CInt(Mid(Args(k), 20, 2))
            SinCoef = CLng(Mid(Args(k), 26, 7))
            sDist = Mid(Args(k), 40, 9)

            ' Terms with M are scaled by E once per unit of |nM|. Only nM from -2 to 2 is handled,
            ' and EFactor is not reset per row, so a row outside that range would reuse the
            ' previous row's factor.
            Select Case nM

                Case 0
                    EFactor = 1.0
                Case 1, -1
                    EFactor = E
                Case 2, -2
                    EFactor = E ^ 2

            End Select

            Dim sm As Double
            sm = nD * D + nM * M + nMp * Mp + nF * f
            Del_S = Del_S + SinCoef * Math.Sin(sm) * EFactor

        Next

        ' Three additive corrections with coefficients in the same millionths of a degree, built
        ' from CorrA, Lp − f and CorrL.
        Del_A = 3958.0 * Math.Sin(CorrA) + 1962.0 * Math.Sin(Lp - f) + 318.0 * Math.Sin(CorrL)
        Del_S = Del_S + Del_A
        ' Dividing by 1000000 turns the sum into degrees before it is added to Lp, now back in
        ' degrees, and the total is wrapped to 0..360. A sum of 6288774 adds 6.288774 degrees.
        MoonLongitude = Fnw360(RadToDeg(Lp) + (Del_S / 1000000))

        ' The cache is written only after a full computation, so PrevLongTMoon always belongs to
        ' PrevETM.
        PrevLongTMoon = MoonLongitude
        PrevETM = ET

    End Function

    ''' <summary>
    ''' Returns the Moon's geocentric ecliptic latitude in degrees for ephemeris day ET. It sums 60
    ''' sine terms plus six additive terms, all in millionths of a degree, and caches the result by
    ''' ET in Static locals, as MoonLongitude does.
    ''' </summary>
    Function MoonLatitude(ByVal ET As Double) As Double

        Static Args(60) As String
        Static nD As Integer, nM As Integer, nMp As Integer, nF As Integer
        Static SinCoef As Long
        Static Del_B As Double, Lp As Double, D As Double, M As Double, Mp As Double, f As Double, E As Double, T As Double
        Static PrevLatTMoon As Double, PrevETB As Double
        Dim CorrA As Double, CorrM As Double, Del_A As Double
        Dim k As Short
        Dim EFactor As Double

        If ET = PrevETB Then
            MoonLatitude = PrevLatTMoon
            Exit Function
        End If

        Moon_Lp_M_Mp_D_f_E(ET, T, Lp, M, Mp, D, f, E)
        Lp = DegToRad(Lp)
        M = DegToRad(M)
        Mp = DegToRad(Mp)
        D = DegToRad(D)
        f = DegToRad(f)

        ' The table counts as filled when the first ten characters of Args(1), trimmed, equal its
        ' first coefficient, so later calls skip to label A.
        If Trim(Microsoft.VisualBasic.Left(Args(1), 10)) = "5128122" Then GoTo A
        ' Here the coefficient comes first, in characters 1 to 9, followed by the D, M, Mp and f
        ' multipliers in columns starting at 12, 16, 20 and 24. This layout differs from the
        ' longitude table, and each row must keep these positions.
        Args(1) = "  5128122   0   0   0   1"
        Args(2) = "   280602   0   0   1   1"
        Args(3) = "   277693   0   0   1  -1"
        Args(4) = "   173237   2   0   0  -1"
        Args(5) = "    55413   2   0  -1   1"
        Args(6) = "    46271   2   0  -1  -1"
        Args(7) = "    32573   2   0   0   1"
        Args(8) = "    17198   0   0   2   1"
        Args(9) = "     9266   2   0   1  -1"
        Args(10) = "     8822   0   0   2  -1"
        Args(11) = "     8216   2  -1   0  -1"
        Args(12) = "     4324   2   0  -2  -1"
        Args(13) = "     4200   2   0   1   1"
        Args(14) = "    -3359   2   1   0  -1"
        Args(15) = "     2463   2  -1  -1   1"
        Args(16) = "     2211   2  -1   0   1"
        Args(17) = "     2065   2  -1  -1  -1"
        Args(18) = "    -1870   0   1  -1  -1"
        Args(19) = "     1828   4   0  -1  -1"
        Args(20) = "    -1794   0   1   0   1"
        Args(21) = "    -1749   0   0   0   3"
        Args(22) = "    -1565   0   1  -1   1"
        Args(23) = "    -1491   1   0   0   1"
        Args(24) = "    -1475   0   1   1   1"
        Args(25) = "    -1410   0   1   1  -1"
        Args(26) = "    -1344   0   1   0  -1"
        Args(27) = "    -1335   1   0   0  -1"
        Args(28) = "     1107   0   0   3   1"
        Args(29) = "     1021   4   0   0  -1"
        Args(30) = "      833   4   0  -1   1"
        Args(31) = "      777   0   0   1  -3"
        Args(32) = "      671   4   0  -2   1"
        Args(33) = "      607   2   0   0  -3"
        Args(34) = "      596   2   0   2  -1"
        Args(35) = "      491   2  -1   1  -1"
        Args(36) = "     -451   2   0  -2   1"
        Args(37) = "      439   0   0   3  -1"
        Args(38) = "      422   2   0   2   1"
        Args(39) = "      421   2   0  -3  -1"
        Args(40) = "     -366   2   1  -1   1"
        Args(41) = "     -351   2   1   0   1"
        Args(42) = "      331   4   0   0   1"
        Args(43) = "      315   2  -1   1   1"
        Args(44) = "      302   2  -2   0  -1"
        Args(45) = "     -283   0   0   1   3"
        Args(46) = "     -229   2   1   1  -1"
        Args(47) = "      223   1   1   0  -1"
        Args(48) = "      223   1   1   0   1"
        Args(49) = "     -220   0   1  -2  -1"
        Args(50) = "     -220   2   1  -1  -1"
        Args(51) = "     -185   1   0   1   1"
        Args(52) = "      181   2  -1  -2  -1"
        Args(53) = "     -177   0   1   2   1"
        Args(54) = "      176   4   0  -2  -1"
        Args(55) = "      166   4  -1  -1  -1"
        Args(56) = "     -164   1   0   1  -1"
        Args(57) = "      132   4   0   1  -1"
        Args(58) = "     -119   1   0  -1  -1"
        Args(59) = "      115   4  -1   0  -1"
        Args(60) = "      107   2  -2   0   1"

A:
        CorrA = DegToRad(Fnw360(119.75 + 131.849 * T))
        CorrM = DegToRad(Fnw360(313.45 + 481266.484 * T))

        Del_B = 0.0
        For k = 1 To 60
            ' Row 1 parses as coefficient 5128122 with only nF = 1, giving 5.128122·sin(f)
            ' degrees, the largest term.
            SinCoef = CLng(Mid(Args(k), 1, 9))
            nD = CInt(Mid(Args(k), 12, 2))
            nM = CInt(Mid(Args(k), 16, 2))
            nMp = CInt(Mid(Args(k), 20, 2))
            nF = CInt(Mid(Args(k), 24, 2))

            Select Case nM
                Case 0
                    EFactor = 1.0
                Case 1, -1
                    EFactor = E
                Case 2, -2
                    EFactor = E ^ 2
            End Select

            Dim sm As Double
            sm = nD * D + nM * M + nMp * Mp + nF * f
            Del_B = Del_B + SinCoef * Math.Sin(sm) * EFactor
        Next

        ' Six additive terms, including −2235·sin Lp and the pair from CorrA − f and CorrA + f, in
        ' millionths of a degree.
        Del_A = -2235.0 * Math.Sin(Lp) + 382.0 * Math.Sin(CorrM) + 175.0 * Math.Sin(CorrA - f) + 175.0 * Math.Sin(CorrA + f) + 127.0 * Math.Sin(Lp - Mp) - 115.0 * Math.Sin(Lp + Mp)
        Del_B = Del_B + Del_A

        ' The result is not passed through Fnw360, so it keeps its sign; a sum of −5000000 gives
        ' −5 degrees.
        MoonLatitude = Del_B / 1000000

        PrevETB = ET
        PrevLatTMoon = MoonLatitude

    End Function

    ''' <summary>
    ''' Converts the Moon's ecliptic longitude and latitude at ET to right ascension using the
    ''' obliquity at the same ET. Both coordinate calls come from their caches when another call has
    ''' just used the same ET.
    ''' </summary>
    Function MoonRightAscension(ByVal ET As Double) As Double
        Dim ob As Double, Lam As Double, Bet As Double

        ob = Obliquity(ET)
        Lam = MoonLongitude(ET)
        Bet = MoonLatitude(ET)
        MoonRightAscension = ModAstroFunction.RightAscension(Lam, Bet, ob)

    End Function

    ''' <summary>
    ''' Uses the same inputs as MoonRightAscension, passed to ModAstroFunction.Declination instead.
    ''' </summary>
    Function MoonDeclination(ByVal ET As Double) As Double
        Dim ob As Double, Lam As Double, Bet As Double

        ob = Obliquity(ET)
        Lam = MoonLongitude(ET)
        Bet = MoonLatitude(ET)
        MoonDeclination = ModAstroFunction.Declination(Lam, Bet, ob)

    End Function

    ''' <summary>
    ''' Returns the Earth–Moon distance for ephemeris day ET as 385000.56 plus 60 cosine terms on
    ''' the same arguments as the longitude series. The result is cached by ET in this function's
    ''' own Static locals.
    ''' </summary>
    Function MoonDistance(ByVal ET As Double) As Double

        Static Args(60) As String
        Static nD As Integer, nM As Integer, nMp As Integer, nF As Integer
        Static CosCoef As Long
        Static DelR As Double, Lp As Double, D As Double, M As Double, Mp As Double, f As Double, E As Double, T As Double
        Static PrevDistT As Double, PrevETM As Double
        Dim k As Short
        Dim EFactor As Double

        ' MoonParallax and the display code ask for the same ET again, and this check returns the
        ' stored distance without recomputing.
        If ET = PrevETM Then
            MoonDistance = PrevDistT
            Exit Function
        End If

        Moon_Lp_M_Mp_D_f_E(ET, T, Lp, M, Mp, D, f, E)
        Lp = DegToRad(Lp)
        M = DegToRad(M)
        Mp = DegToRad(Mp)
        D = DegToRad(D)
        f = DegToRad(f)

        ' Same fill-once check and row text as in MoonLongitude; this function keeps its own copy
        ' of the table.
        If Microsoft.VisualBasic.Left(Args(1), 1) = "1" Then GoTo A
        Args(1) = "1   0    0    1     0    6288774       -20905355"
        Args(2) = "2   2    0   -1     0    1274027        -3699111"
        Args(3) = "3   2    0    0     0     658314        -2955968"
        Args(4) = "4   0    0    2     0     213618         -569925"
        Args(5) = "5   0    1    0     0    -185116           48888"
        Args(6) = "6   0    0    0     2    -114332           -3149"
        Args(7) = "7   2    0   -2     0      58793          246158"
        Args(8) = "8   2   -1   -1     0      57066         -152138"
        Args(9) = "9   2    0    1     0      53322         -170733"
        Args(10) = "10  2   -1    0     0      45758         -204586"
        Args(11) = "11  0    1   -1     0     -40923         -129620"
        Args(12) = "12  1    0    0     0     -34720          108743"
        Args(13) = "13  0    1    1     0     -30383          104755"
        Args(14) = "14  2    0    0    -2      15327           10321"
        Args(15) = "15  0    0    1     2     -12528               0"
        Args(16) = "16  0    0    1    -2      10980           79661"
        Args(17) = "17  4    0   -1     0      10675          -34782"
        Args(18) = "18  0    0    3     0      10034          -23210"
        Args(19) = "19  4    0   -2     0       8548          -21636"
        Args(20) = "20  2    1   -1     0      -7888           24208"
        Args(21) = "21  2    1    0     0      -6766           30824"
        Args(22) = "22  1    0   -1     0      -5163           -8379"
        Args(23) = "23  1    1    0     0       4987          -16675"
        Args(24) = "24  2   -1    1     0       4036          -12831"
        Args(25) = "25  2    0    2     0       3994          -10445"
        Args(26) = "26  4    0    0     0       3861          -11650"
        Args(27) = "27  2    0   -3     0       3665           14403"
        Args(28) = "28  0    1   -2     0      -2689           -7003"
        Args(29) = "29  2    0   -1     2      -2602               0"
        Args(30) = "30  2   -1   -2     0       2390           10056"
        Args(31) = "31  1    0    1     0      -2348            6322"
        Args(32) = "32  2   -2    0     0       2236           -9884"
        Args(33) = "33  0    1    2     0      -2120            5751"
        Args(34) = "34  0    2    0     0      -2069               0"
        Args(35) = "35  2   -2   -1     0       2048           -4950"
        Args(36) = "36  2    0    1    -2      -1773            4130"
        Args(37) = "37  2    0    0     2      -1595               0"
        Args(38) = "38  4   -1   -1     0       1215           -3958"
        Args(39) = "39  0    0    2     2      -1110               0"
        Args(40) = "40  3    0   -1     0       -892            3258"
        Args(41) = "41  2    1    1     0       -810            2616"
        Args(42) = "42  4   -1   -2     0        759           -1897"
        Args(43) = "43  0    2   -1     0       -713           -2117"
        Args(44) = "44  2    2   -1     0       -700            2354"
        Args(45) = "45  2    1   -2     0        691               0"
        Args(46) = "46  2   -1    0    -2        596               0"
        Args(47) = "47  4    0    1     0        549           -1423"
        Args(48) = "48  0    0    4     0        537           -1117"
        Args(49) = "49  4   -1    0     0        520           -1571"
        Args(50) = "50  1    0   -2     0       -487           -1739"
        Args(51) = "51  2    1    0    -2       -399               0"
        Args(52) = "52  0    0    2    -2       -381           -4421"
        Args(53) = "53  1    1    1     0        351               0"
        Args(54) = "54  3    0   -2     0       -340               0"
        Args(55) = "55  4    0   -3     0        330               0"
        Args(56) = "56  2   -1    2     0        327               0"
        Args(57) = "57  0    2    1     0       -323            1165"
        Args(58) = "58  1    1   -1     0        299               0"
        Args(59) = "59  2    0    3     0        294               0"
        Args(60) = "60  2    0   -1    -2          0            8752"

A:
        DelR = 0.0

        For k = 1 To 60

            nD = CInt(Mid(Args(k), 4, 2))
            nM = CInt(Mid(Args(k), 9, 2))
            nMp = CInt(Mid(Args(k), 14, 2))
            nF = CInt(Mid(Args(k), 20, 2))
            ' The cosine coefficient is the nine characters starting at column 40, the last field
            ' of each row; the sine field is ignored here.
            CosCoef = CLng(Mid(Args(k), 40, 9))

            Select Case nM
                Case 0
                    EFactor = 1.0
                Case 1, -1
                    EFactor = E
                Case 2, -2
                    EFactor = E ^ 2
            End Select

            Dim sm As Double
            sm = nD * D + nM * M + nMp * Mp + nF * f
            DelR = DelR + CosCoef * Math.Cos(sm) * EFactor
        Next

        ' Coefficients are in thousandths of the distance unit, so row 1 (−20905355) contributes
        ' up to −20905.355 to the 385000.56 base; the display code labels the result in
        ' kilometres.
        MoonDistance = 385000.56 + DelR / 1000

        PrevETM = ET
        PrevDistT = MoonDistance

    End Function

    ''' <summary>
    ''' Horizontal parallax is the arcsine of the local Earth radius for the place's latitude
    ''' divided by the Moon's distance, so both must be in the same unit.
    ''' </summary>
    Function MoonParallax(ByVal ET As Double, ByVal TP As CSS.PlaceProperties) As Double
        Dim EarthRadx As Double, dd As Double

        EarthRadx = ModAstroFunction.EarthRadius(TP.nLatitude)
        dd = MoonDistance(ET)
        MoonParallax = ArcSine(EarthRadx / dd)

    End Function

    ''' <summary>
    ''' Computes the Moon's ecliptic and equatorial coordinates at ephemeris day ET and its horizon
    ''' position at TP. It returns the geocentric altitude, the parallax and refraction corrections,
    ''' and their sum as the topocentric altitude, all in degrees.
    ''' </summary>
    Sub MoonData(ByVal ET As Double, ByRef MoonLongitude0 As Double, ByRef MoonLatitude0 As Double, ByRef MoonRightAscension0 As Double, ByRef MoonDeclination0 As Double, ByRef GeoMoonAltitude As Double, ByRef MoonParallax1 As Double, ByRef MoonRefraction As Double, ByRef MoonAltitude As Double, ByRef MoonAzimuth As Double, ByVal TP As CSS.PlaceProperties)

        Dim Mer As Double

        MoonLongitude0 = MoonLongitude(ET)
        MoonLatitude0 = MoonLatitude(ET)
        MoonRightAscension0 = MoonRightAscension(ET)
        MoonDeclination0 = MoonDeclination(ET)
        ' Sidereal time is taken at UT (ET minus DeltaT), then reduced by the right ascension and
        ' the place longitude to give the hour angle for altitude and azimuth.
        Mer = Sidereal(ET - DeltaT(ET) / SecondInDay) - MoonRightAscension0 - TP.nLongitude
        GeoMoonAltitude = Altitude(Mer, MoonDeclination0, TP.nLatitude)
        MoonAzimuth = Azimuth(Mer, MoonDeclination0, TP.nLatitude)

        Dim MoonParal As Double
        MoonParal = MoonParallax(ET, TP)
        ' The parallax in altitude is negative and scales with cos of the geocentric altitude.
        ' With a parallax of 0.95 degrees, the Moon is lowered by 0.95 degrees at altitude 0 and
        ' by about 0.475 at altitude 60.
        MoonParallax1 = -ArcSine(Sine(MoonParal) * Cosine(GeoMoonAltitude))
        MoonRefraction = ModAstroFunction.AtmosphericRefraction(GeoMoonAltitude)
        ' Below −0.85 degrees of geocentric altitude both corrections are dropped, so MoonAltitude
        ' then equals GeoMoonAltitude.
        If GeoMoonAltitude < -0.85 Then
            MoonParallax1 = 0
            MoonRefraction = 0
        End If

        MoonAltitude = GeoMoonAltitude + MoonParallax1 + MoonRefraction

    End Sub

    ''' <summary>
    ''' Finds, by Newton iteration on time, the ephemeris Julian day at which the Moon's longitude
    ''' minus the Sun's is 0, or 180 when Mode is "Nigud". The answer is cached against the last ET
    ''' and Mode pair; any other Mode string is treated as 0.
    ''' </summary>
    Function Molad(ByVal ET As Double, ByVal Mode As String) As Double

        Static PrevETM As Double
        Static PrevMode As String
        Static PrevMoladT As Double
        Dim Ta As Double, Sln As Double, Mln As Double, DelT As Double, DelL As Double, DerConj As Double
        Dim iter As Short, Diff As Double, AddL As Short

        If ET = PrevETM And Mode = PrevMode Then
            Molad = PrevMoladT
            Exit Function
        End If

        Ta = ET
        If Mode = "Nigud" Then
            AddL = 180
        Else
            AddL = 0
        End If

        ' Up to 20 passes are made; Diff is the angular gap in degrees still to close.
        For iter = 1 To 20
            Sln = SunLong(Ta)
            Mln = MoonLongitude(Ta)
            Diff = Fnw360(Mln - AddL - Sln)
            ' From the second pass on, gaps above 180 are taken as negative so a step can move
            ' forward in time. On the first pass Diff stays in 0..360, so both branches below move
            ' Ta backwards.
            If iter >= 2 Then
                If Diff > 180 Then Diff = Diff - 360
            End If
            ' Reachable only on the first pass, because later passes have already folded Diff
            ' below 180; Ta then jumps back a fixed 28 days instead of taking a Newton step.
            If Diff > 300 Then
                Ta = Ta - 28
            Else
                ' The rate is a forward difference over 0.000001 day, with both differences passed
                ' through Fnw360 so a wrap past 360 still gives a small positive change. At
                ' roughly 12 degrees a day, a gap of 60 degrees moves Ta back about 5 days.
                DelT = 0.000001
                DelL = Fnw360(SunLong(Ta + DelT) - Sln)
                DerConj = Fnw360(MoonLongitude(Ta + DelT) - Mln)
                DerConj = (DerConj - DelL) / DelT
                Ta = Ta - Diff / DerConj
                ' The test uses the gap measured before this step, so the loop stops one Newton
                ' step after the gap falls under 0.00007 degrees.
                If Math.Abs(Diff) < 0.00007 Then
                    Exit For
                End If
            End If
        Next iter

        ' If 20 passes end without meeting the tolerance, the last Ta is returned and cached just
        ' the same.
        Molad = Ta
        PrevMoladT = Molad
        PrevETM = ET
        PrevMode = Mode

    End Function

#End Region

    ''' <summary>
    ''' Gathers every figure the detailed table shows for instant ET: Moon and Sun positions, rise
    ''' and set times, lag, best viewing time, horizon and ecliptic angles and the sighting verdict,
    ''' all through ByRef arguments. UTsunset, UTmoonset and UTvision are UT Julian days. The ArcV,
    ''' Daz and ArcL group is evaluated at geometric sunset, not at ET.
    ''' </summary>
    Sub MoonAndSunData(ByVal ET As Double, ByRef MoonLongitude0 As Double, ByRef MoonLatitude0 As Double, ByRef MoonRightAscension0 As Double, ByRef MoonDeclination0 As Double, ByRef MoonAzimuth As Double, ByRef UTsunsetGeo As Double, ByRef UTsunriseGeo As Double, ByRef ArcV As Double, ByRef Daz As Double, ByRef ArcL As Double, ByRef LAGs As Double, ByRef MoonKerenA As Double, ByRef EclipHorizon As Double, ByRef RealMolad As Double, ByRef UTmoonset As Double, ByRef UTsunset As Double, ByRef UTsunrise As Double, ByRef UTmoonrise As Double, ByRef UTvision As Double, ByRef KR As Double, ByRef L1 As Double, ByRef Light As Single, ByRef IndianTest As String, ByRef sSight As String, ByRef GeoMoonAltitude As Double, ByRef MoonParallax1 As Double, ByRef MoonRefraction As Double, ByRef MoonAltitude As Double, ByRef SunProperties As CSS.StarData, ByVal TP As CSS.PlaceProperties)

        Dim UTjd As Double
        Dim sYear As Short, sMonth As Short, sDay As Short, sHour As Single
        Dim SunLambda As Double, MoonRiseSetAltitude As Double, LagMinutes As Single
        Dim MoonLongitudeDeltaT As Double, MoonLatitudeDeltaT As Double, MoonRightAscensionDeltaT As Double, MoonDeclinationDeltaT As Double
        Dim GeoMoonAltitudeDeltaT As Double, MoonParallax1DeltaT As Double, MoonRefractionDeltaT As Double, MoonAltitudeDeltaT As Double, MoonAzimuthDeltaT As Double
        Dim SunPropertiesSunset As CSS.StarData
        Dim DelMoonLong As Double, EclipHourAngle As Double, ETvision As Double

        ModCivilDate.NJDTLD(ET, TP.nTimeZone, TP.nSummer, sYear, sMonth, sDay, sHour)
        ' UTjd is ET moved back to UT; all rise, set and transit searches are keyed to it.
        UTjd = ET - DeltaT(ET) / SecondInDay
        MoonData(ET, MoonLongitude0, MoonLatitude0, MoonRightAscension0, MoonDeclination0, GeoMoonAltitude, MoonParallax1, MoonRefraction, MoonAltitude, MoonAzimuth, TP)
        ModAstroFunction.SunData(ET, TP, SunProperties)

        SunLambda = SunLong(ET)
        ' L1 is the elongation in longitude, folded into −180..180 so that positive means the Moon
        ' has the larger longitude; 350 becomes −10.
        L1 = Fnw360(MoonLongitude0 - SunLambda)
        If L1 > 180 Then L1 = L1 - 360

        ' Molad works in ephemeris time; subtracting DeltaT gives the conjunction in UT,
        ' comparable to the other times here.
        RealMolad = Molad(ET, "Molad") - DeltaT(UTjd) / SecondInDay
        UTsunset = ModAstroFunction.Set_Rise_JD(UTjd, TP, "Sun", -0.833, "Setting", "Nearest")
        ' Moon rise and set are searched at an altitude derived from the current parallax: 0.95
        ' degrees gives 0.7275·0.95 − 0.5667 ≈ 0.124 degrees, while the Sun uses a fixed −0.833.
        MoonRiseSetAltitude = 0.7275 * MoonParallax(ET, TP) - 0.5667
        UTmoonset = ModAstroFunction.Set_Rise_JD(UTjd, TP, "Moon", MoonRiseSetAltitude, "Setting", "Nearest")
        ' The lag, the viewing time and KR take the set that follows the date's transit, which in
        ' the first half of a month falls after midnight, on the next date.
        Dim UTmoonsetAfterTransit As Double = UTmoonset
        If UTmoonset < Transit_JD(UTjd, TP, "Moon") Then UTmoonsetAfterTransit = Set_Rise_JD(UTjd + 1, TP, "Moon", MoonRiseSetAltitude, "Setting", "Nearest")
        UTsunrise = ModAstroFunction.Set_Rise_JD(UTjd, TP, "Sun", -0.833, "Rising", "Nearest")
        UTmoonrise = ModAstroFunction.Set_Rise_JD(UTjd, TP, "Moon", MoonRiseSetAltitude, "Rising", "Nearest")
        ' Lag in minutes between the moonset chosen above and sunset; negative when the Moon sets
        ' first.
        LagMinutes = (UTmoonsetAfterTransit - UTsunset) * 24 * 60

        ' Only a lag strictly between 0 and 120 minutes yields a viewing time, four ninths of the
        ' way from sunset to moonset. Sunset at 18:00 and moonset at 18:45 give 18:20. Otherwise
        ' UTvision is set to 1.0E+89 as a no-time marker.
        If LagMinutes < 120 And LagMinutes > 0 Then
            UTvision = UTsunset + (UTmoonsetAfterTransit - UTsunset) * 4.0# / 9.0#
        Else
            UTvision = 1.0E+89
        End If

        ' Geometric sunset uses altitude 0 instead of −0.833. The Moon and Sun are then recomputed
        ' at that instant, shifted to ephemeris time with DeltaT(ET), to get the azimuth
        ' difference and elongation there.
        UTsunsetGeo = ModAstroFunction.Set_Rise_JD(UTjd, TP, "Sun", 0.0#, "Setting", "Nearest")
        MoonData(UTsunsetGeo + DeltaT(ET) / SecondInDay, MoonLongitudeDeltaT, MoonLatitudeDeltaT, MoonRightAscensionDeltaT, MoonDeclinationDeltaT, GeoMoonAltitudeDeltaT, MoonParallax1DeltaT, MoonRefractionDeltaT, MoonAltitudeDeltaT, MoonAzimuthDeltaT, TP)
        ModAstroFunction.SunData(UTsunsetGeo + DeltaT(ET) / SecondInDay, TP, SunPropertiesSunset)
        ' Daz is Sun azimuth minus Moon azimuth at geometric sunset, so its sign tells on which
        ' side of the Sun the Moon lies.
        Daz = SunPropertiesSunset.Azimuth - MoonAzimuthDeltaT
        DelMoonLong = Fnw360(MoonLongitudeDeltaT - SunLong(UTsunsetGeo + DeltaT(ET) / SecondInDay))
        If DelMoonLong > 180.0 Then DelMoonLong = DelMoonLong - 360

        ' ArcL is the Sun–Moon separation from the longitude difference and the Moon's latitude;
        ' ArcV is then solved from cos ArcL = cos ArcV · cos Daz.
        ArcL = ArcCosine(Cosine(DelMoonLong) * Cosine(MoonLatitudeDeltaT))
        ArcV = ArcCosine(Cosine(ArcL) / Cosine(Daz))
        ' Same lag as LagMinutes but kept in Double; a lag built from a no-event time, beyond a
        ' million minutes in size, becomes 999.
        LAGs = (UTmoonsetAfterTransit - UTsunset) * 24 * 60
        If Math.Abs(LAGs) > 1.0E+06 Then LAGs = 999

        Dim DazMax As Double
        ' Daz is capped at 20 in size, on either side.
        If Math.Abs(Daz) < 20 Then
            DazMax = Daz
        Else
            DazMax = 20
        End If

        ' The result is YES when ArcV exceeds a parabola in Daz or the elongation tops 25 degrees.
        ' For Daz = 10 the limit is −0.97 − 0.137 + 10.3743 ≈ 9.27 degrees; for a Daz of 20 or
        ' more in size it stays at about 6.22. NO carries a trailing space so both strings have
        ' three characters.
        If ArcV > -0.0097 * DazMax ^ 2 - 0.0137 * Math.Abs(DazMax) + 10.3743 Or Math.Abs(DelMoonLong) > 25 Then
            IndianTest = "YES"
        Else
            IndianTest = "NO "
        End If

        Dim Obli As Double, MoonZenith As Single
        Dim HourAngl As Double, MoonDelta As Double, EclipLong As Double

        ' The ecliptic–horizon angle uses a fixed obliquity of 23.44 degrees and, as MoonZenith,
        ' the colatitude 90 minus the place latitude.
        Obli = 23.44
        MoonZenith = 90 - TP.nLatitude
        ' HourAngl is sidereal time at UT minus the place longitude minus 90 degrees, wrapped to
        ' 0..360. When L1 is negative it is mirrored to 360 minus itself.
        HourAngl = Fnw360(Sidereal(UTjd) - TP.nLongitude - 90.0)

        If L1 < 0 Then HourAngl = Fnw360(-HourAngl)
        ' EclipHourAngle comes from the spherical law of cosines on the obliquity, the colatitude
        ' and HourAngl. EclipHorizon is its supplement, so a result of 120 gives 60 degrees.
        EclipHourAngle = ArcCosine(-Cosine(Obli) * Cosine(MoonZenith) + Sine(Obli) * Sine(MoonZenith) * Cosine(HourAngl))

        MoonDelta = modMathematics.ArcSine(Sine(HourAngl) * Sine(Obli) / Sine(EclipHourAngle))
        EclipLong = ArcCosine(Cosine(MoonDelta) * Cosine(HourAngl) + Sine(MoonDelta) * Sine(HourAngl) * Cosine(MoonZenith))

        If HourAngl > 180.0 Then EclipLong = 360.0 - EclipLong
        EclipHorizon = 180.0 - EclipHourAngle

        Dim ArcNM As Double, SineKerenAngle As Double
        ' ArcNM is the Sun–Moon separation from their altitudes and Daz at geometric sunset. The
        ' horn angle's sine is sin(−Daz)·cos(Sun altitude)/sin(ArcNM), and any value not strictly
        ' inside −1..1 is reported as 999.
        ArcNM = ArcCosine(Sine(SunPropertiesSunset.Altitude) * Sine(MoonAltitudeDeltaT) + Cosine(SunPropertiesSunset.Altitude) * Cosine(MoonAltitudeDeltaT) * Cosine(Daz))

        SineKerenAngle = Sine(-Daz) * Cosine(SunPropertiesSunset.Altitude) / Sine(ArcNM)
        If SineKerenAngle > -1 And SineKerenAngle < 1 Then
            MoonKerenA = modMathematics.ArcSine(SineKerenAngle)
        Else
            MoonKerenA = 999
        End If

        ' KR turns the lag into degrees at 360 per day: a 45-minute lag, 0.03125 day, gives 11.25
        ' degrees.
        KR = Fnw1(UTmoonsetAfterTransit - UTsunset) * 360

        ETvision = UTvision + DeltaT(UTjd) / SecondInDay
        ' The verdict combines the longitude and elongation at ET with KR from the lag.
        sSight = Sight(MoonLongitude0, L1, KR)

        Dim LightAngl As Double
        ' The illuminated percentage uses the elongation as the angle: 12 degrees at zero latitude
        ' gives (1 − 0.978)/2·100 ≈ 1.1 percent.
        LightAngl = modMathematics.ArcCosine(Cosine(L1) * Cosine(MoonLatitude0))
        Light = ((1.0# - Cosine(LightAngl)) / 2.0#) * 100.0

    End Sub

    ''' <summary>
    ''' Returns one of three Hebrew verdict strings from the Moon's longitude Lm, the signed
    ''' elongation L1 and KR; DataOneNewMoonData matches the evening string exactly, so its text
    ''' must not change. Traced: Lm = 100, L1 = 12, KR = 11 goes to A (12 is over 10, not over 24),
    ''' then to B (KR between 9 and 14). Int(12) + 11 = 23 exceeds 22, so it falls to D, and L1 &gt;
    ''' 0 gives the evening verdict.
    ''' </summary>
    Function Sight(ByVal Lm As Double, ByVal L1 As Double, ByVal KR As Double) As String
        Dim Se As String, Del_L As Single
        Se = ""
        Del_L = Math.Abs(L1)

        ' Longitudes strictly between 90 and 270 start at A with elongation limits of 10 and 24
        ' degrees; other longitudes use only a 9-degree lower bound before the KR rules at B.
        If Lm < 270 And Lm > 90 Then GoTo A
        If Del_L < 9 Then GoTo C
        GoTo B
A:
        If Del_L <= 10 Then GoTo C
        If Del_L > 24 Then GoTo D
B:
        ' KR of 9 or less always gives the not-seen verdict, and KR above 14 always gives a seen
        ' one. In between, the whole-degree part of the elongation plus KR must exceed 22.
        If KR <= 9 Then GoTo C
        If KR > 14 Then GoTo D
        If Int(Del_L) + KR <= 22 Then GoTo C
D:
        ' L1 decides evening versus morning; every path to D has an elongation of at least 9
        ' degrees, so L1 is never 0 here.
        If L1 > 0 Then Se = "הירח יראה בערב"
        If L1 < 0 Then Se = "הירח יראה בבוקר"
        GoTo E
C:
        Se = "הירח לא יראה"
E:
        Sight = Se

    End Function

    ''' <summary>
    ''' Forms P1 and P2 from the two bodies' right ascensions and declinations and returns the angle
    ''' whose tangent is P1/P2, so the quadrant is limited to ArcTangent's range.
    ''' </summary>
    Function PostionAngle(ByVal RaMoon As Double, ByVal DeMoon As Double, ByVal RaSun As Double, ByVal DeSun As Double) As Double
        Dim P1 As Single, P2 As Single
        P1 = Cosine(DeSun) * Sine(RaSun - RaMoon)
        P2 = Cosine(DeMoon) * Sine(DeSun) - Sine(DeMoon) * Cosine(DeSun) * Cosine(RaSun - RaMoon)
        PostionAngle = ArcTangent(P1 / P2)
    End Function

    ''' <summary>
    ''' Builds a five-column DataTable for UT Julian day NJD. Each SSS call adds one labelled row
    ''' when the matching CheckedList entry is set, and every call records its English label in
    ''' ListStr at the same index. NJD1 is the same instant in ephemeris time and drives the
    ''' position calculations.
    ''' </summary>
    Function DataCurrentMoonAndSunData(ByVal NJD As Double, ByVal TP As CSS.PlaceProperties, ByRef ListStr() As String, ByVal CheckedList() As Boolean, ByVal InterfaceLang As Byte) As DataTable
        Dim mydt As New DataTable, c1 As String, c2 As String, c3 As String, c4 As String
        Dim Lp As Double, M As Double, Mp As Double, D As Double, f As Double, E As Double, T As Double
        Dim LmoonET As Double, LsunET As Double

        Dim NJD1 As Double
        NJD1 = NJD + DeltaT(NJD) / SecondInDay
        ' Only Lp and T are used from the mean elements: Lp becomes the mean lunar longitude shown
        ' near the end, and T feeds the quadratic mean solar longitude below.
        Moon_Lp_M_Mp_D_f_E(NJD1, T, Lp, M, Mp, D, f, E)

        LmoonET = Lp
        LsunET = 280.46645 + 36000.76983 * T + 0.0003032 * T * T
        LsunET = Fnw360(LsunET)

        Dim HebDate As CSS.Hebrew_Date
        ' The Hebrew date is taken at NJD with the zone and summer offsets combined.
        HebDate = JdToHebDate(NJD, TP.nTimeZone + TP.nSummer)
        Select Case InterfaceLang
            Case cLanguage.Hebrew
                mydt.TableName = "נתוני השמש  והירח ל" & TP.HebName & " " & Gim(HebDate.Day, True) & " " & HebMonthNameHeb(HebDate.Year, HebDate.Month, False) & " " & Gim(HebDate.Year, True)
            Case cLanguage.English
                mydt.TableName = "Sun & Moon Data for " & TP.EngName & " " & HebDate.Day.ToString & "/" & HebMonthNameFrench(HebDate.Year, HebDate.Month) & "/" & HebDate.Year.ToString
        End Select

        Dim rMoonLongitude As Double, rMoonLatitude As Double, rMoonRightAscension As Double, rMoonDeclination As Double, rMoonAzimuth As Double
        Dim rUTsunsetGeo As Double, rUTsunriseGeo As Double, rArcV As Double, rDaz As Double, rArcL As Double, rLAGs As Double
        Dim rMoonKerenA As Double, rEclipHorizon As Double, rRealMolad As Double, rUTmoonset As Double, rUTsunset As Double
        Dim rUTsunrise As Double, rUTmoonrise As Double, rUTvision As Double, rKR As Double, rL1 As Double
        Dim rLight As Single
        Dim rIndianTest As String = ""
        Dim rSight As String = ""
        Dim rGeoMoonAltitude As Double, rMoonParallax As Double, rMoonRefraction As Double, rMoonAltitude As Double
        Dim SunProperties As CSS.StarData

        Call MoonAndSunData(NJD1, rMoonLongitude, rMoonLatitude, rMoonRightAscension, rMoonDeclination, rMoonAzimuth, rUTsunsetGeo, _
                            rUTsunriseGeo, rArcV, rDaz, rArcL, rLAGs, rMoonKerenA, rEclipHorizon, rRealMolad, rUTmoonset, rUTsunset, _
                            rUTsunrise, rUTmoonrise, rUTvision, rKR, rL1, rLight, rIndianTest, rSight, _
                            rGeoMoonAltitude, rMoonParallax, rMoonRefraction, rMoonAltitude, SunProperties, TP)

        ' When the Moon's and Sun's geocentric altitudes are within 1.5 degrees, the Moon's
        ' topocentric altitude is rebuilt with the Sun's refraction in place of its own.
        If Math.Abs(rGeoMoonAltitude - SunProperties.GeoAltitude) < 1.5 Then rMoonAltitude = rGeoMoonAltitude + rMoonParallax + SunProperties.Refraction

        Dim DELT1 As Single = 0.000001
        Dim MoonSpeed As Double
        ' Moon speed in degrees per day, from a forward difference over 0.000001 day; the step is
        ' held in a Single.
        MoonSpeed = (MoonLongitude(NJD1 + DELT1) - rMoonLongitude) / DELT1

        ' Midday is the Sun's transit on NJD, shown later as a zone time.
        Dim Midday As Double = ModAstroFunction.Transit_JD(NJD, TP, "Sun", False)

        ' Column order is row number, English label (col4), col2, col3 and Hebrew label (col1),
        ' matching what SSS writes.
        mydt.Columns.Add("N")
        mydt.Columns.Add("Content")
        mydt.Columns.Add("Num1")
        mydt.Columns.Add("Num2")
        mydt.Columns.Add("תוכן")
        ' i0 must start at 0: SSS resets its row counter on Index 0 and increments i0 after each
        ' call, so i0 indexes both ListStr and CheckedList.
        Dim i0 As Integer = 0

        c1 = "יום בשבוע"
        c2 = WeekdayName(JdToDay(NJD, TP.nTimeZone + TP.nSummer))
        c3 = WeekdayName(JdToDay(NJD, TP.nTimeZone + TP.nSummer), True)
        c4 = "Week Day"
        ' SSS clears c1 to c4 through ByRef after each row, so each later block sets only the
        ' columns it shows; here c2 is the full weekday name and c3 the short one.
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "תאריך עברי"
        Dim YEARHEB As String = Gim(HebDate.Year, True)
        ' The year text from Gim loses its first two characters for this row only.
        c2 = Gim(HebDate.Day, True) & " " & HebMonthNameHeb(HebDate.Year, HebDate.Month, False) & " " & YEARHEB.Substring(2, YEARHEB.Length - 2)
        c4 = "Hebrew Date"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "תאריך לועזי"
        c2 = Ldate(NJD, TP.nTimeZone, TP.nSummer, "dd/mmm/yyyy")
        c4 = "Civil Date"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "זמן אזורי"
        ' c3 is set again because SSS cleared it; each JdToZman call in this table formats a UT
        ' Julian day as a 24-hour time with seconds for TP.
        c3 = JdToZman(NJD, TP, "Time/24h with seconds", cLanguage.English, "אשכנז", "", "Closest")
        c4 = "Zone Time"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        Dim MyFormat As String = "#########0.00000"
        c1 = "יום יוליאני"
        c3 = Format(NJD, MyFormat)
        c4 = "JD = Julian Day"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "דלתא T"
        c2 = Format(DeltaT(NJD), "##0.0") & " Seconds"
        c3 = Format(DeltaT(NJD) / SecondInDay, MyFormat)
        c4 = "delta T"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "יום יוליאני אפימרי"
        c3 = Format(NJD1, MyFormat)
        c4 = "JDE = Julian Ephemeris Day"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "אורך השמש -גאוצנטרי"
        c2 = DecimalToMinSec(SunLong(NJD1))
        c3 = Format(SunLong(NJD1), "##0.0000")
        c4 = "Sun - geocentric longitude "
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "אורך הירח -גאוצנטרי"
        c2 = DecimalToMinSec(rMoonLongitude)
        c3 = Format(rMoonLongitude, "##0.0000")
        c4 = "Moon - geocentric longitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "מהירות הירח ביממה"
        c2 = ""
        c3 = Format(MoonSpeed, "##0.00")
        c4 = "Moon speed (Deg. - day"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "רוחב השמש -גאוצנטרי"
        c2 = DecimalToMinSec(0)
        c3 = Format(0, "#0.0000")
        c4 = "Sun - geocentric latitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "רוחב הירח -גאוצנטרי"
        c2 = DecimalToMinSec(rMoonLatitude)
        c3 = Format(rMoonLatitude, "#0.0000")
        c4 = "Moon - geocentric latitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "עלייה ישרה-שמש"
        c2 = DecimalToMinSec(SunProperties.RightAscension)
        c3 = Format(SunProperties.RightAscension, "##0.000")
        c4 = "Sun - right ascension - RA"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "עלייה ישרה-ירח"
        c2 = DecimalToMinSec(rMoonRightAscension)
        c3 = Format(rMoonRightAscension, "##0.000")
        c4 = "Moon - right ascension - RA"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "נטייה-שמש"
        c2 = DecimalToMinSec(SunProperties.Declination)
        c3 = Format(SunProperties.Declination, "##0.000")
        c4 = "Sun - declination"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "נטייה-ירח"
        c2 = DecimalToMinSec(rMoonDeclination)
        c3 = Format(rMoonDeclination, "##0.000")
        c4 = "Moon - declination"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "רום גאוצנטרי-שמש"
        c2 = DecimalToMinSec(SunProperties.GeoAltitude)
        c3 = Format(SunProperties.GeoAltitude, "00.000")
        c4 = "Geo. Sun altitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "פרלקס-שמש"
        c2 = DecimalToMinSec(SunProperties.Parallax)
        c3 = Format(SunProperties.Parallax, "0.000")
        c4 = "Sun parallax"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "רפרקציה-שמש"
        c2 = DecimalToMinSec(SunProperties.Refraction)
        c3 = Format(SunProperties.Refraction, "0.000")
        c4 = "Sun refraction"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "רום טופוצנטרי-שמש"
        c2 = DecimalToMinSec(SunProperties.Altitude)
        c3 = Format(SunProperties.Altitude, "###.000")
        c4 = "Topocentric Sun altitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "אזימוט השמש"
        c2 = DecimalToMinSec(SunProperties.Azimuth)
        c3 = Format(SunProperties.Azimuth, "##0.000")
        c4 = "Sun azimuth"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "חצות היום"
        c3 = JdToZman(Midday, TP, "Time/24h with seconds", cLanguage.English, "אשכנז", "", "Closest")
        c4 = "Midday"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "רום גאוצנטרי-ירח"
        c2 = DecimalToMinSec(rGeoMoonAltitude)
        c3 = Format(rGeoMoonAltitude, "##0.000")
        c4 = "Geo. Moon altitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "פרלקס-ירח"
        c2 = DecimalToMinSec(rMoonParallax)
        c3 = Format(rMoonParallax, "0.000")
        c4 = "Moon parallax"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "רפרקציה-ירח"
        c2 = DecimalToMinSec(rMoonRefraction)
        c3 = Format(rMoonRefraction, "0.000")
        c4 = "Moon refraction"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "רום טופוצנטרי-ירח"
        c2 = DecimalToMinSec(rMoonAltitude)
        c3 = Format(rMoonAltitude, "##0.000")
        c4 = "Topocentric Moon altitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "אזימוט הירח"
        c2 = DecimalToMinSec(rMoonAzimuth)
        c3 = Format(rMoonAzimuth, "##0.000")
        c4 = "Moon azimuth"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "שקיעה גאומטרית של החמה"
        c3 = JdToZman(rUTsunsetGeo, TP, "Time/24h with seconds", cLanguage.English, "אשכנז", "", "Closest")
        c4 = "Geometric Sunset"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "קשת הראייה האנכית הגאומטרית"
        c3 = Format(rArcV, "##0.0")
        c4 = "ArcV at Geo. Sunset"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "הפרש האזימוטים בשקיעה"
        c3 = Format(rDaz, "##0.0")
        c4 = "Daz at Geo. Sunset"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "קשת האור בשקיעה הגאומטרית"
        c3 = Format(rArcL, "##0.0")
        c4 = "ArcL at Geo. Sunset"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "הקריטריון ההודי"
        ' The Indian test is shown only when ArcL is strictly between 0 and 50 degrees, otherwise
        ' three dashes.
        If rArcL > 0 And rArcL < 50 Then
            c3 = rIndianTest
        Else
            c3 = "---"
        End If
        c4 = "Indian Test"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "שם המקום"
        c3 = TP.HebName
        c4 = "Select Place Name"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "מעלת האורך"
        c3 = Format(TP.nLongitude, "###0.000")
        c4 = "Geographic longitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "מעלת הרוחב"
        c3 = Format(TP.nLatitude, "###0.000")
        c4 = "Geographic latitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "הפרש השעות מהזמן האוניברסלי"
        ' The offset shown is the sum of zone and summer hours, joined to text.
        c3 = TP.nTimeZone + TP.nSummer & " Hours "
        c4 = "Time difference to UT"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "גובה מעל האופק במטרים"
        c3 = TP.iHeight
        c4 = "Geographic Height above horizon"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "גיל הירח בשעות"
        ' Moon's age in hours is NJD1 moved back by DeltaT to UT, minus the UT conjunction from
        ' MoonAndSunData; 1.5 days gives 36.00.
        c3 = Format(24 * (NJD1 - rRealMolad - DeltaT(NJD1) / SecondInDay), "###.00")
        c4 = "Moon's age - hours"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "אחוז תאורה"
        c3 = Format(rLight, "###.00") & "%"
        c4 = "Moon - illuminated fraction of disk"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "זווית קרני הירח  מקו הרום "
        c3 = Format(-rMoonKerenA, "###")
        c4 = "Moon - Horn Angle"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "זווית אופק-מילקה"
        c3 = Format(rEclipHorizon, "###.00")
        c4 = "Angle between ecliptic and horizon "
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "אורך ראשון גאוצנטרי"
        c2 = DecimalToMinSec(rL1)
        c3 = Format(rL1, "###.0000")
        c4 = "Elongation on ecliptic"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "קשת הראיה"
        c2 = ""
        c3 = Format(rKR, "###.0000")
        c4 = "KR"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "אורך ראשון + קשת הראיה"
        c2 = DecimalToMinSec(rL1 + rKR)
        c3 = Format(rL1 + rKR, "###.0000")
        c4 = "L1 + KR"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        ' c1 was cleared by the previous SSS call, so this LAG row has an empty Hebrew label; so
        ' do the three mean-longitude rows at the end.
        c3 = Format(rLAGs, "##0.0 minutes")
        c4 = "LAG"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "מרחק ארץ-שמש"
        c3 = Format(SunEarthDistance(NJD1), "###,###,###.0 km")
        c4 = "Sun - distance from Earth"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "מרחק ארץ-ירח"
        c3 = Format(MoonDistance(NJD1), "###,###,###.0 km ")
        c4 = "Moon - distance from Earth"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "זריחת השמש"
        c3 = JdToZman(rUTsunrise, TP, "Time/24h with seconds", cLanguage.English, "אשכנז", "", "Closest")
        c4 = "Sunrise"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "זריחת הירח"
        c2 = ""
        c3 = JdToZman(rUTmoonrise, TP, "Time/24h with seconds", cLanguage.English, "אשכנז", "", "Closest")
        c4 = "Moon rise"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "שקיעת השמש"
        c3 = JdToZman(rUTsunset, TP, "Time/24h with seconds", cLanguage.English, "אשכנז", "", "Closest")
        c4 = "Sunset"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "הזמן המיטבי"
        c3 = JdToZman(rUTvision, TP, "Time/24h with seconds", cLanguage.English, "אשכנז", "", "Closest")
        c4 = "best time (for first sighting of  the New Moon)"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c1 = "שקיעת הירח"
        c3 = JdToZman(rUTmoonset, TP, "Time/24h with seconds", cLanguage.English, "אשכנז", "", "Closest")
        c4 = "Moonset"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        ' LsunET and LmoonET are mean longitudes in degrees; their difference, shown two rows
        ' later, is not wrapped, so it may be negative.
        c3 = Format(LsunET, "###.0000")
        c4 = "Sun mean longitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c3 = Format(LmoonET, "###.0000")
        c4 = "Moon mean longitude"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        c3 = Format(LmoonET - LsunET, "###.0000")
        c4 = "mean elongation on ecliptic"
        SSS(i0, c1, c2, c3, c4, mydt, CheckedList, ListStr)

        Return mydt

    End Function

    ''' <summary>
    ''' Builds one row per month of Hebrew year Hyear, from 1 to HebMonthsCount(Hyear), under a
    ''' title chosen by InterfaceLang. DataOneNewMoon fills the 22 columns in the same order the
    ''' headers are added here.
    ''' </summary>
    Function DataNewViews(ByVal Hyear As Short, ByVal TP As CSS.PlaceProperties, InterfaceLang As Byte) As DataTable

        Dim mydt As New DataTable

        Select Case InterfaceLang
            Case cLanguage.Hebrew
                mydt.TableName = "הראיות הראשונות לשנת " & Gim(Hyear, True) & ". בזמן הזה ר''ח אינם נקבעים לפי הראייה, אלא לפי הלוח הקבוע!"
            Case cLanguage.English
                mydt.TableName = "First Sightings at best time acc to Rambam, in indicated Hebrew year"
        End Select

        Dim dt0 As DataTable = mydt
        dt0.Columns.Add("חודש")
        dt0.Columns.Add("תאריך" & vbCrLf & "לועזי")
        dt0.Columns.Add("שעה")
        dt0.Columns.Add("תאריך" & vbCrLf & "עברי")
        dt0.Columns.Add("יום" & vbCrLf & "בשבוע")
        dt0.Columns.Add("האורך" & vbCrLf & "הראשון")
        dt0.Columns.Add("קשת" & vbCrLf & "הראייה" & vbCrLf & "במעלות")
        dt0.Columns.Add("סכום" & vbCrLf & "א״ר" & vbCrLf & "ק״ר")
        dt0.Columns.Add("גיל" & vbCrLf & "הירח" & vbCrLf & "בשעות")
        dt0.Columns.Add("זווית" & vbCrLf & "אופק" & vbCrLf & "מילקה")
        dt0.Columns.Add("זווית" & vbCrLf & "קרני" & vbCrLf & "הירח")
        dt0.Columns.Add("אחוז" & vbCrLf & "תאורה")
        dt0.Columns.Add("אזימוט" & vbCrLf & "השמש" & vbCrLf & "מהצפון")
        dt0.Columns.Add("אזימוט" & vbCrLf & "הירח" & vbCrLf & "מהצפון")
        dt0.Columns.Add("רום" & vbCrLf & "השמש" & vbCrLf & "טופוצ'")
        dt0.Columns.Add("רום" & vbCrLf & "הירח" & vbCrLf & "טופוצ'")
        dt0.Columns.Add("אורך" & vbCrLf & "השמש")
        dt0.Columns.Add("אורך" & vbCrLf & "הירח")
        dt0.Columns.Add("Arc" & vbCrLf & "V")
        dt0.Columns.Add("Daz")
        dt0.Columns.Add("Arc" & vbCrLf & "L")
        dt0.Columns.Add("Ind." & vbCrLf & "test")

        Dim HebMonthsCount1 As Short = HebMonthsCount(Hyear)
        For Imonth As Short = 1 To HebMonthsCount1
            ' The empty row is added first, so row Imonth − 1 exists when DataOneNewMoon looks it
            ' up.
            dt0.Rows.Add()
            DataOneNewMoon(Hyear, Imonth, mydt, TP)
        Next

        Return mydt

    End Function

    ''' <summary>
    ''' Builds a four-column label/value table for one month's first evening sighting, taking every
    ''' figure from DataOneNewMoonData. When no evening sighting is found, the outputs keep what
    ''' DataOneNewMoonData last assigned, or their zero defaults.
    ''' </summary>
    Function DataBetterView(ByVal Hyear As Short, ByVal Hmonth As Short, ByVal TP As CSS.PlaceProperties, InterfaceLang As Byte) As DataTable

        Dim mydt As New DataTable

        Select Case InterfaceLang
            Case cLanguage.Hebrew
                mydt.TableName = "הזמן המיטבי בחודש  " & HebMonthNameHeb(Hyear, Hmonth, False) & " " & Gim(Hyear, True) & " ל" & TP.HebName
            Case cLanguage.English
                mydt.TableName = "Best view new moon  " & HebMonthNameFrench(Hyear, Hmonth) & " " & Hyear.ToString & " ל" & TP.EngName
        End Select
        Dim dt0 As DataTable = mydt

        Dim ETvision As Double, L1 As Double, KR As Double, RealMolad As Double
        Dim PH As Single, PKeren As Single, Light As Single
        Dim SunAzimuth0 As Double, MoonAzimuth0 As Double, SunAltitude0 As Double, MoonAltitude0 As Double
        Dim Lsun As Double, Lmoon As Double, Mlat As Double, ArcV As Double, Daz As Double, ArcL As Double
        Dim IndTest As String = ""

        DataOneNewMoonData(Hmonth, Hyear, ETvision, L1, KR, RealMolad, PH, PKeren, Light, SunAzimuth0, MoonAzimuth0, SunAltitude0, MoonAltitude0, Lsun, Lmoon, Mlat, ArcV, Daz, ArcL, IndTest, TP)

        ' DataTable column names must be unique, so the four unlabelled columns use one to four
        ' spaces.
        dt0.Columns.Add(" ") : dt0.Columns.Add("  ") : dt0.Columns.Add("   ") : dt0.Columns.Add("    ")

        dt0.Rows.Add()
        dt0.Rows(0)(0) = "תאריך עברי"
        dt0.Rows(0)(1) = HebDate(ETvision, TP, 0, True, False, True)
        dt0.Rows(0)(2) = "תאריך לועזי"
        dt0.Rows(0)(3) = Ldate(ETvision, TP.nTimeZone, TP.nSummer, "dd/mmm/yyyy")
        dt0.Rows.Add()
        dt0.Rows(1)(0) = "יום בשבוע"
        dt0.Rows(1)(1) = "יום " & WeekDayNameLang(NjdToDay(ETvision, TP), cLanguage.Hebrew)
        dt0.Rows(1)(2) = "זווית אופק-מילקה"
        dt0.Rows(1)(3) = Format(PH, "###.00")
        dt0.Rows.Add()
        dt0.Rows(2)(0) = "הזמן המיטבי לצפיה"
        ' SelDllClock = cClock.Auto selects AutoSummerTime for the vision time; any other value is used
        ' directly as the summer offset. Rows 0 and 1 above were written with the nSummer passed
        ' in.
        If SelDllClock = cClock.Auto Then
            TP.nSummer = AutoSummerTime(ETvision, TP)
        Else
            TP.nSummer = SelDllClock
        End If
        dt0.Rows(2)(1) = JdToTime(ETvision, TP.nTimeZone + TP.nSummer, "HH:mm:ss")
        dt0.Rows(2)(2) = "גיל הירח בשעות"
        ' Moon's age in hours from the UT conjunction to the viewing time: 24·(ETvision −
        ' RealMolad).
        dt0.Rows(2)(3) = Format(24 * (ETvision - RealMolad), "##0.00")
        dt0.Rows.Add()
        dt0.Rows(3)(0) = "קשת הראייה"
        dt0.Rows(3)(1) = Format(KR, "###0.00")
        dt0.Rows(3)(2) = "אורך ראשון"
        dt0.Rows(3)(3) = Format(L1, "###0.00")

        dt0.Rows.Add()
        dt0.Rows(4)(0) = "אחוז תאורה"
        dt0.Rows(4)(1) = Format(Light, "##0.0") & "%"
        dt0.Rows(4)(2) = "זווית קרני הירח"
        dt0.Rows(4)(3) = Format(PKeren, "##0.0")

        dt0.Rows.Add()
        dt0.Rows(5)(0) = "רום השמש"
        dt0.Rows(5)(1) = Format((SunAltitude0), "##0.00")
        dt0.Rows(5)(2) = "רום הירח"
        dt0.Rows(5)(3) = Format((MoonAltitude0), "##0.00")

        dt0.Rows.Add()
        dt0.Rows(6)(0) = "אזימוט השמש"
        dt0.Rows(6)(1) = Format(SunAzimuth0, "##0.00")
        dt0.Rows(6)(2) = "אזימוט הירח"
        dt0.Rows(6)(3) = Format(MoonAzimuth0, "##0.00")

        dt0.Rows.Add()
        dt0.Rows(7)(0) = "אורך השמש"
        dt0.Rows(7)(1) = Format((Lsun), "##0.00")
        dt0.Rows(7)(2) = "אורך הירח"
        dt0.Rows(7)(3) = Format((Lmoon), "##0.00")
        dt0.Rows.Add()
        dt0.Rows(8)(0) = "רוחב השמש"
        dt0.Rows(8)(1) = 0
        dt0.Rows(8)(2) = "רוחב הירח"
        dt0.Rows(8)(3) = Format((Mlat), "0.00")

        dt0.Rows.Add()
        dt0.Rows(9)(0) = "מרחק ארץ-שמש"
        ' Both distances are divided by one million and labelled "m.km", millions of kilometres.
        dt0.Rows(9)(1) = Format((SunEarthDistance(ETvision) / 1000000), "###.### m.km")
        dt0.Rows(9)(2) = "מרחק ארץ-ירח"
        dt0.Rows(9)(3) = Format((MoonDistance(ETvision) / 1000000), "0.###### m.km")

        dt0.Rows.Add()
        dt0.Rows(10)(0) = "מעלת האורך"
        dt0.Rows(10)(1) = Format(TP.nLongitude, "####.000")
        dt0.Rows(10)(2) = "מעלת הרוחב"
        dt0.Rows(10)(3) = Format(TP.nLatitude, "####.000")

        dt0.Rows.Add()
        dt0.Rows(11)(0) = "הפרש מגריניץ'"
        dt0.Rows(11)(1) = TP.nTimeZone.ToString & " Hours "
        dt0.Rows(11)(2) = "גובה המקום"
        dt0.Rows(11)(3) = TP.iHeight
        Return mydt
    End Function

    ''' <summary>
    ''' For Hebrew month IMonth of year Hy, finds the first evening after the conjunction on which
    ''' the Moon sets after the Sun and Sight gives the evening verdict. It returns that evening's
    ''' viewing time and sighting figures through ByRef arguments, starting at local noon of the
    ''' conjunction's civil date and trying later days.
    ''' </summary>
    Sub DataOneNewMoonData(ByVal IMonth As Integer, ByVal Hy As Integer, ByRef UTvision As Double, ByRef L1 As Double, ByRef KR As Double, ByRef RealMolad As Double, ByRef EclipHorizon As Single, ByRef MoonKerenA As Single, _
                                            ByRef Light As Single, ByRef SunAzimuth As Double, ByRef MoonAzimuth As Double, ByRef SunAltitude As Double, ByRef MoonAltitude As Double, ByRef Lsun As Double, ByRef Lmoon As Double, _
                                            ByRef MoonLatitude0 As Double, ByRef ArcV As Double, ByRef Daz As Double, _
                                            ByRef ArcL As Double, ByRef IndTest As String, TP As CSS.PlaceProperties)

        ' Molad starts from the third day of the month at hour 12; its first steps move backwards
        ' in time.
        Dim IDay As Integer = 3
        Dim Hb As CSS.Hebrew_Date = HebrewDate(Hy, IMonth, IDay, 12)
        Dim ET As Double = HebDateToJd(Hb, TP.nTimeZone)

        ' Molad works in ephemeris time; DeltaT(ET)/SecondInDay shifts the result to UT.
        RealMolad = Molad(ET, "Molad") - DeltaT(ET) / SecondInDay

        Dim Y1 As Integer, M1 As Integer, D1 As Integer, MoladHour As Double
        ' The conjunction's local civil date is found, and LDTNJD turns that date at 12 o'clock
        ' back into a Julian day, the base for the Day offsets.
        NJDTLD(RealMolad, TP.nTimeZone, TP.nSummer, Y1, M1, D1, MoladHour)
        Dim MoladDateNoon As Double
        LDTNJD(MoladDateNoon, TP.nTimeZone, TP.nSummer, Y1, M1, D1, 12)

        Dim MoonLongitude_0 As Double, MoonRightAscension_0 As Double, MoonDeclination_0 As Double
        Dim GeoMoonAltitude_0 As Double, ParallaxMoon As Double, MoonRefraction_0 As Double

        Dim Day As Short = 0
        Do
            Dim MoonSetAltitude As Double = 0.7275 * MoonParallax(MoladDateNoon + Day, TP) - 0.5667
            Dim UTmoonset As Double = Set_Rise_JD(MoladDateNoon + Day, TP, "Moon", MoonSetAltitude, "Setting", "Nearest")
            Dim UTsunset As Double = Set_Rise_JD(MoladDateNoon + Day, TP, "Sun", -0.833, "Setting", "Nearest")
            Dim SsunsetJ As String = JdToTime(UTsunset, TP.nTimeZone, "HH:mm:ss") & " " & Ldate(UTsunset, TP.nTimeZone, 0, "dd/mmm/yyyy")
            Dim HebSunSet As CSS.Hebrew_Date = JdToHebDate(UTsunset, TP.nTimeZone)
            Dim SmoonsetJ As String = JdToTime(UTmoonset, TP.nTimeZone, "HH:mm:ss") & " " & Ldate(UTmoonset, TP.nTimeZone, 0, "dd/mmm/yyyy")
            Dim HebMoonSet As CSS.Hebrew_Date = JdToHebDate(UTmoonset, TP.nTimeZone)
            ' Rise or set searches that find no event return a value above 10^50; the routine then
            ' leaves at once, with its outputs as they stood.
            If UTmoonset > 10 ^ 50 Or UTsunset > 10 ^ 50 Then Exit Sub

            ' Moonset before sunset means the Moon is not up after sunset that day, so the next
            ' day is tried.
            If UTmoonset < UTsunset Then
                Day += 1
            Else

                ' Uses the same 4/9 rule as MoonAndSunData but with no lag bound. A moonset 45
                ' minutes after sunset puts UTvision 20 minutes after sunset and gives KR = 11.25
                ' degrees.
                UTvision = UTsunset + (UTmoonset - UTsunset) * 4.0# / 9.0#
                Dim SUTV As String = JdToTime(UTvision, TP.nTimeZone, "HH:mm:ss")
                Dim HebUTvision As CSS.Hebrew_Date = JdToHebDate(UTvision, TP.nTimeZone)
                KR = Fnw1(UTmoonset - UTsunset) * 360

                ' Positions are taken at the viewing time itself, converted to ephemeris time with
                ' DeltaT at that time.
                Dim JD_dt As Double = UTvision + DeltaT(UTvision) / SecondInDay

                Dim Day1 As Short = JdToDay(UTvision, TP.nTimeZone + TP.nSummer)
                Lsun = SunLong(JD_dt)
                Lmoon = MoonLongitude(JD_dt)
                Dim MoonLat As Double = MoonLatitude(JD_dt)
                L1 = Fnw360(Lmoon - Lsun)
                If L1 > 180 Then L1 = L1 - 360
                Dim Sight0 As String = Sight(Lmoon, L1, KR)

                Light = (1.0# - Cosine(ArcCosine(Cosine(L1) * Cosine(MoonLat)))) / 2.0# * 100

                ' Only an evening verdict fills the remaining outputs and ends the search; any
                ' other verdict moves to the next day, up to Day = 3.
                If Sight0 = "הירח יראה בערב" Then

                    Call MoonData(JD_dt, MoonLongitude_0, MoonLatitude0, MoonRightAscension_0, MoonDeclination_0, GeoMoonAltitude_0, ParallaxMoon, MoonRefraction_0, MoonAltitude, MoonAzimuth, TP)
                    Dim SunRightAscension0 As Double = SunRightAscension(JD_dt), SunDeclination0 As Double = SunDeclination(JD_dt), SunMer As Double
                    SunMer = Sidereal(JD_dt - DeltaT(JD_dt) / SecondInDay) - SunRightAscension0 - TP.nLongitude
                    SunAltitude = Altitude(SunMer, SunDeclination0, TP.nLatitude)
                    SunAzimuth = Azimuth(SunMer, SunDeclination0, TP.nLatitude)
                    ' Here ArcV and Daz are measured at the viewing time, from the topocentric
                    ' Moon altitude and the Sun's uncorrected altitude, and ArcL comes from cos
                    ' Daz · cos ArcV. MoonAndSunData instead evaluates them at geometric sunset
                    ' from ecliptic longitudes.
                    ArcV = MoonAltitude - SunAltitude
                    Daz = SunAzimuth - MoonAzimuth
                    ArcL = ArcCosine((Cosine(Daz)) * (Cosine(ArcV)))
                    Dim LAGs As Single = (UTmoonset - UTsunset) * 24 * 60
                    If Math.Abs(LAGs) > 1.0E+06 Then LAGs = 999
                    Dim DazMax As Double
                    If Math.Abs(Daz) < 20 Then DazMax = Daz Else DazMax = 20
                    ' Same parabola test as MoonAndSunData, with L1 at the viewing time as the
                    ' elongation.
                    If ArcV > -0.0097 * DazMax ^ 2 - 0.0137 * Math.Abs(DazMax) + 10.3743 Or Math.Abs(L1) > 25 Then IndTest = "YES" Else IndTest = "NO "

                    Dim MoonZenith As Single = 90 - TP.nLatitude
                    Dim HourAngl As Double, MoonDelta As Double, EclipLong As Double, Obli As Double

                    Obli = 23.44

                    ' The ecliptic–horizon angle follows the same construction as MoonAndSunData,
                    ' using sidereal time at UTvision.
                    HourAngl = Fnw360(Sidereal(UTvision) - TP.nLongitude - 90.0)

                    If L1 < 0 Then HourAngl = Fnw360(-HourAngl)
                    Dim EclipHourAngle As Double = ArcCosine(-Cosine(Obli) * Cosine(MoonZenith) + Sine(Obli) * Sine(MoonZenith) * Cosine(HourAngl))

                    MoonDelta = ArcSine(Sine(HourAngl) * Sine(Obli) / Sine(EclipHourAngle))
                    EclipLong = ArcCosine((Cosine(MoonDelta) * Cosine(HourAngl)) + (Sine(MoonDelta) * Sine(HourAngl) * Cosine(MoonZenith)))
                    If HourAngl > 180 Then EclipLong = 360 - EclipLong
                    EclipHorizon = 180 - EclipHourAngle

                    Dim ArcNM As Double = ArcCosine(Sine(SunAltitude) * Sine(MoonAltitude) + Cosine(SunAltitude) * Cosine(MoonAltitude) * Cosine(Daz))
                    Dim SineKerenAngle As Double = Sine(-Daz) * Cosine(SunAltitude) / Sine(ArcNM)
                    ' The horn angle is stored negated here. MoonAndSunData stores it unnegated
                    ' and the detailed table negates it on display, so both tables show the same
                    ' sign.
                    If SineKerenAngle > -1 And SineKerenAngle < 1 Then MoonKerenA = -ArcSine(SineKerenAngle) Else MoonKerenA = 999
                    Exit Do
                End If
                Day += 1
                If Day > 3 Then Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Fills row IMonth − 1 of DT, which DataNewViews must already have added, with 22 formatted
    ''' values for that month's first evening sighting. Every cell is first set to an empty string,
    ''' so no stale value survives.
    ''' </summary>
    Sub DataOneNewMoon(ByVal Hyear As Integer, ByVal IMonth As Integer, ByRef DT As DataTable, ByVal TP As CSS.PlaceProperties)

        Dim UTvision As Double
        Dim L1 As Double, KR As Double, RealMolad As Double, EclipHorizon As Single, MoonKerenA As Single
        Dim Light As Single, SunAzimuth As Double
        Dim MoonAzimuth As Double, SunAltitude As Double, MoonAltitude As Double, Lsun As Double, Lmoon As Double
        Dim MoonLatitude0 As Double, ArcV As Double, Daz As Double, ArcL As Double
        Dim IndTest As String = ""

        DataOneNewMoonData(IMonth, Hyear, UTvision, L1, KR, RealMolad, EclipHorizon, MoonKerenA, Light, SunAzimuth, MoonAzimuth, SunAltitude, MoonAltitude, Lsun, Lmoon, MoonLatitude0, ArcV, Daz, ArcL, IndTest, TP)
        Dim dr As DataRow = DT.Rows(IMonth - 1), i As Short
        For i = 0 To 21 : dr.Item(i) = "" : Next

        ' The summer offset is set for the viewing time, auto-detected when SelDllClock is
        ' cClock.Auto, before the date, time and weekday are formatted.
        If SelDllClock = cClock.Auto Then
            TP.nSummer = AutoSummerTime(UTvision, TP)
        Else
            TP.nSummer = SelDllClock
        End If

        dr.Item(0) = " " & HebMonthNameHeb(Hyear, IMonth, False)
        dr.Item(1) = Ldate(UTvision, TP.nTimeZone, TP.nSummer, "xxx")
        dr.Item(2) = JdToLongTime(UTvision, TP.nTimeZone + TP.nSummer)
        dr.Item(3) = JdToZman(UTvision, TP, "Hebrew/Day && Month", cLanguage.English, "אשכנז", "", "Closest")
        dr.Item(4) = WeekDayNameLang(JdToDay(UTvision, TP.nTimeZone + TP.nSummer), cLanguage.Hebrew)
        dr.Item(5) = Format(L1, "###0.00")
        dr.Item(6) = Format(KR, "###0.00")
        dr.Item(7) = Format(KR + L1, "###0.00")
        ' Moon's age in hours between the UT conjunction and the viewing time.
        dr.Item(8) = Format(24 * (UTvision - RealMolad), "##0.00")
        dr.Item(9) = Format(EclipHorizon, "##0.00")
        dr.Item(10) = Format(MoonKerenA, "##0.00")
        dr.Item(11) = Format(Light, "##0.00")
        dr.Item(12) = Format(SunAzimuth, "##0.00")
        dr.Item(13) = Format(MoonAzimuth, "##0.00")
        dr.Item(14) = Format(SunAltitude, "##0.00")

        dr.Item(15) = Format(MoonAltitude, "##0.00")
        dr.Item(16) = Format(Lsun, "##0.00")
        dr.Item(17) = Format(Lmoon, "##0.00")
        dr.Item(18) = Format(ArcV, "##0.00")
        dr.Item(19) = Format(Daz, "##0.00")
        dr.Item(20) = Format(ArcL, "##0.00")
        dr.Item(21) = IndTest

    End Sub

    ''' <summary>
    ''' Index is the running position shared with the caller: ListStr(Index) always gets the English
    ''' label, but a row is added only when CheckedList(Index) is True. Static RowIndex counts only
    ''' rows actually added and restarts when Index is 0, so row numbers stay consecutive when
    ''' entries are unchecked. Both arrays need an element for every call.
    ''' </summary>
    Sub SSS(ByRef Index As Short, ByRef col1 As String, ByRef col2 As String, ByRef col3 As String, ByRef col4 As String, ByRef DT As DataTable, CheckedList() As Boolean, ByRef ListStr() As String)
        Static RowIndex As Integer
        If Index = 0 Then RowIndex = 0
        ListStr(Index) = col4
        If CheckedList(Index) Then
            DT.Rows.Add()
            DT.Rows(RowIndex)(0) = RowIndex
            DT.Rows(RowIndex)(1) = col4
            DT.Rows(RowIndex)(2) = col2
            DT.Rows(RowIndex)(3) = col3
            DT.Rows(RowIndex)(4) = col1
            RowIndex += 1
        End If
        ' Clearing the four strings through ByRef is what lets callers set only the columns each
        ' row needs.
        Index += 1 : col1 = "" : col2 = "" : col3 = "" : col4 = ""
    End Sub

    ''' <summary>
    ''' Formats decimal degrees as degrees, minutes and seconds, with a degree sign, a minute mark
    ''' and a double quote, led by a space for non-negative values or a minus sign. Rounding carries
    ''' upward: 12.9999 gives 12 degrees, 59 minutes and 59.64 seconds, which rounds to 60, becomes
    ''' 0 with minutes 60, and ends as 13°00'00".
    ''' </summary>
    Function DecimalToMinSec(ByVal d) As String
        Dim s As String = " "
        If (d < 0) Then d = -(d) : s = "-"
        ' Works on the absolute value: Int truncates to whole degrees and whole minutes, and only
        ' the seconds are rounded, by CInt.
        Dim dd As Short = Int(d)
        Dim MinFrac As Single = 60.0 * (d - Int(d))
        Dim m As Short = Int(MinFrac)
        Dim Secs As Short = CInt(60.0 * (MinFrac - m))

        If Secs = 60 Then
            Secs = 0
            m = m + 1
        End If

        If m = 60 Then
            dd = dd + 1
            m = 0
        End If

        ' Str puts a leading space before non-negative numbers, so each part is trimmed; minutes
        ' and seconds are padded to two digits, degrees are not.
        Dim dds As String = Trim(Str(dd))
        If Len(dds) = 2 Then dds = "" & dds
        If Len(dds) = 3 Then dds = "" & dds
        Dim MinText As String = Trim(Str(m))
        If Len(MinText) = 1 Then MinText = "0" & MinText
        Dim SecText As String = ""
        If SecText = " 00'" Then SecText = "    "
        SecText = Trim(Str(Secs))
        If Len(SecText) = 1 Then SecText = "0" & SecText
        If s = "-" Then d = -(d)
        DecimalToMinSec = s & dds & Chr(176) & MinText & "'" & SecText & Chr(34)

    End Function

End Module
