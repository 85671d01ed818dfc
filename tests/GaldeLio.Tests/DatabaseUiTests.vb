Imports GaldeLio.MyriadCore5.Splits
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Reports
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Ui.Splits
Imports GaldeLio.MyriadMediaEngineCore5

Namespace DatabaseUiTests

    ''' <summary>The rows the log launchers' reports show (010's Reports.ScheduledLog and SchedulingReports open them).</summary>
    Public Class ScheduledLogReportTests

        Private Shared ReadOnly HourUtc As New Date(2024, 5, 6, 12, 0, 0, DateTimeKind.Utc)

        Private Shared Function Item(reference As Integer, mediaId As Integer, Optional status As LogItemStatusEnum = LogItemStatusEnum.Empty,
                                     Optional itemType As MyriadItemTypes = MyriadItemTypes.Music) As LogItem
            Return New LogItem With {.Reference = reference, .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(HourUtc), .MediaId = mediaId,
                                     .ItemType = itemType, .ItemStatus = status, .EstimatedStartDateTimeUtc = HourUtc, .ItemTitle = $"Item {reference}"}
        End Function

        Private Shared Function Hour(hourUtc As Date, flags As LogItemFlagsEnum) As ILog.HourStartItem
            Return New ILog.HourStartItem With {.HourStartDateTimeUtc = hourUtc, .SequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc), .HourFlags = flags}
        End Function

        <Fact>
        Public Sub DiscrepanciesAreItemsDueButDroppedUnplayedOrPlayedWithOtherMedia()
            Dim notDue = Item(5, 105)
            notDue.EstimatedStartDateTimeUtc = HourUtc.AddDays(2)
            Dim items = {Item(1, 101), Item(2, 102, LogItemStatusEnum.Dropped), Item(3, 103), Item(4, 104), notDue}
            Dim plays = {New ScheduledLog.ScheduledLogDiscrepancyReport.PlayRecord With {.LogReference = 1, .MediaId = 101},
                         New ScheduledLog.ScheduledLogDiscrepancyReport.PlayRecord With {.LogReference = 3, .MediaId = 999, .LocationName = "Studio 2"}}

            Dim rows = ScheduledLog.ScheduledLogDiscrepancyReport.BuildRows(items, plays, HourUtc.AddDays(1), Function(i) $"Cat {i.Reference}") _
                .Cast(Of ScheduledLog.ScheduledLogDiscrepancyReport.DiscrepancyReportItem).ToList

            Assert.Equal({"Dropped", "Played media 999 instead", "Not played"}, rows.Select(Function(r) r.Status))
            Assert.Equal({2, 3, 4}, rows.Select(Function(r) DirectCast(r.Reference, LogItem).Reference))
            Assert.Equal("Studio 2", rows(1).LocationName)
            Assert.Equal("Cat 2", rows(0).Category)
        End Sub

        <Fact>
        Public Sub WarningsNameMissingHoursEmptySlotsMissingMediaAndBadItems()
            Dim items = {Item(1, 0, itemType:=MyriadItemTypes.Song), Item(2, 102), Item(3, 103, LogItemStatusEnum.UnableToFindMedia), Item(4, 104, LogItemStatusEnum.Bad)}

            Dim rows = ScheduledLog.ScheduleWarningsReport.BuildRows(HourUtc, HourUtc.AddHours(1), {Hour(HourUtc, 0)}, items)

            Assert.Equal({1, 3, 4}, rows.Take(3).Select(Function(r) DirectCast(r.Reference, LogItem).Reference))
            Assert.Contains("could not be found", rows(1).SecondColumn)
            Assert.Contains("marked bad", rows(2).SecondColumn)
            Assert.Equal(HourUtc.AddHours(1), rows(3).Reference)
            Assert.Equal("The hour is not in the log", rows(3).SecondColumn)
            Assert.Equal(4, rows.Count)
        End Sub

        <Fact>
        Public Sub HourGridShowsHowEachHourOfTheRangeCameToBe()
            Dim hours = {Hour(HourUtc, LogItemFlagsEnum.HourScheduled),
                         Hour(HourUtc.AddHours(1), LogItemFlagsEnum.HourScheduled Or LogItemFlagsEnum.HourAdvertsMerged Or LogItemFlagsEnum.HourEdited),
                         Hour(HourUtc.AddHours(2), LogItemFlagsEnum.HourScheduled Or LogItemFlagsEnum.HourAdvertsMerged),
                         Hour(HourUtc.AddHours(3), 0)}

            Dim rows = ScheduledLog.ScheduledHourInformationReport.BuildRows(HourUtc, HourUtc.AddHours(4), hours)

            Dim day = DirectCast(rows.Single, ScheduledLog.ScheduledHourInformationReport.DayReportItem)
            Dim firstHour = HourUtc.ToLocalTime.Hour
            Assert.Equal({"", "S", "E", "A", "I", "-", ""}, Enumerable.Range(firstHour - 1, 7).Select(Function(h) day.HourStatus(h).Caption))
        End Sub

        <Fact>
        Public Sub HourSummaryCountsTheLogHoursOfTheRangeAndItsItemsByType()
            Dim hours = {Hour(HourUtc, LogItemFlagsEnum.HourEdited), Hour(HourUtc.AddHours(1), LogItemFlagsEnum.HourAdvertsMerged), Hour(HourUtc.AddHours(5), 0)}
            Dim items = {Item(1, 101), Item(2, 102), Item(3, 103, itemType:=MyriadItemTypes.Spot)}

            Dim rows = ScheduledLog.ScheduledHourSummaryReport.BuildRows(HourUtc, HourUtc.AddHours(2), hours, items)

            Assert.Equal({"3", "2", "1", "1", "1", "2"}, {0, 1, 2, 3, 4, 5}.Select(Function(i) rows(i).SecondColumn))
            Assert.Equal("1", rows(7).SecondColumn)
        End Sub

    End Class

    Public Class SchedulerTestedItemsReportTests

        Private Shared Function Rejected(sequenceBase As Integer, mediaId As Integer, rule As Rules.RuleBase.RuleNumberEnum) As RejectedItem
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

            Dim rows = SchedulingReports.TopItemTestedItemsReport.BuildRows(items).Cast(Of SchedulingReports.TopItemTestedItemsReport.RuleFailReportItem).ToList

            Assert.Equal({"Artist separation", "Song separation", "Song separation"}, rows.Select(Function(r) r.RuleName))
            Assert.Equal({2, 1, 1}, rows.Select(Function(r) r.RejectedCount))
            Assert.NotEqual(rows(1).ScheduledHour, rows(2).ScheduledHour)
        End Sub

    End Class

    Public Class EditSplitGroupsViewModelTests

        <Fact>
        Public Sub GroupsOneTo400FallIntoTwentyRangesWithStoredOrDefaultTitles()
            Dim model As New EditSplitGroupsViewModel(New List(Of SplitGroupRange) From {New SplitGroupRange With {.RangeNumber = 3, .RangeTitle = "Weather"}})

            Assert.Equal(20, model.AllGroupRanges.Count)
            Assert.Equal(Enumerable.Range(1, 400), model.AllGroupSets.Select(Function(g) g.GroupId))
            Dim third = model.GetRangeForGroupId(41)
            Assert.Equal({41, 60}, {third.StartGroupId, third.EndGroupId})
            Assert.Equal("Weather", third.Groups.Last.RangeTitle)
            Assert.Equal("Groups 21 to 40", model.GetRangeForGroupId(40).RangeTitle)
            Assert.Null(model.GetRangeForGroupId(401))
        End Sub

    End Class

End Namespace
