Imports System.IO
Imports System.Reflection

Namespace My.Resources

    ''' <summary>
    ''' The text resources embedded from src/Resources. Each name returns its file's whole text.
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' Reads the embedded resource named Name from the assembly that holds this module and
        ''' returns its whole text. The name must match the manifest name exactly, including case
        ''' and any "Class." prefix; otherwise GetManifestResourceStream returns Nothing and the
        ''' StreamReader constructor throws ArgumentNullException.
        ''' </summary>
        Friend Function ResourceText(Name As String) As String
            ' Nothing is cached, so each call opens the stream again and reads the full text
            ' again.
            Using S As Stream = GetType(Resources).Assembly.GetManifestResourceStream(Name)
                ' The text is decoded as UTF-8. With this constructor, a byte-order mark at the
                ' start is detected and skipped. Disposing the reader also closes S.
                Using R As New StreamReader(S, System.Text.Encoding.UTF8)
                    ' Returning inside both Using blocks still disposes the reader and then the
                    ' stream once ReadToEnd has finished.
                    Return R.ReadToEnd
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Unlike the class-based properties below, this manifest name has no class prefix, so it
        ''' is just the property name.
        ''' </summary>
        Friend ReadOnly Property Zohar_Yomi_text As String
            Get
                Return ResourceText("Zohar_Yomi_text")
            End Get
        End Property
    End Module

    ''' <summary>
    ''' Groups the resources whose manifest names start with "res_Zmanim.". Its members are Shared,
    ''' so they are read as res_Zmanim.Ashkenazi without creating an instance.
    ''' </summary>
    Friend Class res_Zmanim
        Friend Shared ReadOnly Property Ashkenazi As String
            Get
                ' The lookup uses this literal string. Renaming the property does not change which
                ' resource is read, and renaming the resource means editing this string.
                Return ResourceText("res_Zmanim.Ashkenazi")
            End Get
        End Property
        Friend Shared ReadOnly Property Ashkenazi_Short As String
            Get
                Return ResourceText("res_Zmanim.Ashkenazi_Short")
            End Get
        End Property
        Friend Shared ReadOnly Property Sefaradi As String
            Get
                Return ResourceText("res_Zmanim.Sefaradi")
            End Get
        End Property
        Friend Shared ReadOnly Property Europe As String
            Get
                Return ResourceText("res_Zmanim.Europe")
            End Get
        End Property
        Friend Shared ReadOnly Property Tokatzinski As String
            Get
                Return ResourceText("res_Zmanim.Tokatzinski")
            End Get
        End Property
        Friend Shared ReadOnly Property Levana As String
            Get
                Return ResourceText("res_Zmanim.Levana")
            End Get
        End Property
        Friend Shared ReadOnly Property HaKotel As String
            Get
                Return ResourceText("res_Zmanim.HaKotel")
            End Get
        End Property
        Friend Shared ReadOnly Property Kise_Rachamim As String
            Get
                Return ResourceText("res_Zmanim.Kise_Rachamim")
            End Get
        End Property
        Friend Shared ReadOnly Property Temanim As String
            Get
                Return ResourceText("res_Zmanim.Temanim")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Follows the same pattern as res_Zmanim, with the prefix "res_Fixed_Texts_Dll.".
    ''' </summary>
    Friend Class res_Fixed_Texts_Dll
        Friend Shared ReadOnly Property WorldPlc As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.WorldPlc")
            End Get
        End Property
        Friend Shared ReadOnly Property Day_Description As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Day_Description")
            End Get
        End Property
        Friend Shared ReadOnly Property Parashot_Data1 As String
            Get
                ' Keriah_Pereq_Pasuq passes this text to ConvertTextToDataTable only while
                ' KriahTable is Nothing, then keeps the resulting table, so a new reading lookup
                ' does not read this resource again.
                Return ResourceText("res_Fixed_Texts_Dll.Parashot_Data1")
            End Get
        End Property
        Friend Shared ReadOnly Property Parashot_14_Kinds1 As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Parashot_14_Kinds1")
            End Get
        End Property
        Friend Shared ReadOnly Property RavDebelitski As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.RavDebelitski")
            End Get
        End Property
        Friend Shared ReadOnly Property Tokatzinski_data2 As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Tokatzinski_data2")
            End Get
        End Property
        Friend Shared ReadOnly Property Halacha_Yomit1 As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Halacha_Yomit1")
            End Get
        End Property
        Friend Shared ReadOnly Property Mishnayot_Num As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Mishnayot_Num")
            End Get
        End Property
        Friend Shared ReadOnly Property maquve As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.maquve")
            End Get
        End Property
        Friend Shared ReadOnly Property Shas_Names As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Shas_Names")
            End Get
        End Property
        Friend Shared ReadOnly Property Rambam_3_Pereq As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Rambam_3_Pereq")
            End Get
        End Property
        Friend Shared ReadOnly Property Rambam_613 As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Rambam_613")
            End Get
        End Property
        Friend Shared ReadOnly Property Rambam_1_Pereq As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.Rambam_1_Pereq")
            End Get
        End Property
        Friend Shared ReadOnly Property TanyaPshuta As String
            Get
                Return ResourceText("res_Fixed_Texts_Dll.TanyaPshuta")
            End Get
        End Property
        Friend Shared ReadOnly Property TanyaMeuberet As String
            Get
                ' Like every getter here, each access reads and decodes the whole resource again,
                ' so a caller that uses the text repeatedly needs to keep its own copy.
                Return ResourceText("res_Fixed_Texts_Dll.TanyaMeuberet")
            End Get
        End Property
    End Class

End Namespace
