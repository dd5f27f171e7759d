' Builds the text of the Torah reading for one Hebrew date and weekday, in English or Hebrew.
' Kriat_Hatora gets a day label from HebDayDescription and selects on that exact string. Festival,
' fast, Rosh Chodesh and Chanukah labels map to fixed citations, and Chanukah text is passed on to
' ChanukaKriaa. Any other label falls back on the weekday: Shabbat takes the weekly portion from
' ParashaEng or Parasha and adds extra scroll lines for Rosh Chodesh or special-portion markers,
' while Monday and Thursday take the coming Shabbat's portion from OnlyOneParasha. Each scroll is
' built as its own CRLF-separated line, and the lines are joined into one before GM is applied.
Imports System.Math
Partial Public Module ModHebDate

#Region "Public Functions"

    ''' <summary>
    ''' Wd uses 7 for Shabbat and 2 and 5 for Monday and Thursday, and only those values reach the
    ''' weekday fallback. Chool changes the Sukkot intermediate-day and Hoshana Rabba mappings, and
    ''' is passed on to the helpers. Mukafin decides which Purim label gets the reading. TextLang
    ''' equal to cLanguage.English selects English text, and any other value selects Hebrew. A label
    ''' that is not matched, on a weekday other than 2, 5 or 7, gives an empty reading before the
    ''' final step.
    ''' </summary>
    Public Function Kriat_Hatora(ByVal Hdate As CSS.Hebrew_Date, ByVal Wd As Short, ByVal Chool As Boolean, ByVal Mukafin As Boolean, Optional ByVal TextLang As Byte = 1) As String
        Dim s1, ShabatChag As String
        Dim DayDescr As String
        ' Hebrew year, month and day of the coming Shabbat, filled by NJDTHD in the Monday and
        ' Thursday branch and then passed to Chag.
        Dim ShabatHy As Short, ShabatHm As Short, ShabatHd As Short
        Dim TimeZone As Single
        Dim ShabatHrs As Single
        Dim NextWeekJD As Double
        ' Every branch writes either English or Hebrew text depending on this flag. No other
        ' language has its own strings, so any non-English TextLang gets Hebrew.
        Dim flgE As Boolean = (TextLang = cLanguage.English)

        ' The Select below compares this label with exact strings. If HebDayDescription changes a
        ' label, the matching Case string here must change with it, or that day falls through to
        ' the Case Else weekday logic. The Ashkenaz custom is always passed here.
        DayDescr = HebDayDescription(Hdate, Wd, Chool, Nusach_Ashkanz, "")

        ' This value is only a placeholder. The function has no early exit, so the assignment at
        ' the end always replaces it.
        Kriat_Hatora = "xxxx"

        ' s1 starts empty, so a case that assigns nothing ends as an empty string. One example is
        ' the Purim label when Mukafin is True.
        s1 = ""
        Select Case DayDescr

            ' All three Rosh Chodesh labels, first day, second day and the single day, share one
            ' reading.
            Case "א׳ דר״ח", "ב׳ דר״ח", "ר״ח"
                If flgE Then
                    s1 = "Tzav Et Bnei Israel"
                    s1 &= " (Bamidbar 28,1)"
                Else
                    s1 = "צו את בני ישראל"
                    s1 &= " (במדבר כח,א)"
                End If

            ' The Shabbat and weekday forms of the first day share this case, so both get the same
            ' two-scroll text. Each scroll is a separate line joined by vbCrLf, and the end of the
            ' function turns that break into a separator.
            Case "א׳ דר״ה בשבת", "א׳ דר״ה"
                ' Rosh Hashana 1
                If flgE Then
                    s1 = "Sefer A - Vayiera"
                    s1 &= " (Bereshit 21,1)"
                    s1 &= vbCrLf & "Sefer B - Bachodesh Hashevee"
                    s1 &= " (Bamidbar 29,1)"
                Else
                    s1 = "ספר א' - וה' פקד את שרה"
                    s1 &= " (בראשית כא,א)"
                    s1 &= vbCrLf & "ספר ב' - ובחודש השביעי"
                    s1 &= " (במדבר כט,א)"
                End If


            Case "ב׳ דר״ה"
                ' Rosh Hashana 2
                If flgE Then
                    s1 = "Sefer A - Vayiera"
                    s1 &= " (Bereshit 22,1)"
                    s1 &= vbCrLf & "Sefer B - Bachodesh Hashevee"
                    s1 &= " (Bamidbar 29,1)"
                Else
                    s1 = "ספר א' - ויהי אחר הדברים"
                    s1 &= " (בראשית כב,א)"
                    s1 &= vbCrLf & "ספר ב' - ובחודש השביעי"
                    s1 &= " (במדבר כט,א)"
                End If

            ' Every listed minor-fast label gets the same two-part reading, including the advanced
            ' and postponed variants.
            Case "צום גדליה", "צום גדליה נדחה", "צום עשרה בטבת", "תענית אסתר מוקדם", "תענית אסתר", "צום י״ז בתמוז", "צום י״ז בתמוז (נדחה)"
                ' Small Fasts
                If flgE Then
                    s1 = "Vayechal Moshe"
                    s1 &= " (Shemot 32,11)"
                    s1 &= vbCrLf & "Pesol Lecha"
                    s1 &= " (Shemot 34,1)"
                Else
                    s1 = "ויחל משה"
                    s1 &= " (שמות לב,יא)"
                    s1 &= vbCrLf & "פסל לך"
                    s1 &= " (שמות לד,א)"
                End If

            Case "יום כיפור"

                If flgE Then
                    s1 = "Sefer A - Achare Mot"
                    s1 &= " (Vayikra 16,1)"
                    s1 &= vbCrLf & "Sefer B - Beasor Lachodesh"
                    s1 &= " (Bamidbar 29,7)"
                Else
                    s1 = "ספר א' - אחרי מות"
                    s1 &= " (ויקרא טז,א)"
                    s1 &= vbCrLf & "ספר ב' - ובעשור לחודש"
                    s1 &= " (במדבר כט,ז)"
                End If

            Case "א׳ דסוכות", "ב׳ דסוכות", "א׳ דסוכות בשבת"
                ' Sukot 1,2
                If flgE Then
                    s1 = "Sefer A - Shor Oh Kesev"
                    s1 &= " (Vayikra 22,26)"
                    s1 &= vbCrLf & "Sefer B - Bachamisha Asar"
                    s1 &= " (Bamidbar 29,12)"
                Else
                    s1 = "ספר א' - שור או כשב"
                    s1 &= " (ויקרא כב,כו)"
                    s1 &= vbCrLf & "ספר ב' - ובחמשה עשר"
                    s1 &= " (במדבר כט,יב)"
                End If

            ' On the intermediate Shabbat the first-scroll line is fixed, and the second-scroll
            ' line is chosen by Hdate.Day. A Day outside 17 to 20 leaves only the first-scroll
            ' line.
            Case "שבת חוה״מ סוכות"
                If flgE Then
                    s1 = "Sefer A - Re'eh Ata "
                    s1 &= " (Shemot 33,12)"
                Else
                    s1 = "ספר א' - ראה אתה אומר"
                    s1 &= " (שמות לג,יב)"
                End If

                Select Case Hdate.Day
                    Case 17
                        If flgE Then
                            s1 &= vbCrLf & "Sefer B - Bayom Hashelishi"
                            s1 &= " (Bamidbar 29,20)"
                        Else
                            s1 &= vbCrLf & "ספר ב' - וביום השלישי"
                            s1 &= " (במדבר כט,כ)"
                        End If
                    Case 18
                        If flgE Then
                            s1 &= vbCrLf & "Sefer B - Bayom Hareviee"
                            s1 &= " (Bmidbar 29,23)"
                        Else
                            s1 &= vbCrLf & "ספר ב' - וביום הרביעי"
                            s1 &= " (במדבר כט,כג)"
                        End If
                    Case 19
                        If flgE Then
                            s1 &= vbCrLf & "Sefer B - Bayom Hachamishi"
                            s1 &= " (Bamidbar 29,26)"
                        Else
                            s1 &= vbCrLf & "ספר ב' - וביום החמישי"
                            s1 &= " (במדבר כט,כו)"
                        End If
                    Case 20
                        If flgE Then
                            s1 &= vbCrLf & "Sefer B - Bayom Hashishi"
                            s1 &= " (Bamidbar 29,29)"
                        Else
                            s1 &= vbCrLf & "ספר ב' - וביום השישי"
                            s1 &= " (במדבר כט,כט)"
                        End If
                End Select

            ' On intermediate weekdays the mapping from Day to section depends on Chool. With
            ' Chool False, Day 16 gives the second-day section and Day 20 gives the sixth-day
            ' section.
            Case "חוה״מ סוכות"
                If Not Chool Then
                    Select Case Hdate.Day
                        Case 16
                            If flgE Then
                                s1 = "Bayom Hasheni"
                                s1 &= " (Bamidbar 29,17)"
                            Else
                                s1 = "וביום השני"
                                s1 &= " (במדבר כט,יז)"
                            End If
                        Case 17
                            If flgE Then
                                s1 = "Bayom Hashelishi"
                                s1 &= " (Bamidbar 29,20)"
                            Else
                                s1 = "וביום השלישי"
                                s1 &= " (במדבר כט,כ)"
                            End If
                        Case 18
                            If flgE Then
                                s1 = "Bayom Hareviee"
                                s1 &= " (Bmidbar 29,23)"
                            Else
                                s1 = "וביום הרביעי"
                                s1 &= " (במדבר כט,כג)"
                            End If
                        Case 19
                            If flgE Then
                                s1 = "Bayom Hachamishi"
                                s1 &= " (Bamidbar 29,26)"
                            Else
                                s1 = "וביום החמישי"
                                s1 &= " (במדבר כט,כו)"
                            End If
                        Case 20
                            If flgE Then
                                s1 = "Bayom Hashishi"
                                s1 &= " (Bamidbar 29,29)"
                            Else
                                s1 = "וביום השישי"
                                s1 &= " (במדבר כט,כט)"
                            End If
                    End Select
                Else
                    ' With Chool True each Day maps to the section one day earlier than in the
                    ' branch above, for example Day 18 gives the third-day section instead of the
                    ' fourth. Day 16 has no case here, so it leaves s1 empty.
                    Select Case Hdate.Day
                        Case 17
                            If flgE Then
                                s1 = "Bayom Hasheni"
                                s1 &= " (Bamidbar 29,17)"
                            Else
                                s1 = "וביום השני"
                                s1 &= " (במדבר כט,יז)"
                            End If
                        Case 18
                            If flgE Then
                                s1 &= "Bayom Hashelishi"
                                s1 &= " (Bamidbar 29,20)"
                            Else
                                s1 = "וביום השלישי"
                                s1 &= " (במדבר כט,כ)"
                            End If
                        Case 19
                            If flgE Then
                                s1 = "Bayom Hareviee"
                                s1 &= " (Bmidbar 29,23)"
                            Else
                                s1 = "וביום הרביעי"
                                s1 &= " (במדבר כט,כג)"
                            End If
                        Case 20
                            If flgE Then
                                s1 = "Bayom Hachamishi"
                                s1 &= " (Bamidbar 29,26)"
                            Else
                                s1 = "וביום החמישי"
                                s1 &= " (במדבר כט,כו)"
                            End If
                    End Select
                End If

            ' Hoshana Rabba also depends on Chool: the seventh-day section when Chool is False,
            ' and the fifth-day section when it is True.
            Case "הושענא רבה"
                If Not Chool Then
                    If flgE Then
                        s1 = "Bayom Hasheviee"
                        s1 &= " (Bamidbar 29,32)"
                    Else
                        s1 = "וביום השביעי"
                        s1 &= " (במדבר כט,לב)"
                    End If
                Else
                    If flgE Then
                        s1 = "Bayom Hachamishi"
                        s1 &= " (Bamidbar 29,26)"
                    Else
                        s1 = "וביום החמישי"
                        s1 &= " (במדבר כט,כו)"
                    End If
                End If

            ' Shemini Atzeret gets a first scroll and a maftir line. The maftir line uses the same
            ' Bamidbar 29,35 section as the third scroll of the next case.
            Case "שמ״ע"

                If flgE Then
                    s1 = "Sefer A - Aser Teaser"
                    s1 &= " (Devarim 14,22)"
                    s1 &= vbCrLf & "Maftir - Bayom Hashemini"
                    s1 &= " (Bamidbar 29,35)"
                Else
                    s1 = "ספר א' - עשר תעשר"
                    s1 &= " (דברים יד,כב)"
                    s1 &= vbCrLf & "מפטיר - ביום השמיני"
                    s1 &= " (במדבר כט,לה)"
                End If

            ' This case builds three scroll lines labelled A, B and C, which the end of the
            ' function joins into one string.
            Case "שמ״ת"

                If flgE Then
                    s1 = "Sefer A - Zot Haberacha"
                    s1 &= " (Devarim 33,1)"
                    s1 &= vbCrLf & "Sefer B - Bereshit"
                    s1 &= " (Bereshit 1,1)"
                    s1 &= vbCrLf & "Sefer C - Bayom Hashemini"
                    s1 &= " (Bamidbar 29,35)"
                Else
                    s1 = "ספר א' - וזאת הברכה"
                    s1 &= " (דברים לג,א)"
                    s1 &= vbCrLf & "ספר ב' - בראשית ברא"
                    s1 &= " (בראשית א,א)"
                    s1 &= vbCrLf & "ספר ג' - ביום השמיני"
                    s1 &= " (במדבר כט,לה)"
                End If

            ' Each Chanukah case sets only that day's section in s1. It then passes s1, the
            ' weekday, the date, Chool and the language flag to ChanukaKriaa, and the returned
            ' string replaces s1.
            Case "א׳ דחנוכה"
                If flgE Then
                    s1 = "Vayehi Beyom Kalot Meshe"
                    s1 &= " (Bamidbar 7,1)"
                Else
                    s1 = "ויהי ביום כלות משה"
                    s1 &= " (במדבר ז,א)"
                End If
                s1 = ChanukaKriaa(s1, Wd, Hdate, Chool, flgE)


            Case "ב׳ דחנוכה"
                If flgE Then
                    s1 = "Bayom Hasheni"
                    s1 &= " (Bamidbar 7,18)"
                Else
                    s1 = "ביום השני"
                    s1 &= " (במדבר ז,יח)"
                End If
                s1 = ChanukaKriaa(s1, Wd, Hdate, Chool, flgE)

            Case "ג׳ דחנוכה"
                If flgE Then
                    s1 = "Bayom Hasheleshi"
                    s1 &= " ( Bamodbar 7,24)"
                Else
                    s1 = "ביום השלישי"
                    s1 &= " (במדבר ז,כד)"
                End If
                s1 = ChanukaKriaa(s1, Wd, Hdate, Chool, flgE)

            Case "ד׳ דחנוכה"
                If flgE Then
                    s1 = "Bayom Hareviee"
                    s1 &= " (Bamidbar 7,30)"
                Else
                    s1 = "ביום הרביעי"
                    s1 &= " (במדבר ז,ל)"
                End If
                s1 = ChanukaKriaa(s1, Wd, Hdate, Chool, flgE)


            ' The fifth-day and sixth-day labels here include the Rosh Chodesh wording, so only
            ' those exact forms are matched.
            Case "ה׳ דחנוכה ערב ראש חודש"
                If flgE Then
                    s1 = "Bayom Hachamishi"
                    s1 &= " (Bamidbar 7,36)"
                Else
                    s1 = "ביום החמישי"
                    s1 &= " (במדבר ז,לו)"
                End If
                s1 = ChanukaKriaa(s1, Wd, Hdate, Chool, flgE)

            Case "ו׳ דחנוכה ראש חודש"
                If flgE Then
                    s1 = "Bayom Hashishi"
                    s1 &= " (Bamidbar 7,42)"
                Else
                    s1 = "ביום השישי"
                    s1 &= " (במדבר ז,מב)"
                End If
                s1 = ChanukaKriaa(s1, Wd, Hdate, Chool, flgE)


            ' The plain seventh-day label and its Rosh Chodesh form share the same section.
            Case "ז׳ דחנוכה", "ז׳ דחנוכה ראש חודש"
                If flgE Then
                    s1 = "Bayom Hasheviee"
                    s1 &= " (Bamidbar 7,48)"
                Else
                    s1 = "ביום השביעי"
                    s1 &= " (במדבר ז,מח)"
                End If
                s1 = ChanukaKriaa(s1, Wd, Hdate, Chool, flgE)

            Case "זאת חנוכה"
                If flgE Then
                    s1 = "Bayom Hashemini"
                    s1 &= " (Bamidbar 7,54)"
                Else
                    s1 = "ביום השמיני"
                    s1 &= " (במדבר ז,נד)"
                End If
                s1 = ChanukaKriaa(s1, Wd, Hdate, Chool, flgE)

            ' Purim and Shushan Purim read the same section, and Mukafin decides which label gets
            ' it. With Mukafin True this label yields an empty reading, and with Mukafin False the
            ' Shushan Purim label below yields one.
            Case "פורים"

                If Not Mukafin Then
                    If flgE Then
                        s1 = "Vayavo Amalek"
                        s1 &= " (Shemot 17,8)"
                    Else
                        s1 = "ויבוא עמלק"
                        s1 &= " (שמות יז,ח)"
                    End If
                End If

            Case "שושן פורים"


                If Mukafin Then
                    If flgE Then
                        s1 = "Vayavo Amalek"
                        s1 &= " (Shemot 17,8)"
                    Else
                        s1 = "ויבוא עמלק"
                        s1 &= " (שמות יז,ח)"
                    End If
                End If


            ' The Shabbat and weekday forms of the first day share this reading, as with Rosh
            ' Hashana above.
            Case "א׳ דפסח בשבת", "א׳ דפסח"
                ' Pesach 1
                If flgE Then
                    s1 = "Sefer A - Mishchu Vekechu"
                    s1 &= " (Shemot 12,21)"
                    s1 &= vbCrLf & "Sefer B - Bachodesh Harishon"
                    s1 &= " (Bamidbar 28,16)"
                Else
                    s1 = "ספר א' - משכו וקחו"
                    s1 &= " (שמות יב,כא)"
                    s1 &= vbCrLf & "ספר ב' - ובחודש הראשון"
                    s1 &= " (במדבר כח,טז)"
                End If

            Case "ב׳ דפסח"
                ' Pesach 2
                If flgE Then
                    s1 = "Sefer A - Shor oh Kesev"
                    s1 &= " (Vayikra 22,26)"
                    s1 &= vbCrLf & "Sefer B - Bachodesh Harishon"
                    s1 &= " (Bamidbar 28,16)"
                Else
                    s1 = "ספר א' - שור או כשב"
                    s1 &= " (ויקרא כב,כו)"
                    s1 &= vbCrLf & "ספר ב' - ובחודש הראשון"
                    s1 &= " (במדבר כח,טז)"
                End If

            ' The intermediate Shabbat of Pesach has a fixed first scroll and the same second
            ' scroll used on every Pesach intermediate day.
            Case "שבת חוה״מ פסח"
                If flgE Then
                    s1 = "Sefer A - Re'eh Ata Omer"
                    s1 &= " (Shemot 33,12)"
                    s1 &= vbCrLf & "Sefer B - Vehikravtem"
                    s1 &= " (Bamidbar 28,19)"
                Else
                    s1 = "ספר א' - ראה אתה אומר"
                    s1 &= " (שמות לג,יב)"
                    s1 &= vbCrLf & "ספר ב' - והקרבתם"
                    s1 &= " (במדבר כח,יט)"
                End If

            ' The first scroll depends on Hdate.Day, and for days 18 and 19 also on Wd. The
            ' second-scroll line is always appended. Example: Day 18 with Wd = 1 gives Shemot
            ' 13,1, while Day 18 on any other weekday gives Shemot 22,24. A Day outside 16 to 20
            ' leaves only the second-scroll line.
            Case "חוה״מ פסח"
                Select Case Hdate.Day
                    Case 16
                        If flgE Then
                            s1 = "Sefer A - Shor oh Kesev"
                            s1 &= " (Vayikra 22,26)"
                        Else
                            s1 = "ספר א' - שור או כשב"
                            s1 &= " (ויקרא כב,כו)"
                        End If
                    Case 17
                        If flgE Then
                            s1 = "Sefer A - Kadesh li Kol Bechor"
                            s1 &= " (Shemot 13,1)"
                        Else
                            s1 = "ספר א' - קדש לי כל בכור"
                            s1 &= " (שמות יג,א)"
                        End If
                    Case 18
                        If Wd = 1 Then
                            If flgE Then
                                s1 = "Sefer A - Kadesh li kol bechor"
                                s1 &= " (Shemot 13,1)"
                            Else
                                s1 = "ספר א' - קדש לי כל בכור"
                                s1 &= " (שמות יג,א)"
                            End If
                        Else
                            If flgE Then
                                s1 = "Sefer A - Im kesef"
                                s1 &= " (Shemot 22,24)"
                            Else
                                s1 = "ספר א' - אם כסף"
                                s1 &= " (שמות כב,כד)"
                            End If
                        End If
                    Case 19
                        If Wd = 2 Then
                            If flgE Then
                                s1 = "Sefer A - Im kesef"
                                s1 &= " (Shemot 22,24)"
                            Else
                                s1 = "ספר א' - אם כסף"
                                s1 &= " (שמות כב,כד)"
                            End If
                        Else
                            If flgE Then
                                s1 = "Sefer A - Pesol Lecha"
                                s1 &= " (Shemot 34,1)"
                            Else
                                s1 = "ספר א' - פסל לך"
                                s1 &= " (שמות לד,א)"
                            End If
                        End If
                    Case 20
                        If flgE Then
                            s1 = "Sefer A - Bemidbar Sinay"
                            s1 &= " (Bamidbar 9,1)"
                        Else
                            s1 = "ספר א' - במדבר סיני"
                            s1 &= " (במדבר ט,א)"
                        End If
                End Select
                If flgE Then
                    s1 &= vbCrLf & "Sefer B - Vehikravtem"
                    s1 &= " (Bamidbar 28,19)"
                Else
                    s1 &= vbCrLf & "ספר ב' - והקרבתם"
                    s1 &= " (במדבר כח,יט)"
                End If

            Case "ז׳ דפסח בשבת", "ז׳ דפסח"
                'Pesach 7

                If flgE Then
                    s1 = "Sefer A - Vayehi beshalach"
                    s1 &= " (Shemot 13,17)"
                    s1 &= vbCrLf & "Sefer B - Vehikravtem"
                    s1 &= " (Bamidbar 28,19)"
                Else
                    s1 = "ספר א' - ויהי בשלח"
                    s1 &= " (שמות יג,יז)"
                    s1 &= vbCrLf & "ספר ב' - והקרבתם"
                    s1 &= " (במדבר כח,יט)"
                End If

            ' The eighth day of Pesach, in either label form, switches its first scroll on Wd. Wd
            ' = 7 gives Devarim 14,22, and any other weekday gives Devarim 15,19.
            Case "ח׳ דפסח בשבת", "ח׳ דפסח"
                'Pesach 8
                If Wd <> 7 Then
                    If flgE Then
                        s1 = "Sefer A - Kol Habechor"
                        s1 &= " (Devarim 15,19)"
                    Else
                        s1 = "ספר א' - כל הבכור"
                        s1 &= " (דברים טו,יט)"
                    End If
                Else
                    If flgE Then
                        s1 = "Sefer A - Aser Te'aser"
                        s1 &= " (Devarim 14,22)"
                    Else
                        s1 = "ספר א' - עשר תעשר"
                        s1 &= " (דברים יד,כב)"
                    End If
                End If
                If flgE Then
                    s1 &= vbCrLf & "Sefer B - Vehikravtem"
                    s1 &= " (Bamidbar 28,19)"
                Else
                    s1 &= vbCrLf & "ספר ב' - והקרבתם"
                    s1 &= " (במדבר כח,יט)"
                End If


            Case "א׳ דשבועות"
                ' Shavuot 1
                If flgE Then
                    s1 = "Sefer A - Bachodesh hashelishi"
                    s1 &= " (Shemot 19,1)"
                    s1 &= vbCrLf & "Sefer B - Beyom Habikurim"
                    s1 &= " (Bamidbar 28,26)"
                Else
                    s1 = "ספר א' - בחודש השלישי"
                    s1 &= " (שמות יט,א)"
                    s1 &= vbCrLf & "ספר ב' - וביום הבכורים"
                    s1 &= " (במדבר כח,כו)"
                End If

            ' The second day of Shavuot uses the same Wd = 7 switch as the eighth day of Pesach,
            ' then appends the Shavuot second scroll.
            Case "ב׳ דשבועות"
                ' Shavuot 2
                If Wd <> 7 Then
                    If flgE Then
                        s1 = "Sefer A - Kol Habechor"
                        s1 &= " (Devarim 15,19)"
                    Else
                        s1 = "ספר א' - כל הבכור"
                        s1 &= " (דברים טו,יט)"
                    End If
                Else
                    If flgE Then
                        s1 = "Sefer A - Aser Te'aser"
                        s1 &= " (Devarim 14,22)"
                    Else
                        s1 = "ספר א' - עשר תעשר"
                        s1 &= " (דברים יד,כב)"
                    End If
                End If
                If flgE Then
                    s1 &= vbCrLf & "Sefer B - Beyom Habikurim"
                    s1 &= " (Bamidbar 28,26)"
                Else
                    s1 &= vbCrLf & "ספר ב' - וביום הבכורים"
                    s1 &= " (במדבר כח,כו)"
                End If

            ' The plain and postponed forms of the fast share this single reading.
            Case "צום תשעה באב", "צום תשעה באב (נדחה)"
                ' Tisha B'av
                If flgE Then
                    s1 = "Ki tolid banim"
                    s1 &= " (Devarim 4,25)"
                Else
                    s1 = "כי תוליד בנים"
                    s1 &= " (דברים ד,כה)"
                End If

            ' Any label not matched above comes here, and the weekday decides the result. Shabbat
            ' gets the weekly portion, Monday and Thursday get the first part of the coming
            ' Shabbat's portion, and other days get nothing.
            Case Else
                Select Case Wd
                    Case 7
                        If flgE Then
                            ' English and Hebrew portion names come from two different functions.
                            ' The special-portion parsing below depends on the marker format each
                            ' one returns.
                            s1 = ParashaEng(Hdate, Chool)
                        Else
                            s1 = Parasha(Hdate, Chool, False)
                        End If
                        ' Day 1 or Day 30 of the month is treated as Rosh Chodesh. The portion
                        ' becomes the first scroll, and a Rosh Chodesh line is appended as the
                        ' second.
                        If Hdate.Day = 1 Or Hdate.Day = 30 Then
                            If flgE Then
                                s1 = "Sefer A - " & s1
                                s1 &= vbCrLf & "Sefer B - Bershe Chodsheichem"
                            Else
                                s1 = "ספר א' - " & s1
                                s1 &= vbCrLf & "ספר ב' - ובראשי חדשיכם"
                            End If
                        End If

                        ' e1 labels the scroll for a special portion. It is B normally, or C when
                        ' the Rosh Chodesh step has already used B. Example: a Shabbat on Day 30
                        ' whose portion carries a Shekalim marker gets "Sefer C -" on the Shekalim
                        ' line.
                        Dim e1 As String
                        If flgE Then
                            e1 = "Sefer B -"

                            If s1.Contains("Sefer B") Then e1 = e1.Replace("B", "C")
                        Else
                            e1 = "ספר ב' - "

                            If s1.Contains("ספר ב") Then e1 = e1.Replace("ב", "ג")
                        End If

                        ' a1 is the first scroll's label, left out when the Rosh Chodesh line above
                        ' already put it on.
                        Dim a1 As String = If(flgE, "Sefer A - ", "ספר א' - ")
                        If s1.StartsWith(a1) Then a1 = ""

                        ' English portion text marks a special portion with a "/Name" suffix. Each
                        ' block below removes the suffix, puts a1 in front of the portion, and
                        ' appends a new line with e1, the name and its citation. Example:
                        ' "P/Shekalim" on Day 10 becomes "Sefer A - P", then a CRLF, then "Sefer B
                        ' - Shekalim (Shemot 30,11)".
                        If flgE Then
                            'Shekalim
                            If s1.Contains("/Shekalim") Then
                                s1 = s1.Replace("/Shekalim", "")
                                s1 = a1 & s1 & vbCrLf & e1 & " Shekalim"
                                s1 &= " (Shemot 30,11)"
                            End If

                            'Zachor
                            If s1.Contains("/Zachor") Then
                                s1 = s1.Replace("/Zachor", "")
                                s1 = a1 & s1 & vbCrLf & e1 & " Zachor"
                                s1 &= " (Devarim 25,17)"
                            End If

                            'Para

                            If s1.Contains("/Parah") Then
                                s1 = s1.Replace("/Parah", "")
                                s1 = a1 & s1 & vbCrLf & e1 & " Parah"
                                s1 &= " (Bamidbar 19,1)"
                            End If

                            'HaChodesh

                            If s1.Contains("/Hachodesh") Then
                                s1 = s1.Replace("/Hachodesh", "")
                                s1 = a1 & s1 & vbCrLf & e1 & " Hachodesh"
                                s1 &= " (Shemot 12,1)"
                            End If

                        Else

                            'שקלים
                            If s1.Contains("שקלים") Then
                                s1 = s1.Replace(" שקלים", "")
                                s1 = a1 & s1 & vbCrLf & e1 & "שקלים"
                                s1 &= " (שמות ל,יא)"
                            End If

                            'זכור
                            If s1.Contains("זכור") Then
                                s1 = s1.Replace(" זכור", "")
                                s1 = a1 & s1 & vbCrLf & e1 & "זכור"
                                s1 &= " (דברים כה,יז)"
                            End If

                            'פרה

                            If s1.Contains("פרה") Then
                                s1 = s1.Replace(" פרה", "")
                                s1 = a1 & s1 & vbCrLf & e1 & "פרה"
                                s1 &= " (במדבר יט,א)"
                            End If

                            'החודש
                            If s1.Contains("החודש") Then
                                s1 = s1.Replace(" החודש", "")
                                s1 = a1 & s1 & vbCrLf & e1 & "החודש"
                                s1 &= " (שמות יב,א)"
                            End If
                        End If

                    ' On Monday and Thursday the reading is the coming Shabbat's portion. If that
                    ' Shabbat is a festival or intermediate day, the portion of the following week
                    ' is used instead.
                    Case 2, 5
                        ' Monday & Thursdays
                        ' find next Shabbos
                        Dim ShabatJD As Double
                        ' Every date conversion in this branch uses this same TimeZone value.
                        TimeZone = 0
                        ' With 7 as Shabbat, adding 7 - Wd reaches the next Shabbat. Wd = 2 adds 5
                        ' days, and Wd = 5 adds 2.
                        ShabatJD = HebDateToJd(Hdate, TimeZone) + 7 - Wd

                        ' This converts the Shabbat Julian day back to parts in ShabatHy, ShabatHm and
                        ' ShabatHd, so Chag can test that Shabbat rather than the weekday.
                        NJDTHD(ShabatJD, TimeZone, 0, ShabatHy, ShabatHm, ShabatHd, ShabatHrs)
                        ' Only the two labels compared on the next line push the lookup a week
                        ' ahead. Any other result from Chag keeps the current week.
                        ShabatChag = Chag(ShabatHy, ShabatHm, ShabatHd, Chool)
                        If ShabatChag = "חג" Or ShabatChag = "חוה^מ" Then
                            ' The extra week is added to the weekday date, not to the Shabbat
                            ' found in ShabatJD. Hdate therefore stays a Monday or Thursday, and
                            ' ShabatJD is used only for the festival test.
                            NextWeekJD = HebDateToJd(Hdate, TimeZone)
                            NextWeekJD = NextWeekJD + 7
                            Hdate = JdToHebDate(NextWeekJD, TimeZone)
                        End If

                        ' get the SheliSheni reading for that Shabbos
                        If flgE Then
                            ' The weekday date, advanced a week or not, goes to OnlyOneParasha,
                            ' and a suffix marks the reading as running up to the second section.
                            ' Festival labels that may come back are then replaced with the name
                            ' of the final portion.
                            s1 = OnlyOneParasha(Hdate, Chool, TextLang) & " To Sheni"
                            s1 = s1.Replace("שמ״ת בשבת", "Zot Habracha")
                            s1 = s1.Replace("Simchat Tora", "Zot Habracha")
                            s1 = s1.Replace("שמ״ע בשבת", "Zot Habracha")
                            s1 = s1.Replace("Shemini Atzeret", "Zot Habracha")
                        Else
                            ' The longer labels that end in the Shabbat wording are replaced
                            ' before the bare labels. Otherwise the bare replacement would leave
                            ' that wording behind after the new name.
                            s1 = OnlyOneParasha(Hdate, Chool, TextLang) & " עד שני"
                            s1 = s1.Replace("שמ״ת בשבת", "זאת הברכה")
                            s1 = s1.Replace("שמ״ת", "זאת הברכה")
                            s1 = s1.Replace("שמ״ע בשבת", "זאת הברכה")
                            s1 = s1.Replace("שמ״ע", "זאת הברכה")
                        End If

                    ' Sunday, Tuesday, Wednesday and Friday without a matched label get no
                    ' reading.
                    Case Else
                        s1 = ""
                End Select

        End Select


        ' Multi-line readings are flattened into one line, joined with " / " in English and " \ "
        ' in Hebrew. Example: the two Rosh Hashana lines become "Sefer A - Vayiera (Bereshit 21,1)
        ' / Sefer B - Bachodesh Hashevee (Bamidbar 29,1)".
        If flgE Then
            s1 = s1.Replace(vbCrLf, " / ")
        Else
            s1 = s1.Replace(vbCrLf, " \ ")
        End If

        ' GM is applied only after flattening, and its result is the value returned on every path.
        Kriat_Hatora = GM(s1)
    End Function


#End Region


End Module
