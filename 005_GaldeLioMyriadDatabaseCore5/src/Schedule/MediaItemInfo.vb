Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

    ''' <summary>
    ''' What the scheduler reads of a candidate media item: its ids, artists, attributes and
    ''' timings, its date range and the hours of each weekday it may not be scheduled in.
    ''' </summary>
    Public Class MediaItemInfo

        Public Property MediaId As Integer
        Public Property ItemTitleId As Integer
        Public Property AlbumId As Integer
        Public Property FirstReleaseYear As Short?
        Public Property ArtistIds As New List(Of Integer)
        Public Property ItemAttributes As New List(Of ItemAttribute)
        Public Property StartDateTime As Date?
        Public Property EndDateTime As Date?
        Public Property MediaStart As TimeSpan
        Public Property MediaEnd As TimeSpan
        Public Property IntroStart As TimeSpan
        Public Property IntroEnd As TimeSpan
        Public Property ExtroStart As TimeSpan
        Public Property TimeStretchOption As Integer
        Public Property Ending As MediaItem.MediaEndingEnum
        Public Property HasLoops As Boolean

        ''' <summary>The restricted hours of each weekday (1 Monday to 7 Sunday), bit n for hour n.</summary>
        Public ReadOnly Property DayHourRestrictions As New Dictionary(Of Integer, Integer)

        Public Sub AddDayHourRestriction(dayNumber As Integer, restrictedHours As Integer)
            DayHourRestrictions(dayNumber) = restrictedHours
        End Sub

        ''' <summary>True when the item may not play at this local time: outside its dates or in a restricted hour.</summary>
        Public Function IsRestricted(dateTimeUtc As Date) As Boolean
            If StartDateTime.HasValue AndAlso dateTimeUtc < StartDateTime.Value Then Return True
            If EndDateTime.HasValue AndAlso dateTimeUtc > EndDateTime.Value Then Return True
            Dim local = dateTimeUtc.ToLocalTime
            Dim restricted As Integer
            Return DayHourRestrictions.TryGetValue(Weekday(local, FirstDayOfWeek.Monday), restricted) AndAlso (restricted And (1 << local.Hour)) <> 0
        End Function

    End Class

End Namespace
