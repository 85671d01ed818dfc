Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.Scheduling
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

' The scheduling part of 005: traffic log lines read for import, the rules model and the settings
' kept as JSON. A ScheduledLogFile object holds the MediaItems it read, and MediaItem (006) has WPF
' colour fields that Mono cannot load, so the file loaders themselves (type detection, MML, music
' log, DPL, CSV, plain ids, XML <log>, RCS and whole advert logs) are checked by reading.

Public Class ScheduledLogFileTests

    ''' <summary>
    ''' Each call passes one traffic log line in a different layout: fixed-width columns,
    ''' pipe-separated, tab-separated and space-separated. It passes Nothing and False as the other
    ''' arguments, then checks the fields the reader pulls out of the line.
    ''' </summary>
    <Fact>
    Public Async Function ReadsEveryTrafficLineLayout() As Task
        ' The padding fixes the columns: the time fills 0–8, the title 9–38, the subtitle 39–68, a
        ' space 69, the eight-character id field "  AB5001" 70–77 and the length 78–80. Only the
        ' digits 5001 are expected as MediaId, and " 30" as 30 seconds.
        Dim fixedWidth = "14:00:00 " & "Spot title".PadRight(30) & "Sub title".PadRight(30) & " " & "  AB5001" & " 30"
        Dim advert = Await ScheduledLogFile.Adverts.GetLogFileItemAsync(fixedWidth, Nothing, False)
        Assert.Equal(New TimeSpan(14, 0, 0), advert.ReferenceTime)
        Assert.Equal(5001, advert.MediaId)
        Assert.Equal("Spot title", advert.AdvertTitle)
        Assert.Equal(TimeSpan.FromSeconds(30), advert.ReferenceLength)

        ' After the leading pipe the fields run 1, 14:10:00, 5002, 00:45, x, Piped spot. The
        ' length field "00:45" is expected as 45 seconds, and the test expects this layout to mark
        ' its reference time as cumulative.
        advert = Await ScheduledLogFile.Adverts.GetLogFileItemAsync("|1|14:10:00|5002|00:45|x|Piped spot|", Nothing, False)
        Assert.Equal(New TimeSpan(14, 10, 0), advert.ReferenceTime)
        Assert.Equal(TimeSpan.FromSeconds(45), advert.ReferenceLength)
        Assert.True(advert.IsReferenceTimeCumulative)

        ' The tab fields are time, media id, a column the test does not check, scheduler reference
        ' and length in plain seconds, so "20" becomes 20 seconds.
        advert = Await ScheduledLogFile.Adverts.GetLogFileItemAsync("14:20:00" & vbTab & "5003" & vbTab & "x" & vbTab & "SCHED1" & vbTab & "20", Nothing, False)
        Assert.Equal(5003, advert.MediaId)
        Assert.Equal("SCHED1", advert.SchedulerReference)
        Assert.Equal(TimeSpan.FromSeconds(20), advert.ReferenceLength)

        ' With single spaces, the first two words give the time and the id, and the rest of the
        ' line, inner spaces included, is expected as the title.
        advert = Await ScheduledLogFile.Adverts.GetLogFileItemAsync("14:30:00 5004 Converted spot", Nothing, False)
        Assert.Equal(New TimeSpan(14, 30, 0), advert.ReferenceTime)
        Assert.Equal(5004, advert.MediaId)
        Assert.Equal("Converted spot", advert.AdvertTitle)
    End Function

End Class

Public Class SchedulingRulesTests

    <Fact>
    Public Sub DefaultSongRulesFollowTheScheduleFeatures()
        Dim basic As New RuleSet(MyriadItemTypes.Song, RuleSet.SetTypeEnum.StationRules, 0, 1)
        ' With False as its second argument, SetToDefaults gives a song set that includes artist
        ' separation but not SongTypeMinMaxSep.
        basic.SetToDefaults(MyriadItemTypes.Song, False)
        Assert.Contains(basic.Rules, Function(r) r.RuleNumber = RuleBase.RuleNumberEnum.SongArtistSeparation)
        Assert.DoesNotContain(basic.Rules, Function(r) r.RuleNumber = RuleBase.RuleNumberEnum.SongTypeMinMaxSep)

        ' EnsureHasAllRules(True) adds the rules the defaults left out. The next assertion expects
        ' the resulting list to be sorted by RuleNumber, not kept in the order the rules were
        ' added.
        basic.EnsureHasAllRules(True)
        Assert.Contains(basic.Rules, Function(r) r.RuleNumber = RuleBase.RuleNumberEnum.SongTypeMinMaxSep)
        Assert.Equal(basic.Rules.OrderBy(Function(r) r.RuleNumber).ToList, basic.Rules.ToList)
        ' The default artist separation is one hour.
        Assert.Equal(TimeSpan.FromHours(1), DirectCast(basic.GetRule(RuleBase.RuleNumberEnum.SongArtistSeparation), SeparationRule).Settings.Separation)
    End Sub

    <Fact>
    Public Sub CopiedRuleSetsAreIndependent()
        ' OverrideDefaultRules is set by the initialiser after construction, and the copy is
        ' expected to carry it.
        Dim original As New RuleSet(MyriadItemTypes.Link, RuleSet.SetTypeEnum.ClockCategory, 4, 2) With {.OverrideDefaultRules = True}
        original.SetToDefaults(MyriadItemTypes.Link)
        ' GetCopy must copy each rule together with its settings: raising the copy's link
        ' separation to 45 minutes leaves the original at its default of zero.
        Dim copy = original.GetCopy()
        DirectCast(copy.GetRule(RuleBase.RuleNumberEnum.LinkSeparation), SeparationRule).Settings.Separation = TimeSpan.FromMinutes(45)
        Assert.Equal(TimeSpan.Zero, DirectCast(original.GetRule(RuleBase.RuleNumberEnum.LinkSeparation), SeparationRule).Settings.Separation)
        Assert.True(copy.OverrideDefaultRules)
        Assert.Equal(original.Rules.Count, copy.Rules.Count)
    End Sub

    <Fact>
    Public Sub RuleNumbersCarryTheirAttributeType()
        ' Rule numbers carry the attribute type in their hundreds and thousands digits. For a
        ' value such as 12345, Mod 10000 leaves 2345, and integer division by 100 gives 23. The
        ' loop checks that each of the three rules gives one of Gender, Era or Tag.
        For Each ruleNumber In {RuleBase.RuleNumberEnum.SongGenderMinMaxSep, RuleBase.RuleNumberEnum.LinkEraFollow, RuleBase.RuleNumberEnum.SongTagMax}
            Dim attributeType = CType((ruleNumber Mod 10000) \ 100, AttributeTypeInfo.AttributesTypeEnum)
            Assert.Contains(attributeType, {AttributeTypeInfo.AttributesTypeEnum.Gender, AttributeTypeInfo.AttributesTypeEnum.Era, AttributeTypeInfo.AttributesTypeEnum.Tag})
        Next
        ' GetNewRule builds the rule class that suits the number it is given, here a MinMaxRule
        ' for a tag maximum.
        Assert.IsType(Of MinMaxRule)(AvailableRules.GetNewRule(New AvailableRuleItem(RuleBase.RuleNumberEnum.SongTagMax)))
    End Sub

    <Fact>
    Public Sub StationRulesKeepCriteriaAndRuleSetsPerItemType()
        ' Criteria and rule sets are both keyed by the category number, 3 here, which the criteria
        ' also hold in AttributeNumber.
        Dim rules As New StationRules With {.RulesName = "Main"}
        rules.Settings.SongCategoryCriteria.Add(3, New PerAttributeCriteria With {.AttributeNumber = 3, .Weighting = 40, .MaxInRow = 2, .PreventFollowBy = New List(Of Integer) From {5}})
        rules.SongCategoriesRuleSet.Add(3, New RuleSet(MyriadItemTypes.Song, RuleSet.SetTypeEnum.Standard, 1, 3))

        ' The plural and item variants of songs share the song criteria and rule sets.
        Assert.Same(rules.Settings.SongCategoryCriteria, rules.Settings.GetAttributeTypeCriteria(MyriadItemTypes.Songs, AttributeTypeInfo.AttributesTypeEnum.Category))
        ' SongItem finds the song rule set stored under 3. Link looks in its own collection, which
        ' holds nothing under 3, and gets Nothing rather than an exception.
        Assert.NotNull(rules.GetRuleSet(MyriadItemTypes.SongItem, 3))
        Assert.Null(rules.GetRuleSet(MyriadItemTypes.Link, 3))

        Dim reloaded As New StationRules
        ' Only Settings passes through the JSON, and the weighting, run limit and follow-by list
        ' must come back unchanged.
        reloaded.SetSettingsJson(rules.GetSettingsJson())
        Dim criteria = reloaded.Settings.SongCategoryCriteria(3)
        Assert.Equal(40, criteria.Weighting)
        Assert.Equal(2, criteria.MaxInRow)
        Assert.Equal({5}, criteria.PreventFollowBy.ToArray)
        ' Text that is not JSON is expected to leave the criteria empty, rather than throw or keep
        ' the earlier values.
        reloaded.SetSettingsJson("not json")
        Assert.Empty(reloaded.Settings.SongCategoryCriteria)
    End Sub

    <Fact>
    Public Sub AdjacentRunsCountRepeatsAndRestartOnChange()
        Dim info As New AdjacentItemsInfo
        ' Tag 9 is given an entry in TagsInARow before SetTagsInARow reports it.
        info.TagsInARow.Add(9, New AdjacentItemAttributeInfo With {.AttributeNumber = 9})
        ' Two calls with category 3 make a run of 2. Changing to 4 restarts the run at 1, and
        ' passing Nothing for tags resets tag 9's run to 0.
        info.SetAttributeNumber(AttributeTypeInfo.AttributesTypeEnum.Category, 3)
        info.SetAttributeNumber(AttributeTypeInfo.AttributesTypeEnum.Category, 3)
        info.SetTagsInARow(New List(Of Integer) From {9})
        Assert.Equal(2, info.AttributeInARow(AttributeTypeInfo.AttributesTypeEnum.Category).Count)
        info.SetAttributeNumber(AttributeTypeInfo.AttributesTypeEnum.Category, 4)
        info.SetTagsInARow(Nothing)
        Assert.Equal(1, info.AttributeInARow(AttributeTypeInfo.AttributesTypeEnum.Category).Count)
        Assert.Equal(0, info.TagsInARow(9).Count)
    End Sub

    <Fact>
    Public Sub DeckItemsAverageTheirTestsWhenChosen()
        Dim deckItem As New GaldeLio.MyriadDatabaseCore5.Media.MediaDeckItem With {.AvgTimesTestedBeforeSchedule = 4, .NumTimesInAverage = 1}
        deckItem.IncrementCurrentTimesTested()
        deckItem.IncrementCurrentTimesTested()
        ' The average 4 over 1 time, plus the 2 current tests, gives (4 × 1 + 2) / 2 = 3 over 2
        ' times. The current count then goes back to 0 for the next wait.
        deckItem.IncrementAverageTimesTested()
        Assert.Equal(3, deckItem.AvgTimesTestedBeforeSchedule)
        Assert.Equal(2, deckItem.NumTimesInAverage)
        Assert.Equal(0, deckItem.CurTimesTested)
    End Sub

    <Fact>
    Public Sub DeckShiftsOutsideTheStoredHoursAreZero()
        Dim shifts As New GaldeLio.MyriadDatabaseCore5.Media.CategoryDeckShifts
        ' DayShifts is indexed from 0 but GetHourShift takes its day from 1, so day 1 hour 23
        ' reads DayShifts(0).ItemCount(23).
        shifts.DayShifts(0).ItemCount(23) = 3
        ' Day 2 keeps only two hours, so hour 1 gives 5 and hour 2, past the end, gives 0, as hour
        ' 24 does on day 1.
        shifts.DayShifts(1).ItemCount = New System.Collections.ObjectModel.ObservableCollection(Of Integer)({2, 5})

        Assert.Equal(3, shifts.GetHourShift(1, 23))
        Assert.Equal(0, shifts.GetHourShift(1, 24))
        Assert.Equal(5, shifts.GetHourShift(2, 1))
        Assert.Equal(0, shifts.GetHourShift(2, 2))
    End Sub

    <Fact>
    Public Sub ClockAssignmentHoursMapOntoTheBaseWeek()
        ' The Wednesday 14:25 test time maps onto day 2, hour 14 of the base week, with its
        ' minutes dropped.
        Dim wednesday2pm As New Date(2024, 1, 17, 14, 25, 0)
        Assert.Equal(Schedule.Storage.GetHourDateTimeFromDayAndHour(2, 14), Schedule.Storage.ConvertHourDateTimeToDefaultBaseHourDateTime(wednesday2pm))
        Dim assignments As New ClockAssignmentSet
        ' The assignment keeps the base-week hour. The same weekday and hour a week later finds
        ' clock 7, while the next day's hour finds no assignment and returns Nothing.
        assignments.ClockAssignmentItems.Add(New ClockAssignmentItem(1, Schedule.Storage.GetHourDateTimeFromDayAndHour(2, 14), New ClockInfo With {.ClockReference = 7}))
        Assert.Equal(7, assignments.GetHourAssignment(wednesday2pm.AddDays(7)).ClockReference)
        Assert.Null(assignments.GetHourAssignment(wednesday2pm.AddDays(1)))
    End Sub

End Class

' GroupSettings (the import groups' JSON) holds WPF colours, so its round trip is checked by reading.
Public Class SchedulingSettingsTests

    <Fact>
    Public Sub ScheduleLogSettingsRoundTripThroughJson()
        ' ScheduleSongs is left at its default and is expected to come back True through
        ' Newtonsoft.Json, while the two settings turned off stay False.
        Dim settings As New ScheduleLogSettings With {.ScheduleLinks = False, .ShowWarnings = False}
        ' The single nested ScheduleCategorySettings entry must deserialise with both its number
        ' and its inactive flag.
        settings.SongCategoryOrder.Add(New ScheduleLogSettings.ScheduleCategorySettings With {.CategoryNumber = 4, .IsActive = False})
        Dim reloaded = JsonConvert.DeserializeObject(Of ScheduleLogSettings)(JsonConvert.SerializeObject(settings))
        Assert.False(reloaded.ScheduleLinks)
        Assert.True(reloaded.ScheduleSongs)
        Assert.False(reloaded.ShowWarnings)
        Assert.Equal(4, reloaded.SongCategoryOrder.Single.CategoryNumber)
        Assert.False(reloaded.SongCategoryOrder.Single.IsActive)
    End Sub

End Class
