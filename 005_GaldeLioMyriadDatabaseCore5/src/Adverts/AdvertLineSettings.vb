Imports System.Collections.ObjectModel

Namespace Adverts
''' <summary>
''' The part of an advert line kept as JSON in [AdvertLines].[Settings].
''' </summary>
Public Class AdvertLineSettings
    Public Property WeekAssignment As New AdvertLineWeekAssignment
End Class

''' <summary>
''' The plays an advert line asks for on each day of the week. Hour presets store this class as
''' JSON too.
''' </summary>
Public Class AdvertLineWeekAssignment

    ''' <summary>
    ''' Sunday to Saturday once CheckDaysAllExist has run; the advert line grid shows this
    ''' collection as it is.
    ''' </summary>
    Public Property Days As New ReadOnlyCollection(Of AdvertLineDayAssignment)(New List(Of AdvertLineDayAssignment))

    Public Sub New()
        CheckDaysAllExist()
    End Sub

    ''' <summary>
    ''' Adds any day (and any hour of a day) that is missing, keeping the day objects already
    ''' there, and orders the days Sunday first.
    ''' </summary>
    Public Sub CheckDaysAllExist()
        Dim allDays As New List(Of AdvertLineDayAssignment)
        For Each weekDay As DayOfWeek In [Enum].GetValues(GetType(DayOfWeek))
            Dim day = Days?.FirstOrDefault(Function(d) d IsNot Nothing AndAlso d.DayOfWeek = weekDay)
            If day Is Nothing Then day = New AdvertLineDayAssignment With {.DayOfWeek = weekDay}
            day.CheckHoursAllExist()
            allDays.Add(day)
        Next
        Days = New ReadOnlyCollection(Of AdvertLineDayAssignment)(allDays)
    End Sub

    Public Function GetDay(weekDay As DayOfWeek) As AdvertLineDayAssignment
        Return Days.FirstOrDefault(Function(d) d.DayOfWeek = weekDay)
    End Function

    ''' <summary>
    ''' True when any day asks for at least one play, either in an hour of its own or through a
    ''' range with a daily total.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property HasSettings As Boolean
        Get
            Return Days.Any(Function(d) d.HasRequiredPlays)
        End Get
    End Property

End Class

''' <summary>
''' One day of an advert line: each hour holds either a number of plays for that hour, or the
''' letter of a range (A to D); a range's plays for the day are spread over the hours that carry
''' its letter.
''' </summary>
<DebuggerDisplay("{DayOfWeek} A:{ARangeRequiredPlays} B:{BRangeRequiredPlays} C:{CRangeRequiredPlays} D:{DRangeRequiredPlays}")>
Public Class AdvertLineDayAssignment
    Public Property DayOfWeek As DayOfWeek
    Public Property ARangeRequiredPlays As Integer
    Public Property BRangeRequiredPlays As Integer
    Public Property CRangeRequiredPlays As Integer
    Public Property DRangeRequiredPlays As Integer
    Public Property Hours As New List(Of AdvertLineHourAssignment)

    ''' <summary>
    ''' The hour of the day, 0 to 23 (the grid's columns).
    ''' </summary>
    Default Public ReadOnly Property Item(hour As Integer) As AdvertLineHourAssignment
        Get
            Return Hours(hour)
        End Get
    End Property

    Friend Sub CheckHoursAllExist()
        If Hours Is Nothing Then Hours = New List(Of AdvertLineHourAssignment)
        Do While Hours.Count < 24
            Hours.Add(New AdvertLineHourAssignment)
        Loop
    End Sub

    ''' <summary>
    ''' The day's total for a range; None gives 0.
    ''' </summary>
    Public Function GetRangeRequiredPlays(range As RangeEnum) As Integer
        Select Case range
            Case RangeEnum.A
                Return ARangeRequiredPlays
            Case RangeEnum.B
                Return BRangeRequiredPlays
            Case RangeEnum.C
                Return CRangeRequiredPlays
            Case RangeEnum.D
                Return DRangeRequiredPlays
            Case Else
                Return 0
        End Select
    End Function

    Friend Function HasRequiredPlays() As Boolean
        Return Hours.Any(Function(h)
                             Dim info = h.GetPlayCountInfo
                             Return info.Count > 0 OrElse GetRangeRequiredPlays(info.Range) > 0
                         End Function)
    End Function
End Class

<DebuggerDisplay("{RequiredPlays}")>
Public Class AdvertLineHourAssignment
    ''' <summary>
    ''' As typed in the grid: a number of plays, a range letter A to D, or blank for none.
    ''' </summary>
    Public Property RequiredPlays As String = ""

    ''' <summary>
    ''' A range letter (either case) gives that range with no count of its own; anything else is
    ''' read as a number, so blank or other text gives no plays.
    ''' </summary>
    Public Function GetPlayCountInfo() As PlayCountInfo
        Dim text = If(RequiredPlays, "").Trim.ToUpperInvariant
        Select Case text
            Case "A", "B", "C", "D"
                Return New PlayCountInfo With {.Range = CType(AscW(text) - AscW("A"c) + 1, RangeEnum)}
            Case Else
                Return New PlayCountInfo With {.Count = CInt(Math.Max(Int(Val(text)), 0))}
        End Select
    End Function
End Class
End Namespace
