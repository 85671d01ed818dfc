' Holds one category's deck shift settings across a two-week cycle of fourteen days, each with
' per-hour item counts. A lookup takes either a day number and hour, or a local date and time that
' is first mapped onto one of the fourteen days.
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Namespace Media
Public Class CategoryDeckShifts
    Property StationId As Integer
    Property ItemType As MediaItemTypes
    Property CategoryNumber As Integer
    Property ShiftType As ShiftTypeEnum

    Property DayShifts As List(Of DeckShiftPerDaySettings)

    Public Sub New()
        ' DayShifts is always Nothing here, so every new instance gets fourteen entries numbered 1
        ' to 14.
        If DayShifts Is Nothing OrElse DayShifts.Count < 14 Then

            Dim shifts As New List(Of DeckShiftPerDaySettings)
            For i = 1 To 14
                Dim day As New DeckShiftPerDaySettings With {
                    .DayOfWeek = i}
                shifts.Add(day)
            Next
            DayShifts = shifts
        End If
    End Sub

    Public Function GetHourShift(dayNumber As Integer, hourNumber As Integer) As Integer
        ' Day numbers are 1-based and hours 0-based, and anything out of range returns 0.
        If Not dayNumber.IsInRange(1, DayShifts.Count) Then Return 0
        Dim days = DayShifts(dayNumber - 1)
        If Not hourNumber.IsInRange(0, days.ItemCount.Count - 1) Then Return 0
        Return days.ItemCount(hourNumber)
    End Function

    ''' <summary>
    ''' Gets hour shift by DateTime taking into account the fortnight and the day-of-week
    ''' </summary>
    ''' <param name="dateTimeLocal"></param>
    Public Function GetHourShift(dateTimeLocal As DateTime) As Integer
        ' Whole weeks counted from the OLE date origin, taken modulo 2, pick the first or second
        ' week of the cycle. For example, an OADate of 10 gives (15\7 − 1) Mod 2 = 1.
        Dim fortnightSlice As Long = ((dateTimeLocal.Date.ToOADate + 5) \ 7 - 1) Mod 2
        Dim localDayOfWeek = dateTimeLocal.Date.DayOfWeek
        ' Sunday is 0 in DayOfWeek and becomes 7, so Monday to Sunday map to 1–7 and the second
        ' week adds 7, giving 8–14.
        If localDayOfWeek = DayOfWeek.Sunday Then localDayOfWeek = DayOfWeek.Saturday + 1
        Return GetHourShift(localDayOfWeek + 7 * fortnightSlice, dateTimeLocal.Hour)
    End Function

    <OnDeserializing> Friend Sub OnDeserializingMethod(context As StreamingContext)
        ' Removes any entries the constructor created so that deserialized days are not appended
        ' after them.
        DayShifts?.Clear()
    End Sub


    <OnDeserialized> Friend Sub OnDeserializedMethod(context As StreamingContext)
    End Sub
End Class
End Namespace
