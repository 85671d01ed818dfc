Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports Newtonsoft.Json

Namespace DatabaseReportsTests

    Public Class AdvertLineTests

        <Fact>
        Public Sub LineSettingsSurviveTheStoredJsonAndTheTransportXml()
            Dim line As New AdvertLine With {.StationId = 3, .TailMediaId = 77, .UseTailMediaItem = True, .AllowContactCollisions = True,
                                             .StartDateUtc = New Date(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc), .EndDateUtc = New Date(2024, 1, 31, 23, 59, 59, DateTimeKind.Utc)}
            With line.Settings.WeekAssignment.GetDay(DayOfWeek.Monday)
                .BRangeRequiredPlays = 4
                .Item(7).RequiredPlays = "2"
                .Item(8).RequiredPlays = "b"
            End With

            ' As Adverts.Storage writes and reads the Settings column.
            Dim stored = JsonConvert.SerializeObject(line.Settings)
            Dim read = JsonConvert.DeserializeObject(Of AdvertLineSettings)(stored, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})
            read.WeekAssignment.CheckDaysAllExist()
            Dim monday = read.WeekAssignment.GetDay(DayOfWeek.Monday)
            Assert.Equal(7, read.WeekAssignment.Days.Count)
            Assert.Equal(4, monday.BRangeRequiredPlays)
            Assert.Equal(2, monday(7).GetPlayCountInfo.Count)
            Assert.Equal(RangeEnum.B, monday(8).GetPlayCountInfo.Range)

            Dim imported As New AdvertLine
            Assert.True(imported.SetXml(line.GetXml))
            Assert.Equal(line.StartDateUtc, imported.StartDateUtc)
            Assert.Equal(line.EndDateUtc, imported.EndDateUtc)
            Assert.Equal(77, imported.TailMediaId)
            Assert.True(imported.UseTailMediaItem AndAlso imported.AllowContactCollisions AndAlso Not imported.AllowAdvertCollisions)
            Assert.Equal("b", imported.Settings.WeekAssignment.GetDay(DayOfWeek.Monday)(8).RequiredPlays)
        End Sub

        <Fact>
        Public Sub OnlyHoursWithPlaysOrARangeWithATotalCountAsSettings()
            Dim week As New AdvertLineWeekAssignment
            Assert.False(week.HasSettings)
            ' A range letter asks for nothing while its day total is zero; text that is no number
            ' gives no plays.
            week.GetDay(DayOfWeek.Friday)(10).RequiredPlays = "C"
            week.GetDay(DayOfWeek.Friday)(11).RequiredPlays = "x"
            Assert.False(week.HasSettings)
            week.GetDay(DayOfWeek.Friday).CRangeRequiredPlays = 1
            Assert.True(week.HasSettings)
        End Sub

    End Class

    Public Class AdvertSchedulingTests

        Private Shared Function NewAdvert(mediaId As Integer, advertiserId As Integer, Optional allowContactCollisions As Boolean = False) As AdvertInfo
            Dim advert As New Advert With {.MediaId = mediaId, .Advertiser = New Advertiser}
            advert.Advertiser.AdvertiserInfo.ArtistId = advertiserId
            Dim info As New AdvertInfo With {.Advert = advert, .AdvertLine = New AdvertLine With {.AllowContactCollisions = allowContactCollisions}}
            info.ClearPlayCounts()
            Return info
        End Function

        Private Shared Function NewBreaks(count As Integer) As List(Of AdvertSchedulerBreak)
            Return Enumerable.Range(0, count).Select(Function(i) New AdvertSchedulerBreak(Nothing, New Date(2024, 3, 4, 9, i * 20, 0, DateTimeKind.Utc))).ToList
        End Function

        <Fact>
        Public Sub ARangeTotalIsSpreadOverItsHoursAsFarAsTheirBreaksGo()
            Dim info = NewAdvert(10, 1)
            Dim monday = info.AdvertLine.Settings.WeekAssignment.GetDay(DayOfWeek.Monday)
            monday.ARangeRequiredPlays = 5
            For Each hour As Integer In {6, 7, 8}
                monday(hour).RequiredPlays = "A"
                info.RequiredPlayCountInfo(hour) = monday(hour).GetPlayCountInfo
            Next
            ' One play is already in the log at 6; of the four left, hour 6 (one free break) takes
            ' one and hour 7 (two) two, while hour 8 has none, so one play cannot be had.
            info.AlreadyScheduledInfo(6) = 1
            Dim breaks As New Dictionary(Of Integer, List(Of AdvertSchedulerBreak)) From {{6, NewBreaks(1)}, {7, NewBreaks(2)}}

            AdvertScheduler.SetRequiredPlays(New List(Of AdvertInfo) From {info}, New Date(2024, 3, 4), breaks)

            Assert.Equal(1, AdvertScheduler.Wanted(info, 6))
            Assert.Equal(2, info.RequiredPlayCountInfo(6).Count)
            Assert.Equal(2, AdvertScheduler.Wanted(info, 7))
            Assert.Equal(0, AdvertScheduler.Wanted(info, 8))
            Assert.Equal(RangeEnum.A, info.RequiredPlayCountInfo(8).Range)
        End Sub

        <Fact>
        Public Sub AdvertsOfOneAdvertiserAreKeptApartUnlessBothLinesAllowIt()
            Dim first = NewAdvert(10, 1)
            Dim second = NewAdvert(11, 1, allowContactCollisions:=True)
            Dim other = NewAdvert(12, 2)
            Dim infos As New List(Of AdvertInfo) From {first, second, other}
            For Each info In infos
                info.RequiredPlayCountInfo(9) = New PlayCountInfo With {.Count = 1}
            Next
            first.Collisions(11) = CollisionTypeEnum.Hard
            second.Collisions(10) = CollisionTypeEnum.Hard
            Dim breaks = NewBreaks(2)
            Dim carriers As New Dictionary(Of Integer, AdvertSchedulerBreak)

            AdvertScheduler.PlaceAdverts(infos, 9, breaks, carriers, 5, 0, TimeSpan.Zero, False)
            Assert.DoesNotContain(breaks, Function(b) b.Adverts.Contains(first) AndAlso b.Adverts.Contains(second))
            Assert.Equal(3, breaks.Sum(Function(b) b.Adverts.Count))

            ' With a single break the second advert of the advertiser is turned away, and the
            ' rejection names the advert it clashed with.
            For Each info In infos
                info.ClearPlayCounts()
                info.RequiredPlayCountInfo(9) = New PlayCountInfo With {.Count = 1}
            Next
            Dim oneBreak = NewBreaks(1)
            AdvertScheduler.PlaceAdverts(infos, 9, oneBreak, carriers, 5, 0, TimeSpan.Zero, False)
            Assert.Equal(2, oneBreak(0).Adverts.Count)
            Dim rejected = Assert.Single(oneBreak(0).RejectedItems)
            Assert.Equal(AdvertRuleNumbers.AdvertContactCollision, rejected.RuleNumber)
            Assert.Equal(5, rejected.StationId)
            Assert.True(rejected.MediaId = 10 OrElse rejected.MediaId = 11)
            Assert.Equal(21 - rejected.MediaId, rejected.RelatedItemId1.Value)
        End Sub

        <Fact>
        Public Sub TheBreakLimitsAndAMissingBreakTurnAdvertsAway()
            Dim infos = Enumerable.Range(20, 3).Select(Function(id) NewAdvert(id, id)).ToList
            For Each info In infos
                info.RequiredPlayCountInfo(9) = New PlayCountInfo With {.Count = 1}
            Next
            infos(0).RequiredPlayCountInfo(9) = New PlayCountInfo With {.Count = 2}
            Dim breaks = NewBreaks(1)
            Dim carriers As New Dictionary(Of Integer, AdvertSchedulerBreak)

            AdvertScheduler.PlaceAdverts(infos, 9, breaks, carriers, 5, 2, TimeSpan.Zero, False)
            Assert.Equal(2, breaks(0).Adverts.Count)
            ' The same advert twice, and a third item, are both refused.
            Assert.Contains(breaks(0).RejectedItems, Function(r) r.RuleNumber = AdvertRuleNumbers.AdvertCollision AndAlso r.MediaId = 20)
            Assert.Contains(breaks(0).RejectedItems, Function(r) r.RuleNumber = AdvertRuleNumbers.AdvertMaxItemsInBreak AndAlso r.MediaId = 22)

            carriers(10) = New AdvertSchedulerBreak(Nothing, New Date(2024, 3, 4, 10, 0, 0, DateTimeKind.Utc))
            infos(1).RequiredPlayCountInfo(10) = New PlayCountInfo With {.Count = 1}
            AdvertScheduler.PlaceAdverts(infos, 10, Nothing, carriers, 5, 2, TimeSpan.Zero, False)
            Assert.Equal(AdvertRuleNumbers.AdvertNoBreakInHour, Assert.Single(carriers(10).RejectedItems).RuleNumber)
            Assert.True(infos(1).RejectedForHour(10))
        End Sub

    End Class

    Public Class NotificationTests

        <Fact>
        Public Sub ScheduleNotificationsNameTheStationUserAndHours()
            Dim params = Manager.GetNotificationParams(NotificationTypeEnum.ScheduleUserScheduled, "Radio One", "Fred", "01/03 10:00", "01/03 12:59")
            Assert.Equal("Radio One: Myriad Schedule: User scheduled hours by Fred (01/03 10:00 to 01/03 12:59)", params.LongText)
            Assert.Equal("Myriad - Myriad Schedule: User scheduled hours", params.Title)

            ' A type without its own text lists what it was given.
            Dim custom = Manager.GetNotificationParams(NotificationTypeEnum.CustomCommandNotification2, "Radio One", "{x}")
            Assert.Equal("Custom 2: Radio One, {x}", custom.LongText)
        End Sub

    End Class

End Namespace
