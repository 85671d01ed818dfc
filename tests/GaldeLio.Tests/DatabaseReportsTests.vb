Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Adverts
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports Newtonsoft.Json

' Adverts, their lines and scheduling, and notifications. Checked by reading, as Mono cannot load
' what they rest on: the multitrack exports (Reaper, Hindenburg, Pro Tools), whose tracks hold a
' WPF colour; the copyright report formats, read through MyriadDatabase behind its licence check;
' and an advert's rejection, recorded against its break's placeholder LogItem, which holds a
' MediaItem with WPF colours.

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

        Private Shared Function NewAdvert(mediaId As Integer, advertiserId As Integer) As AdvertInfo
            Dim advert As New Advert With {.MediaId = mediaId, .Advertiser = New Advertiser}
            advert.Advertiser.AdvertiserInfo.ArtistId = advertiserId
            Dim info As New AdvertInfo With {.Advert = advert, .AdvertLine = New AdvertLine}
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
            ' one and hour 7 (two) two, while hour 8 has none, so it keeps the play no break can
            ' take, for PlaceAdverts to turn away there.
            info.AlreadyScheduledInfo(6) = 1
            Dim breaks As New Dictionary(Of Integer, List(Of AdvertSchedulerBreak)) From {{6, NewBreaks(1)}, {7, NewBreaks(2)}}

            AdvertScheduler.SetRequiredPlays(New List(Of AdvertInfo) From {info}, New Date(2024, 3, 4), breaks)

            Assert.Equal(1, AdvertScheduler.Wanted(info, 6))
            Assert.Equal(2, info.RequiredPlayCountInfo(6).Count)
            Assert.Equal(2, AdvertScheduler.Wanted(info, 7))
            Assert.Equal(1, AdvertScheduler.Wanted(info, 8))
            Assert.Equal(RangeEnum.A, info.RequiredPlayCountInfo(8).Range)
        End Sub

        Private Shared Function NewWanted(mediaId As Integer, plays As Integer) As AdvertInfo
            Dim info = NewAdvert(mediaId, mediaId)
            info.RequiredPlayCountInfo(9) = New PlayCountInfo With {.Count = plays}
            Return info
        End Function

        <Fact>
        Public Sub AClashingBreakPassesTheAdvertOnToTheNext()
            ' The emptier break already holds advert 20, so its second play goes to the other.
            Dim again = NewWanted(20, 2)
            again.NumberPlaysScheduled(9) = 1
            Dim breaks = NewBreaks(2)
            breaks(0).Adverts.Add(again)
            breaks(1).Adverts.AddRange({NewAdvert(30, 30), NewAdvert(31, 31)})
            AdvertScheduler.PlaceAdverts(New List(Of AdvertInfo) From {again}, 9, breaks, Nothing, 5, 0, TimeSpan.Zero, False)
            Assert.Contains(again, breaks(1).Adverts)

            ' Two adverts of one advertiser collide hard: the second skips the earlier break the first took.
            Dim first = NewWanted(10, 1)
            Dim second = NewWanted(11, 1)
            first.Collisions(11) = CollisionTypeEnum.Hard
            second.Collisions(10) = CollisionTypeEnum.Hard
            breaks = NewBreaks(2)
            breaks(1).Adverts.Add(NewAdvert(32, 32))
            AdvertScheduler.PlaceAdverts(New List(Of AdvertInfo) From {second, first}, 9, breaks, Nothing, 5, 0, TimeSpan.Zero, False)
            Assert.Equal({first}, breaks(0).Adverts)
            Assert.Contains(second, breaks(1).Adverts)
        End Sub

        <Fact>
        Public Sub ABreakWithASoftCollisionComesLastUnlessTheOtherIsFull()
            For Each limit In {0, 2}
                Dim soft = NewWanted(21, 1)
                soft.Collisions(30) = CollisionTypeEnum.Soft
                Dim breaks = NewBreaks(2)
                breaks(0).Adverts.AddRange({NewAdvert(32, 32), NewAdvert(33, 33)})
                breaks(1).Adverts.Add(NewAdvert(30, 30))
                AdvertScheduler.PlaceAdverts(New List(Of AdvertInfo) From {soft}, 9, breaks, Nothing, 5, limit, TimeSpan.Zero, False)
                Assert.Contains(soft, breaks(If(limit = 0, 0, 1)).Adverts)
            Next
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

        <Fact>
        Public Sub RecipientsTextFillsASubscriptionWhoseListWasSetToNothing()
            Dim subscription As New Subscription With {.Recipients = Nothing}
            subscription.AllRecipientsString = "fred@example.com,@radioone"
            Assert.Equal({"fred@example.com", "@radioone"}, subscription.Recipients)
        End Sub

    End Class

End Namespace
