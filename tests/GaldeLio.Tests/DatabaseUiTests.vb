Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Reports
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Ui.Splits

Namespace DatabaseUiTests

    ''' <summary>
    ''' The rows the log launchers' reports show (010's Reports.ScheduledLog and SchedulingReports
    ''' open them). The reports built from LogItems are checked by reading: LogItem holds a
    ''' MediaItem, whose WPF colours Mono lacks.
    ''' </summary>
    Public Class ScheduledLogReportTests

        ''' <summary>
        ''' The hours are defined in UTC, but the report shows local hours, so the assertions
        ''' convert with ToLocalTime.
        ''' </summary>
        Private Shared ReadOnly HourUtc As New Date(2024, 5, 6, 12, 0, 0, DateTimeKind.Utc)

        Private Shared Function Hour(hourUtc As Date, flags As LogItemFlagsEnum) As ILog.HourStartItem
            ' The sequence base is derived from the UTC hour start in the same way that
            ' LogItemSequence keys log hours.
            Return New ILog.HourStartItem With {.HourStartDateTimeUtc = hourUtc, .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc), .HourFlags = flags}
        End Function

        <Fact>
        Public Sub HourGridShowsHowEachHourOfTheRangeCameToBe()
            Dim hours = {Hour(HourUtc, LogItemFlagsEnum.HourScheduled),
                         Hour(HourUtc.AddHours(1), LogItemFlagsEnum.HourScheduled Or LogItemFlagsEnum.HourAdvertsMerged Or LogItemFlagsEnum.HourEdited),
                         Hour(HourUtc.AddHours(2), LogItemFlagsEnum.HourScheduled Or LogItemFlagsEnum.HourAdvertsMerged),
                         Hour(HourUtc.AddHours(3), 0)}

            ' The range runs from HourUtc to four hours later. Only four hour items are given, so
            ' the fifth hour of the range has no item.
            Dim rows = ScheduledLog.ScheduledHourInformationReport.BuildRows(HourUtc, HourUtc.AddHours(4), hours)

            ' Single requires the whole range to produce exactly one day row.
            Dim day = DirectCast(rows.Single, ScheduledLog.ScheduledHourInformationReport.DayReportItem)
            Dim firstHour = HourUtc.ToLocalTime.Hour
            Assert.Equal({"", "S", "E", "A", "I", "-", ""}, Enumerable.Range(firstHour - 1, 7).Select(Function(h) day.HourStatus(h).Caption))
            ' A present and a missing hour both open at their start.
            Assert.Equal(Of Object)(HourUtc, day.HourStatus(firstHour).Reference)
            ' The missing hour's Reference is still its UTC start, four hours after HourUtc.
            Assert.Equal(Of Object)(HourUtc.AddHours(4), day.HourStatus(firstHour + 4).Reference)
        End Sub

    End Class

    Public Class SchedulerTestedItemsReportTests

        Private Shared Function Rejected(sequenceBase As Integer, mediaId As Integer, rule As Rules.RuleBase.RuleNumberEnum) As RejectedItem
            ' Only the hour, the media item and the failed rule are set, which is all the report
            ' groups on.
            Return New RejectedItem With {.LogSequenceBase = sequenceBase, .MediaId = mediaId, .RuleNumber = rule}
        End Function

        <Fact>
        Public Sub RuleFailsAreListedPerHourMostFailsFirst()
            Dim hour1 = LogItemSequence.GetSequenceBaseFromUtcDateTime(New Date(2024, 5, 6, 12, 0, 0, DateTimeKind.Utc))
            Dim hour2 = LogItemSequence.GetSequenceBaseFromUtcDateTime(New Date(2024, 5, 6, 13, 0, 0, DateTimeKind.Utc))
            Dim items = {Rejected(hour2, 1, Rules.RuleBase.RuleNumberEnum.SongSeparation),
                         Rejected(hour1, 2, Rules.RuleBase.RuleNumberEnum.SongSeparation),
                         Rejected(hour1, 3, Rules.RuleBase.RuleNumberEnum.SongArtistSeparation),
                         Rejected(hour1, 4, Rules.RuleBase.RuleNumberEnum.SongArtistSeparation)}

            ' BuildRows gives one row for each hour and rule, together with the number of
            ' rejections.
            Dim rows = SchedulingReports.TopItemTestedItemsReport.BuildRows(items).Cast(Of SchedulingReports.TopItemTestedItemsReport.RuleFailReportItem).ToList

            ' The first hour's artist separation, with two fails, comes first. The two song
            ' separation rows, one in each hour, follow with one fail each.
            Assert.Equal({"Artist separation", "Song separation", "Song separation"}, rows.Select(Function(r) r.RuleName))
            Assert.Equal({2, 1, 1}, rows.Select(Function(r) r.RejectedCount))
            ' The two song separation rows belong to different hours, so the same rule is not
            ' merged across hours.
            Assert.NotEqual(rows(1).ScheduledHour, rows(2).ScheduledHour)
        End Sub

    End Class

    Public Class EditSplitGroupsViewModelTests

        <Fact>
        Public Sub GroupsOneTo400FallIntoTwentyRangesWithStoredOrDefaultTitles()
            ' Only range 3 has a stored title; every other range falls back to a default.
            Dim model As New EditSplitGroupsViewModel(New List(Of SplitGroupRange) From {New SplitGroupRange With {.RangeNumber = 3, .RangeTitle = "Weather"}})

            Assert.Equal(20, model.AllGroupRanges.Count)
            ' The 400 groups are split into 20 ranges of 20 groups each.
            Assert.Equal(Enumerable.Range(1, 400), model.AllGroupSets.Select(Function(g) g.GroupId))
            Dim third = model.GetRangeForGroupId(41)
            ' Group 41 falls in range 3, which covers (3 − 1) × 20 + 1 = 41 to 3 × 20 = 60.
            Assert.Equal({41, 60}, {third.StartGroupId, third.EndGroupId})
            ' Every group in a range carries the range's title, as the last group here shows.
            Assert.Equal("Weather", third.Groups.Last.RangeTitle)
            ' Range 2 has no stored title, so it gets the default built from its bounds, 21 to 40.
            Assert.Equal("Groups 21 to 40", model.GetRangeForGroupId(40).RangeTitle)
            ' A group past 400 belongs to no range, so the lookup returns Nothing.
            Assert.Null(model.GetRangeForGroupId(401))
        End Sub

    End Class

End Namespace
