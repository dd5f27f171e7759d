<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests begin behind the licence check: the constructor runs first and resets the flag, then
''' the flag is set for the test run only.
''' </summary>
Module TestSetup
    Friend Function OpenGate() As Gate
        Dim G As New Gate("")
        Unlock()
        Return G
    End Function

    Friend Sub Unlock()
        GetType(Gate).Assembly.GetType("Zmanim_Info_2016.modFriendVariables").GetField("Password_Is_True").SetValue(Nothing, True)
    End Sub

    ''' <summary>The place of a given ID in the library's own location table.</summary>
    Friend Function Place(ID As Short) As PlaceProperties
        Return ModCalculateZmanim.LocationByID(ID)
    End Function
End Module
