Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5
Namespace Schedule
    Partial Public Class Storage : Implements INotifyPropertyChanged

#Region "Properties"

#End Region

#Region "Asynchronous Read Clock Details"
        ''' <summary>
        ''' Returns Nothing when there is no database, the reference is zero or negative, no clock
        ''' row exists, or any read fails. Errors are reported unless silentMode is set.
        ''' expansionPath holds the clocks being expanded above this one (set by the recursion).
        ''' </summary>
        Public Function ReadClock(ByVal clockReference As Integer, ByVal attributesStationId As Integer, ByVal expandClockInClock As Boolean, ByVal silentMode As Boolean, Optional ByVal expansionPath As HashSet(Of Integer) = Nothing) As Clock
            'this works from the full list of clock items from the database, and then assigns all other values (all other lines from database)
            If _MyriadDatabase Is Nothing Then
                Return Nothing
            ElseIf clockReference <= 0 Then
                Return Nothing
            End If
            Try
                Using dbConnection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False)
                    Dim rv As Clock = Nothing
                    Using dbCmd As New SqlCommand("SELECT * FROM Clocks WHERE ClockReference=@clockReference", dbConnection)
                        dbCmd.Parameters.AddWithValue("@clockReference", clockReference)
                        Try
                            Using r As SqlDataReader = DatabaseFn.ExecuteReaderRetry(dbCmd, 5, 250)
                                If r.Read Then
                                    rv = FillClockFromReader(r, attributesStationId)
                                    If rv Is Nothing Then
                                        'clock could not be read properly
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        Catch ex As Exception
                            ReportError(String.Format("reading Clock {0}", clockReference), ex, silentMode)
                            Return Nothing
                        End Try
                    End Using
                    'it is significantly more efficient to read the clock schedule rules in the same database connection as we are getting other data from than it is to open multiple simultaneous connections which compete with the display script for server time and get into weird deadlocks
                    ReadClockScheduleRulesFromConnection(dbConnection, rv, silentMode)
                    'if not an advanced clock, do not try to read the individual lines
                    If rv.ClockType = Clock.ClockTypeEnum.AdvancedClock Then
                        ' Lines are added in LineNumber order, and a nested clock's lines are
                        ' spliced in where its clock-in-clock line stood.
                        Using dbCmd As New SqlCommand("SELECT * FROM ClockItems WHERE ClockReference=@ClockReference ORDER BY LineNumber", dbConnection)
                            dbCmd.Parameters.AddWithValue("@ClockReference", rv.ClockReference)
                            Try
                                Using r As SqlDataReader = DatabaseFn.ExecuteReaderRetry(dbCmd, 5, 250)
                                    Do While r.Read
                                        Dim li As LogItem = FillClockLineFromReader(r, silentMode)
                                        If li IsNot Nothing Then
                                            ' When expanding, the clock-in-clock line itself is
                                            ' dropped and replaced by the nested lines. The nested
                                            ' clock is read with expansion on, so deeper nesting
                                            ' is flattened too.
                                            If expandClockInClock AndAlso li.ItemType = MyriadItemTypes.ClockInClock Then
                                                'recursively add all the lines from this clock into the current clock
                                                Dim nestedReference As Integer = CInt(li.Information(1))
                                                Dim clockInClock As Clock = Nothing
                                                If expansionPath Is Nothing Then expansionPath = New HashSet(Of Integer)
                                                If nestedReference <> clockReference AndAlso Not expansionPath.Contains(nestedReference) Then
                                                    expansionPath.Add(clockReference)
                                                    clockInClock = ReadClock(nestedReference, attributesStationId, True, silentMode, expansionPath)
                                                    expansionPath.Remove(clockReference)
                                                End If
                                                ' If a nested clock cannot be read, or is already
                                                ' being expanded, its line is dropped with no
                                                ' lines added in its place.
                                                If clockInClock IsNot Nothing Then
                                                    For Each lineInClockInClock As LogItem In clockInClock.ClockItems
                                                        rv.ClockItems.Add(lineInClockInClock)
                                                    Next
                                                End If
                                            Else
                                                rv.ClockItems.Add(li)
                                            End If
                                        End If
                                    Loop
                                End Using
                            Catch ex As Exception
                                ReportError(String.Format("reading the lines for Clock '{0}'", rv.ClockName), ex, silentMode)
                                ' A failure part way through the lines discards the whole clock
                                ' rather than returning a partial one.
                                Return Nothing
                            End Try
                        End Using
                    End If
                    Return rv
                End Using
            Catch ex As Exception
                ReportError(String.Format("getting an asynchronous connection to the database to read the Clock {0}", clockReference), ex, silentMode)
                Return Nothing
            End Try
        End Function
#End Region

#Region "New Clock Version's GetClockActualLength"

        ''' <summary>
        ''' Walks the lines in order, setting each line's ActualLength and EstimatedStartDateTimeUtc
        ''' as an offset from a fixed base date of 2000-01-01. runningStartTime is ByRef, so the
        ''' caller gets the end time after the last line. The returned total is the sum of line
        ''' lengths only. Time skipped forward to reach a fixed event is not counted, so it can be
        ''' less than the elapsed time.
        ''' </summary>
        Public Function UpdateClockItemsStartTimes(ByVal clock As Clock, ByVal defaultStationRulesCriteria As AllItemTypeCategoryCriteria, ByRef runningStartTime As TimeSpan, ByVal iterationNumber As Integer) As TimeSpan
            If clock Is Nothing Then
                Return TimeSpan.Zero
            End If
            Dim databaseClass = _MyriadDatabase
            Dim clockStationAttributesId As Integer = databaseClass.GetStationAttributesId(clock.StationId)
            ' Mic and voicetrack lines have no media length, so they are estimated at 90 seconds
            ' each.
            Dim messageDefaultLength As TimeSpan = TimeSpan.FromSeconds(90)
            Dim songDefaultLength As TimeSpan = TimeSpan.FromSeconds(0)
            Dim linkDefaultLength As TimeSpan = TimeSpan.FromSeconds(0)
            Dim songCategoryWeightings As List(Of AttributeWeighting) = clock.Settings.SongCategoryWeightings
            Dim linkCategoryWeightings As List(Of AttributeWeighting) = clock.Settings.LinkCategoryWeightings
            ' Station rules are applied only when the clock does not override them.
            If clock.Settings.OverrideStationRules = False Then
                If defaultStationRulesCriteria IsNot Nothing Then
                    If defaultStationRulesCriteria.SongCategoryCriteria IsNot Nothing Then
                        'set the song category weighting from the defaultstationrulescriteria values
                        Dim newSongCategoryWeightings As List(Of KeyValuePair(Of Integer, Rules.PerAttributeCriteria)) = (From x In defaultStationRulesCriteria.SongCategoryCriteria
                                                                                                                          Select x).ToList
                        ' Station criteria replace the clock's own weightings only when they
                        ' contain at least one entry. An empty criteria list leaves the clock's
                        ' weightings as they were.
                        If newSongCategoryWeightings.Any Then
                            songCategoryWeightings.Clear()
                            For Each kvp In newSongCategoryWeightings
                                songCategoryWeightings.Add(New AttributeWeighting(MediaItemTypes.Song, kvp.Key, TimeSpan.Zero, kvp.Value.Weighting))
                            Next
                        End If
                    End If
                    If defaultStationRulesCriteria.LinkCategoryCriteria IsNot Nothing Then
                        'set the link category weighting from the defaultstationrulescriteria values
                        Dim newLinkCategoryWeightings As List(Of KeyValuePair(Of Integer, Rules.PerAttributeCriteria)) = (From x In defaultStationRulesCriteria.LinkCategoryCriteria
                                                                                                                          Select x).ToList
                        If newLinkCategoryWeightings.Any Then
                            linkCategoryWeightings.Clear()
                            For Each kvp In newLinkCategoryWeightings
                                linkCategoryWeightings.Add(New AttributeWeighting(MediaItemTypes.Link, kvp.Key, TimeSpan.Zero, kvp.Value.Weighting))
                            Next
                        End If
                    End If
                End If
            End If
            Dim itemCountStructureList As List(Of ItemCountStructure) = Nothing
            ' If the station has no item counts, each weighting keeps the AverageLength it already
            ' had.
            If databaseClass.ScheduleStorage.AllStationsItemCountPerCategory.TryGetValue(clockStationAttributesId, itemCountStructureList) Then
                If songCategoryWeightings IsNot Nothing Then
                    For Each wt As AttributeWeighting In songCategoryWeightings
                        ' FirstOrDefault gives TimeSpan.Zero when no count matches a category.
                        ' That category then still adds its weight to the total but adds nothing
                        ' to the mean, which pulls the default length down.
                        wt.AverageLength = (From i As ItemCountStructure In itemCountStructureList
                                            Where i.ItemType = wt.ItemType AndAlso i.ItemCategory = wt.ItemCategory
                                            Select i.SchedulableAverageLength).FirstOrDefault
                    Next
                End If
                If linkCategoryWeightings IsNot Nothing Then
                    For Each wt As AttributeWeighting In linkCategoryWeightings
                        wt.AverageLength = (From i As ItemCountStructure In itemCountStructureList
                                            Where i.ItemType = wt.ItemType AndAlso i.ItemCategory = wt.ItemCategory
                                            Select i.SchedulableAverageLength).FirstOrDefault
                    Next
                End If
            End If
            If songCategoryWeightings IsNot Nothing Then
                Dim nonZeroWeightings As List(Of AttributeWeighting) = (From x In songCategoryWeightings
                                                                        Where x.Weighting > 0
                                                                        Select x).ToList
                If nonZeroWeightings.Any Then
                    ' The total is kept at least 1 so the division below is always defined.
                    ' Example: weights 3 and 1 with averages of 200 s and 240 s give (3*200 +
                    ' 1*240) / 4 = 210 s.
                    Dim totalWeighting As Integer = Max(nonZeroWeightings.Sum(Function(c) c.Weighting), 1)
                    songDefaultLength = TimeSpan.FromSeconds(nonZeroWeightings.Sum(Function(c) c.Weighting * c.AverageLength.TotalSeconds / totalWeighting))
                End If
            End If
            If linkCategoryWeightings IsNot Nothing Then
                Dim nonZeroWeightings As List(Of AttributeWeighting) = (From x In linkCategoryWeightings
                                                                        Where x.Weighting > 0
                                                                        Select x).ToList
                If nonZeroWeightings.Any Then
                    Dim totalWeighting As Integer = Max(nonZeroWeightings.Sum(Function(c) c.Weighting), 1)
                    linkDefaultLength = TimeSpan.FromSeconds(nonZeroWeightings.Average(Function(c) c.AverageLength.TotalSeconds))
                    ' This is the same weighted mean as for songs and replaces the value from the
                    ' line above.
                    linkDefaultLength = TimeSpan.FromSeconds(nonZeroWeightings.Sum(Function(c) c.Weighting * c.AverageLength.TotalSeconds / totalWeighting))
                End If
            End If
            Dim splitGroups As List(Of Splits.SplitGroup) = Nothing
            ' Split groups are read from the database only when the clock has at least one split
            ' line.
            If clock.ClockItems.Any(Function(i) i.ItemType = MyriadItemTypes.SplitItem) Then
                splitGroups = databaseClass.ReadSplitGroups(clockStationAttributesId, True)
            End If
            Dim clockItemLengths As TimeSpan = TimeSpan.Zero
            For Each ci As LogItem In clock.ClockItems
                Dim length As TimeSpan = TimeSpan.Zero
                If ci.MediaId > 0 AndAlso (ci.ItemType = MyriadItemTypes.Song OrElse MediaEngCoreShared.IsMyriadTypeMediaItem(ci.ItemType)) Then
                    ' Media is read, and the attributes cleaned up, only when no item is already
                    ' attached to the line.
                    If ci.MediaItem Is Nothing Then
                        Dim mi As MediaItem = databaseClass.Media.ReadItem(ci.MediaId, clockStationAttributesId, MediaItem.AdditionalInfoEnum.FullAttributes, True, True)
                        If mi IsNot Nothing Then
                            'there was an error at one point in the schedule, where song #3 in the current clock's categories were at positions #2, #1, and #3.  The clock editor would show that they had the correct AttributeId's in song #3 and song #4, but the correct AttributeId's information had song #1 or song #2.  It would drop the name of the category, but not the song itself.  I cannot exactly reproduce what the state was but I believe that Clock 511 may have become changed when the Clock Scheduling Rules were not being loaded for it, so it was saved with a CategoryWeighting having AttributeId=14 for positions #1 and #2 which do not exist was causing the issue that the Category had been removed.  I cannot guarantee that this is the exact way it got messed up but this cleanup code at least will fix it in the future.
                            For at As AttributeTypeInfo.AttributesTypeEnum = AttributeTypeInfo.AttributesTypeEnum.Category To AttributeTypeInfo.AttributesTypeEnum.Style
                                ' The id for each attribute type from Category to Style is read
                                ' from Information(at + 1). An id the media item does not carry
                                ' has its scheduling rule removed and is replaced by the item's
                                ' first attribute of that type.
                                If Not mi.HasAttribute(clockStationAttributesId, at, CInt(ci.Information(at + 1))) Then
                                    'remove the scheduling rule as it cannot be found in the item
                                    ci.SchedulerSettings?.RemoveScheduledAttribute(clockStationAttributesId, at, CInt(ci.Information(at + 1)))
                                    ci.Information(at + 1) = mi.GetFirstAttribute(clockStationAttributesId, at)
                                End If
                            Next
                            MyriadLog.FillLogItemFromMediaItem(ci, mi, CType(ci.ItemType, MediaItemTypes), MyriadLog.FillLogItemChainTypeEnum.LeaveIntact, databaseClass, clock.StationId, clockStationAttributesId)
                            If mi.ItemAttributes IsNot Nothing AndAlso mi.ItemAttributes.Count > 0 Then
                                ci.SchedulerSettings.AddItemAttributes(mi.ItemAttributes.ToList)
                            End If
                        End If
                    End If
                    ' Negative media lengths are counted as zero.
                    length = Max(ci.ActualLength, TimeSpan.Zero)
                Else
                    'length then equals the time from zero... so if the subsequent lines have a blank for times, then add the length to the previous line's time
                    Select Case ci.ItemType
                        Case MyriadItemTypes.ComputerizedSong
                            ' A positive category id in Information(2) uses that category's
                            ' average length, and an id not found among the weightings gives zero.
                            ' Zero or less uses the weighted default for all categories.
                            If ci.Information(2) > 0 Then
                                length = (From x In songCategoryWeightings
                                          Where x.ItemCategory = ci.Information(2)
                                          Select x.AverageLength).FirstOrDefault
                            Else
                                length = songDefaultLength
                            End If
                        Case MyriadItemTypes.Link
                            If ci.Information(2) > 0 Then
                                length = (From x In linkCategoryWeightings
                                          Where x.ItemCategory = ci.Information(2)
                                          Select x.AverageLength).FirstOrDefault
                            Else
                                length = linkDefaultLength
                            End If
                        Case MyriadItemTypes.Mic
                            length = messageDefaultLength
                        Case MyriadItemTypes.SplitItem
                            ' A split takes the link default length unless its group id (Information 1) matches a
                            ' split group read for this station.
                            length = linkDefaultLength
                            If splitGroups IsNot Nothing Then
                                'see if the ItemId points to a Split Group, then set the length based on the Split Group
                                Dim sg As Splits.SplitGroup = (From x In splitGroups
                                                               Where x.GroupId = ci.Information(1)
                                                               Select x).FirstOrDefault
                                If sg IsNot Nothing Then
                                    length = Max(sg.EffectiveLength, TimeSpan.Zero)
                                End If
                            End If
                        Case MyriadItemTypes.Voicetrack
                            length = messageDefaultLength
                        Case MyriadItemTypes.ClockInClock
                            'this should not normally ever happen... but just in case there is some circular reference... don't recurse forever
                            ci.EstimatedStartDateTimeUtc = New Date(2000, 1, 1).Add(runningStartTime)
                            ' Only the top-level clock (iteration 0) expands nested clocks. Those
                            ' nested clocks run at iteration 1 and give any clock-in-clock lines
                            ' of their own zero length, so expansion is limited to one level.
                            If iterationNumber = 0 Then
                                length = ReadClockInClockActualLength(CInt(ci.Information(1)), clockStationAttributesId, runningStartTime, iterationNumber, defaultStationRulesCriteria)
                            End If
                    End Select
                End If
                Select Case ci.ItemType
                    Case MyriadItemTypes.ClockInClock
                        'this one already exists in the database, and we shall add its length by the previous line's length
                        ci.ActualLength = Max(runningStartTime - ci.EstimatedStartDateTimeUtc.TimeOfDay, TimeSpan.Zero)
                    Case MyriadItemTypes.Event, MyriadItemTypes.OutsideEvent
                        ' A fixed event can only move the running time forward, never back. Lines
                        ' scheduled after it start at the event time even if earlier lines finish
                        ' sooner.
                        If ci.ReferenceDateTimeUtc.TimeOfDay > runningStartTime Then
                            runningStartTime = ci.ReferenceDateTimeUtc.TimeOfDay
                        End If
                    Case MyriadItemTypes.Comment
                End Select
                ' The nested lines already set their own start times, so a clock-in-clock line
                ' does not advance the running time again here.
                If ci.ItemType = MyriadItemTypes.ClockInClock Then
                    clockItemLengths += ci.ActualLength
                Else
                    'all other types get their length field updated
                    ci.ActualLength = length
                    ci.EstimatedStartDateTimeUtc = New Date(2000, 1, 1).Add(runningStartTime)
                    ' Negative lengths never move the running time backwards.
                    runningStartTime += Max(ci.ActualLength, TimeSpan.Zero)
                    clockItemLengths += length
                End If
            Next
            Return clockItemLengths
        End Function
        ''' <summary>
        ''' Returns the length of the clock named by clockReference, reading it without expanding
        ''' nested clocks. runningStartTime is passed on ByRef, so the nested lines advance the
        ''' caller's running time.
        ''' </summary>
        Public Function ReadClockInClockActualLength(ByVal clockReference As Integer, ByVal attributesStationId As Integer, ByRef runningStartTime As TimeSpan, ByVal iterationNumber As Integer, ByVal defaultStationRulesCriteria As AllItemTypeCategoryCriteria) As TimeSpan
            'this should only be run when iterationNumber=0 so that it increases properly
            Dim databaseClass = _MyriadDatabase
            If databaseClass?.ScheduleStorage Is Nothing Then
                Return TimeSpan.Zero
            End If
            ' Errors are always reported here, because silentMode is passed as False.
            Dim clockInClock As Clock = databaseClass.ScheduleStorage.ReadClock(clockReference, attributesStationId, False, False)
            If clockInClock Is Nothing Then
                Return TimeSpan.Zero
            ElseIf clockInClock.ClockType = Clock.ClockTypeEnum.LogImportClock Then
                ' A static log clock's lines are not timed. Only its minimum duration is returned,
                ' and the running time is advanced by it.
                runningStartTime += clockInClock.Settings.MinimumDuration
                Return clockInClock.Settings.MinimumDuration
            ElseIf clockInClock.ClockItems.Count = 0 Then
                Return TimeSpan.Zero
            End If
            Return UpdateClockItemsStartTimes(clockInClock, defaultStationRulesCriteria, runningStartTime, iterationNumber + 1)
        End Function
#End Region

    End Class
End Namespace
