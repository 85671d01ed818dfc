' Fills in the log items of a scheduled clock hour, one item at a time, in clock order. Song and
' link slots get a category, either preset on the item or drawn from the available slots, and then
' either a real pick or a placeholder of estimated length. Commands, notes and fixed items are
' moved onto the scheduled hour, and auto-hooks are populated. Media items then get their status,
' media data and any bound companion item. A running display time is shared across the loop so
' that each pick knows its estimated start.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json

Namespace Schedule

Partial Public Class Scheduler
    Implements INotifyPropertyChanged

#Region "Private Functions"

    ''' <summary>
    ''' Walks a snapshot of params.LogItems and updates each item in place, while inserting bound
    ''' items into the live params.LogItems list. It updates params.SongSlots as songs are placed.
    ''' The result is always True; what comes out of a run is the mutated items and lists.
    ''' </summary>
    Private Async Function ChooseAdvancedClockItemsAsync(params As ChooseClockItemsParams) As Task(Of Boolean)
        '0) set initial variables
        ' One generator serves every category pick in this run.
        Dim rnd As New Random
        ' Running estimated start time. It advances by the length of each link or song that is
        ' placed and each bound item that is inserted, so every later pick gets a later start.
        Dim displayTime = params.ChooseItemParams.DestinationDateTimeUtc
        Dim i = 0
        ' Last time-of-day offset given to a command or note. Items with no time of their own are
        ' stepped from this value.
        Dim exTime As TimeSpan?

        ' Truncates the destination to its hour. For example, a destination of 14:37 gives 14:00
        ' on the same date. Commands, notes and fixed items are then rebased onto this hour.
        Dim schedDate As Date = params.ChooseItemParams.DestinationDateTimeUtc.Date + TimeSpan.FromHours(params.ChooseItemParams.DestinationDateTimeUtc.Hour)
        Dim checkRules = params.PlayoutLog.StationSettings

        ' Rules from the clock being scheduled. A Main item further down can replace them for the
        ' items that follow it.
        Dim cr As StationRules = Await Me.GetActiveStationRulesAsync(params.ChooseItemParams?.Clock)

        ' ToList takes a copy, so bound items inserted into params.LogItems below do not change this
        ' loop's count or indices, and the loop never visits them.
        Dim logitems = params.LogItems.ToList

        While i < logitems.Count

            'update progress
            If params.ChooseItemParams.ChooseItemsProgress IsNot Nothing Then
                ' Scales the loop position onto 0 to 95. For example, item 5 of 20 reports 23.75.
                params.ChooseItemParams.ChooseItemsProgress.Progress = 95 * (i / Math.Max(1, logitems.Count))
            End If

            Dim li = logitems(i)
            ' Same object as li, so changes made through either name affect the one log item.
            Dim currLogItem As LogItem = li

            Select Case li.ItemType

                Case MyriadItemTypes.Main

                    If TypeOf li Is LogItemWithClockInfo Then
                        Dim mili As LogItemWithClockInfo = li
                        ' A Main item marks where another clock's content begins. Its clock's
                        ' rules then govern the following picks. If no rules are found, the
                        ' current ones are kept.
                        Dim temp As StationRules = Await Me.GetActiveStationRulesAsync(mili.OriginalClock)
                        If temp IsNot Nothing Then
                            cr = temp
                        End If
                        mili = Nothing
                    End If

                Case MyriadItemTypes.Link

                    ' An item that already has media is kept as it is and only recorded as the
                    ' previous item, so later picks can take it into account.
                    If currLogItem.MediaId > 0 Then
                        Me.StorePreviousItem(li)
                    Else

                        'pick from link list
                        'use information property to pick category if available
                        Dim catIndexLink As Single = li.Information(2)
                        If catIndexLink < 0 AndAlso params.LinkSlots.Count > 0 Then
                            catIndexLink = Me.ChooseCategory(MyriadItemTypes.Link, params.LinkSlots, cr, rnd)
                        End If

                        ' A category is usable only if it is non-negative and has a candidate
                        ' pool. Otherwise the item gets a rejection under the link category
                        ' separation rule and stays empty.
                        If catIndexLink >= 0 AndAlso params.AllLinkItemsPerCategory.ContainsKey(CInt(catIndexLink)) Then
                            If params.ChooseItemParams.ChooseItemsProgress IsNot Nothing Then
                                Dim catText As String = catIndexLink.ToString
                                Dim catAttribute = Me._Storage.MyriadDatabase.GetStationAttribute(params.ChooseItemParams.AttributesStationId, li.ItemType, AttributeTypeInfo.AttributesTypeEnum.LinkCategory, CInt(catIndexLink))
                                If catAttribute IsNot Nothing Then catText = catAttribute.Description
                                If params.ScheduleCopyOnly Then
                                    params.ChooseItemParams.ChooseItemsProgress.Caption = "Placing " & catText & " item placeholder..."
                                Else
                                    params.ChooseItemParams.ChooseItemsProgress.Caption = "Choosing " & catText & " item..."
                                End If
                            End If
                            Dim liTemp As LogItem = Nothing
                            If params.ScheduleCopyOnly Then
                                ' In copy-only mode, nothing is chosen. The item itself becomes a
                                ' Bad placeholder, timed at the running start, tagged with its
                                ' category so it can be filled later, and given the category's
                                ' average length. If no weighting or length exists, the length is
                                ' 10 seconds.
                                liTemp = li
                                liTemp.ItemType = currLogItem.ItemType
                                liTemp.ItemStatus = LogItemStatusEnum.Bad

                                Dim liDate As Date = displayTime
                                liTemp.EstimatedStartDateTimeUtc = liDate

                                'get length from station weightings
                                Dim catWeight As AttributeWeighting = params.ChooseItemParams.Clock.Settings.GetCategoryWeighting(MediaItemTypes.Link, CInt(catIndexLink))
                                Dim catLength As TimeSpan
                                If catWeight IsNot Nothing Then catLength = catWeight.AverageLength
                                If catLength <= TimeSpan.Zero Then catLength = TimeSpan.FromSeconds(10)
                                liTemp.ActualLength = catLength

                                liTemp.SetFirstScheduledAttribute(params.ChooseItemParams.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.LinkCategory, CInt(catIndexLink))

                                Me.StorePreviousItem(li)

                            Else
                                ' Passes the live params.LogItems rather than the snapshot, so the
                                ' pick is made against the log as it currently stands.
                                With Await Me.ScheduleLogItemAsync(params.ChooseItemParams,
                                                                   params.PlayoutLog,
                                                                   params.LogItems,
                                                                   params.SchedulePlusMode,
                                                                   displayTime,
                                                                   MyriadItemTypes.Link,
                                                                   catIndexLink,
                                                                   params.AllLinkItemsPerCategory(CInt(catIndexLink)),
                                                                   cr,
                                                                   li)

                                    liTemp = .LogItem
                                End With
                            End If
                            If liTemp IsNot Nothing Then
                                ' Advances by the slot's own effective length, because currLogItem
                                ' is the same object that was just filled. When nothing is placed,
                                ' the start time does not move.
                                displayTime += currLogItem.EffectiveMainLength
                            End If
                        Else
                            li.AddRejectedItem(New RejectedItem(Me._StationId, currLogItem.ItemType, 0, RuleBase.RuleNumberEnum.LinkCategoryMinMaxSep, 0))
                            Me.StorePreviousItem(li)
                        End If
                    End If

                Case MyriadItemTypes.Song
                    'pick from song list

                    If currLogItem.MediaId > 0 Then
                        Me.StorePreviousItem(li)
                    Else

                        'figure out which catgory
                        'use information property to pick category if available
                        Dim catIndexSong As Single = li.Information(2)
                        ' Same rule as for links: a negative preset category means one is drawn
                        ' from the remaining song slots.
                        If catIndexSong < 0 AndAlso params.SongSlots.Count > 0 Then
                            catIndexSong = Me.ChooseCategory(MyriadItemTypes.Song, params.SongSlots, cr, rnd)
                        End If

                        If catIndexSong >= 0 AndAlso params.AllSongItemsPerCategory.ContainsKey(CInt(catIndexSong)) Then
                            Dim songItems = params.AllSongItemsPerCategory(CInt(catIndexSong))

                            If params.ChooseItemParams.ChooseItemsProgress IsNot Nothing Then
                                Dim catText As String = catIndexSong.ToString
                                Dim catAttribute = Me._Storage.MyriadDatabase.GetStationAttribute(params.ChooseItemParams.AttributesStationId, li.ItemType, AttributeTypeInfo.AttributesTypeEnum.SongCategory, CInt(catIndexSong))
                                If catAttribute IsNot Nothing Then catText = catAttribute.Description
                                If params.ScheduleCopyOnly Then
                                    params.ChooseItemParams.ChooseItemsProgress.Caption = "Placing " & catText & " item placeholder..."
                                Else
                                    params.ChooseItemParams.ChooseItemsProgress.Caption = "Choosing " & catText & " item..."
                                End If
                            End If

                            Dim liTemp As LogItem = Nothing
                            If params.ScheduleCopyOnly Then
                                liTemp = li
                                liTemp.ItemType = currLogItem.ItemType
                                liTemp.ItemStatus = LogItemStatusEnum.Bad

                                Dim liDate As Date = displayTime
                                liTemp.EstimatedStartDateTimeUtc = liDate

                                'get length from station weightings
                                Dim catWeight As AttributeWeighting = params.ChooseItemParams.Clock.Settings.GetCategoryWeighting(MediaItemTypes.Song, CInt(catIndexSong))
                                Dim catLength As TimeSpan
                                If catWeight IsNot Nothing Then catLength = catWeight.AverageLength
                                ' Fallback placeholder length for songs is 3.5 minutes when the
                                ' category has no positive average length.
                                If catLength <= TimeSpan.Zero Then catLength = TimeSpan.FromMinutes(3.5)
                                liTemp.ActualLength = catLength

                                liTemp.SetFirstScheduledAttribute(params.ChooseItemParams.AttributesStationId, AttributeTypeInfo.AttributesTypeEnum.SongCategory, CInt(catIndexSong))

                                Me.StorePreviousItem(li)

                            Else
                                With Await Me.ScheduleLogItemAsync(params.ChooseItemParams,
                                                                   params.PlayoutLog,
                                                                   params.LogItems,
                                                                   params.SchedulePlusMode,
                                                                   displayTime,
                                                                   MyriadItemTypes.Song,
                                                                   catIndexSong,
                                                                   songItems,
                                                                   cr,
                                                                   li)

                                    liTemp = .LogItem
                                End With
                            End If

                            If liTemp IsNot Nothing Then
                                displayTime += currLogItem.EffectiveMainLength

                                Dim songLength As TimeSpan = currLogItem.EffectiveMainLength
                                ' Whole seconds of the song, with a minimum of 1. This is the
                                ' upper bound on how many slots of this category the loop below
                                ' can consume.
                                Dim songCount As Integer = ModGeneral.Max(Math.Floor(songLength.TotalSeconds), 1)

                                ' The loop removes slots of the used category one at a time but
                                ' always leaves the last one. For example, with three slots of
                                ' category 5, it removes two and stops when one remains, however
                                ' long the song is.
                                Dim availSongSlots = (From a In params.SongSlots Where a = catIndexSong).Count
                                For sc = 1 To songCount
                                    If availSongSlots > 1 Then 'if we have enough to use up the min separation
                                        If params.SongSlots.Remove(CShort(catIndexSong)) Then
                                            availSongSlots -= 1
                                        Else
                                            Exit For
                                        End If
                                    Else
                                        Exit For
                                    End If
                                Next
                            End If

                        Else
                            li.AddRejectedItem(New RejectedItem(Me._StationId, currLogItem.ItemType, 0, RuleBase.RuleNumberEnum.SongCategoryMinMaxSep, 0))
                            Me.StorePreviousItem(li)
                        End If
                    End If

                Case MyriadItemTypes.Command, MyriadItemTypes.Note

                    ' A command or note with a zero time of day takes the last offset plus one
                    ' minute. The very first such item takes zero. An explicit time resets the
                    ' sequence. For example, items at none, none, 00:15 and none in hour 14:00
                    ' land at 14:00, 14:01, 14:15 and 14:16.
                    Dim dtExTemp = currLogItem.ReferenceDateTimeUtc.TimeOfDay
                    If dtExTemp = TimeSpan.Zero Then
                        If exTime Is Nothing Then
                            exTime = TimeSpan.Zero
                        Else
                            exTime = exTime + TimeSpan.FromMinutes(1)
                            dtExTemp = exTime
                        End If
                    Else
                        exTime = dtExTemp
                    End If
                    currLogItem.ReferenceDateTimeUtc = schedDate + dtExTemp

                Case MyriadItemTypes.AutoHook

                    ' The boolean result decides the status. A negative media id on a populated
                    ' auto-hook is reset to 0.
                    If params.PlayoutLog.PopulateAutoHookLogItem(li, False) Then
                        currLogItem.ItemStatus = LogItemStatusEnum.Good
                        If currLogItem.MediaId < 0 Then
                            currLogItem.MediaId = 0
                        End If
                    Else
                        currLogItem.ItemStatus = LogItemStatusEnum.Bad
                    End If

                Case MyriadItemTypes.Self,
                     MyriadItemTypes.BlankSpot,
                     MyriadItemTypes.Format
                    ' Keeps the item's time of day and moves it onto the scheduled date and hour.
                    currLogItem.ReferenceDateTimeUtc = schedDate + currLogItem.ReferenceDateTimeUtc.TimeOfDay
                    currLogItem.ItemStatus = LogItemStatusEnum.Good

                Case Else

                    Me._Storage.UpdateClockLineTitle(params.ChooseItemParams.StationId, currLogItem)
                    currLogItem.ItemStatus = LogItemStatusEnum.Good

            End Select

            ' Negative media ids never survive the loop. They are clamped to 0, which counts as no
            ' media below.
            If currLogItem.MediaId < 0 Then
                currLogItem.MediaId = 0
            End If

            If MediaEngCoreShared.IsMyriadTypeMediaItem(currLogItem.ItemType) Then
                If currLogItem.ItemType <> MyriadItemTypes.AutoHook Then
                    ' Media-type items are Good only when they hold a media id. Auto-hooks keep
                    ' the status decided in their own case.
                    currLogItem.ItemStatus = If(currLogItem.MediaId > 0, LogItemStatusEnum.Good, LogItemStatusEnum.Bad)
                End If

                If currLogItem.MediaId > 0 Then
                    If currLogItem.MediaItem Is Nothing Then
                        ' The media item is read with full attributes only when it is not already
                        ' attached. A null read result leaves it Nothing, and the check after the
                        ' fill then marks the item Bad.
                        currLogItem.MediaItem = (Await Me._Storage.MyriadDatabase.Media.ReadItemAsync(currLogItem.MediaId, params.PlayoutLog.AttributesStationId, MediaItem.AdditionalInfoEnum.FullAttributes, True))?.Result
                    End If

                    ' Sweepers are filled with no chain. All other items, including one whose
                    ' media item is Nothing, get the full chain.
                    MyriadLog.FillLogItemFromMediaItem(li, currLogItem.MediaItem, MediaItemTypes.Log, If(If(currLogItem.MediaItem?.IsSweeper, False), MyriadLog.FillLogItemChainTypeEnum.None, MyriadLog.FillLogItemChainTypeEnum.Full), Me._Storage.MyriadDatabase, params.ChooseItemParams.StationId, params.ChooseItemParams.AttributesStationId)
                    If currLogItem.MediaItem Is Nothing Then
                        'if mediaItem is nothing then DON'T schedule logitem
                        currLogItem.ItemStatus = LogItemStatusEnum.Bad
                    End If

                    'BOUND ITEM!
                    If (currLogItem.ItemStatus And LogItemStatusEnum.Good) <> 0 Then
                        If currLogItem.MediaItem?.HasBoundItem Then
                            Dim boundLogItem As LogItem = params.PlayoutLog.GetNewLogItemFromMediaId(currLogItem.MediaItem.BoundItemMediaId)
                            If boundLogItem IsNot Nothing Then
                                boundLogItem.SaveNeeded = True
                                ' The index is looked up in the live list, because earlier bound
                                ' insertions may have shifted positions away from the snapshot
                                ' index i. The bound item goes either before or after li, and the
                                ' running start advances by its length.
                                Dim liIndex As Integer = params.LogItems.IndexOf(li)
                                If li.MediaItem.BoundItemPosition = MediaItem.BoundItemPositionEnum.Before Then
                                    params.LogItems.Insert(liIndex, boundLogItem)
                                Else
                                    params.LogItems.Insert(liIndex + 1, boundLogItem)
                                End If
                                displayTime += boundLogItem.EffectiveMainLength
                            End If
                        End If
                    End If
                End If

            End If

            ' Clears the alias before moving on, so no reference is carried into the next item.
            currLogItem = Nothing
            i += 1
        End While

        Return True

    End Function

#End Region

End Class

End Namespace
