''' <summary>
''' Holds the table dtRef plus helpers for it. Average linearly interpolates a value between two
''' dated values by day count, using DateToJD. Create_New_Ref_Table clears dtRef and refills it with
''' one "dd/MM" row per day of a non-leap year, each holding the same fixed value.
''' </summary>
Public Module modRef
    Public Const DtRefTableFileName = "GeneralData\DtRefTable.txt"
    Public dtRef As New DataTable
    Public PointsValues(5) As Single

    'If in Sandwich Calculation
    Public Function Average(date0 As Date, dateN As Date, Value0 As Single, ValueN As Single, Seldate As Date) As Single
        Dim daysOn0N As Integer
        Dim julian0 As Integer = DateToJD(date0, 0)
        Dim julianN As Integer = DateToJD(dateN, 0)
        Dim julianSel As Integer = DateToJD(Seldate, 0)

        daysOn0N = julianN - julian0 + 1
        Dim daysFrom0 As Integer = julianSel - julian0
        Dim daysLeft As Integer = daysOn0N - 1 - daysFrom0

        ' Weights by days remaining and days elapsed. Example: values 1 and 3 ten days apart,
        ' selected day 5: (1·5+3·5)/10 = 2. Dates outside the range extrapolate; equal dates
        ' divide 0 by 0 and give NaN.
        Return (Value0 * daysLeft + ValueN * (daysOn0N - 1 - daysLeft)) / (daysOn0N - 1)
    End Function

    Sub Create_New_Ref_Table()
        Dim DT As DataTable = dtRef
        DT.Rows.Clear()
        DT.Columns.Clear()

        DT.Columns.Add("תאריך")
        DT.Columns.Add("רפרקציה")

        Dim StartDate As New Date(2001, 1, 1)
        Dim NewDate As Date
        Dim NewRow As DataRow
        ' The start year is not a leap year, so the 365 rows run from 01/01 to 31/12 without
        ' 29/02.
        For DayOf As Int16 = 0 To 364
            NewDate = StartDate.AddDays(DayOf)
            NewRow = dtRef.NewRow
            NewRow.Item(0) = Format(NewDate, "dd/MM")
            ' The columns are untyped, so the value is stored as text.
            NewRow.Item(1) = "0.833"
            DT.Rows.Add(NewRow)
        Next
        DT = Nothing
    End Sub
End Module
