' Recomputes where each segue editor item sits in the running segue time and rebuilds the
' automatic volume points that duck items under sweepers and fade or trim item endings. The items
' are walked in play order. A running start time and some sweeper state (offset into the swept
' item, oversweep duration, presence flag, remaining extro tail) carry from one item to the next,
' so each item's result depends on the items before it. Each item's volume point list is edited
' while its semaphore is held, then written back to its log item, and instructions are rebuilt
' from those points. A flag stops overlapping passes, and HasEdits and IsDeletable change
' notifications are raised after a completed walk.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Common
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.LogItemTiming
Imports GaldeLio.MyriadDatabaseCore5.StationSettings
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaVolumePoint
Imports GongSolutions.Wpf.DragDrop
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared

Partial Public Class SegueEditor
    Implements IDropTarget
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Items must be in play order. A sweeper's settings are consumed by the item after it, and
    ''' each item also rewrites the ending points of the item before it. Calling this on a sub-list
    ''' breaks both links at the edges.
    ''' </summary>
    Friend Async Function UpdateSegueItemTimingsAsync(segItems As List(Of SegueEditorItem)) As Task

        ' Missing items or settings end the call before the flag is set, so no item is touched and
        ' no notification is raised.
        If segItems Is Nothing Then Return
        If _Log?.StationSettings Is Nothing Then Return
        If _MyriadDatabaseBase?.DatabaseSettings Is Nothing Then Return
        ' Re-entrant calls return at once without queuing. The flag is cleared when the update
        ' ends, whether or not it completed.
        If _UpdateSegueItemTimingsInProgress Then Return

        ' The flag is set before the Try so the Finally always clears it, even if an Await below
        ' throws past the inner handlers.
        _UpdateSegueItemTimingsInProgress = True
        Try

        ' Sum of the effective main lengths of the items processed so far. For example, after a
        ' 180s song and a 5s jingle, the third item starts at 185s.
        Dim startTimeInSegue As TimeSpan = TimeSpan.Zero
        ' Extro-to-media-end span of the most recent non-sweeping item. It is passed to
        ' GetSweeperImpact as the room a following sweeper has to play over.
        Dim overSweeperTimeLeft As TimeSpan = TimeSpan.Zero
        ' Position within the swept item where the sweeper lands. A value of -1s means the sweeper
        ' plays before the item starts, which sends the swept item down the branch where the item
        ' itself starts ducked.
        Dim sweeperTimeOffset As TimeSpan
        ' How long the sweeper keeps playing over the swept item. This sets where the duck-back-up
        ' points go.
        Dim lastOversweepDurationSetOnEachItem As TimeSpan

        Dim sweeperPosition As SweeperPositionEnum = _Log.StationSettings.Qae.SweeperPosition
        ' Set by a sweeper and consumed by the next non-sweeping media item, which then gets duck
        ' points. It is cleared after that item is handled.
        Dim sweeperPresent As Boolean = False

        Dim segueItem As SegueEditorItem
        Dim effectiveMainLength As TimeSpan
        Dim itemHasStartOffset As Boolean

        ' True only when the sweep item that set it is a playlist. While true, the fade-out of the
        ' previous item is suppressed or made conditional below.
        Dim prevItemHadStartOffset As Boolean = False

        Dim nextSeg As SegueEditorItem

        Dim i As Integer

        For i = 0 To segItems.Count - 1
            nextSeg = segItems(i)
            ' Items without a log item get no timings and do not advance the running start time.
            If nextSeg.LogItem Is Nothing Then Continue For

            segueItem = nextSeg
            ' This is the default placement. The sweeper branches below may move it.
            segueItem.StartTimeInSegue = startTimeInSegue

            ' This is the default contribution to the running time. Sweepers replace it with zero
            ' or with their computed impact.
            effectiveMainLength = segueItem.LogItem.GetEffectiveMainLength(False)
            ' Only media types and microphones get volume-point work. Other types go straight to
            ' the display-length and timing step at the end of the loop.
            If IsMyriadTypeMediaItem(segueItem.LogItem.ItemType) = True Or segueItem.LogItem.ItemType = MyriadItemTypes.Microphone Then
                'if  muzak/playlists/announcements/voice/jingles, it should be done here

                'recalculate overSweep available:
                itemHasStartOffset = False
                segueItem.ItemWillBeSwept = False

                ' Case one: a sweep-chained item with an explicit start offset. The offset decides
                ' whether it lands inside the next item or before it.
                If segueItem.LogItem.ChainType = LogItemChainTypeEnum.Sweep And segueItem.LogItem.StartOffset IsNot Nothing Then
                    'we're in a segue situation - see if we should apply oversweep:

                    sweeperPresent = True
                    prevItemHadStartOffset = segueItem.LogItem.ItemType = MyriadItemTypes.Playlist

                    ' A positive offset places the sweeper inside the next item. With a zero
                    ' effective length, the running time does not advance, so the next item starts
                    ' where this one would have. Example: running time 10s and offset 3s put the
                    ' sweeper at 13s, the next item at 10s, and the duck point 3s into that item.
                    If segueItem.LogItem.StartOffset > TimeSpan.Zero Then
                        'this item is doing some sweeping :-D
                        segueItem.StartTimeInSegue = startTimeInSegue + If(segueItem.LogItem.StartOffset IsNot Nothing, segueItem.LogItem.StartOffset.Value, TimeSpan.Zero)
                        effectiveMainLength = TimeSpan.Zero
                        sweeperTimeOffset = segueItem.LogItem.StartOffset.Value
                        lastOversweepDurationSetOnEachItem = segueItem.LogItem.OriginalRelativeExtro

                    Else
                        'nah, nothing can oversweep over this :-p
                        segueItem.StartTimeInSegue = startTimeInSegue
                        effectiveMainLength = segueItem.LogItem.GetEffectiveMainLength(False)
                        ' A zero or negative offset plays the sweeper in sequence. The -1s marker
                        ' tells the next item that the sweeper precedes it.
                        sweeperTimeOffset = TimeSpan.FromSeconds(-1)

                        ' While recording an item that has already started, the overlap is the
                        ' length beyond the original main length. Otherwise it is the extro past
                        ' the main length, floored at zero. Example: extro 8s and main length 5s
                        ' give 3s of sweeper over the next item.
                        If Status = StatusEnum.Recording AndAlso segueItem.HasStarted = True Then
                            lastOversweepDurationSetOnEachItem = segueItem.LogItem.TotalLength - segueItem.LogItem.OriginalEffectiveMainLength
                        Else
                            lastOversweepDurationSetOnEachItem = Max(segueItem.LogItem.OriginalRelativeExtro - segueItem.LogItem.GetEffectiveMainLength(False), TimeSpan.Zero)
                        End If
                        ' This makes the previous item's ending duck down at its extro in the fade
                        ' step below, so it sits under this sweeper.
                        itemHasStartOffset = True

                    End If

                    segueItem.ItemWillBeSwept = True

                ElseIf segueItem.LogItem.ChainType = LogItemChainTypeEnum.Sweep And sweeperPosition <> SweeperPositionEnum.Bottom Then
                    'check if there are any more items after this one which are sweepable and have length
                    Dim b As Boolean = False
                    Dim nextItemWhichWillBeSwept As SegueEditorItem = Nothing
                    ' The first item that is Good, not an audio overlay and not an advert without
                    ' media decides the result. It must be a sweepable-over type with media, not
                    ' be sweep-chained itself, and have length. Otherwise there is no target. A
                    ' null entry also ends the search.
                    For it = i + 1 To segItems.Count - 1
                        nextItemWhichWillBeSwept = segItems(it)
                        If nextItemWhichWillBeSwept Is Nothing Then Exit For
                        Dim l As LogItem = nextItemWhichWillBeSwept.LogItem
                        If l Is Nothing Then Continue For
                        If l.ItemStatus = LogItemStatusEnum.Good And l.ItemType <> MyriadItemTypes.Audioverlay And Not (l.ItemType = MyriadItemTypes.Advert And l.MediaItem Is Nothing) Then

                            ' HasLength is reached only when MediaItem is not Nothing, because
                            ' OrElse short-circuits once the Not(...) part is already true.
                            If Not (IsMyriadTypeSweepableOver(l.ItemType) And l.MediaItem IsNot Nothing And l.ChainType <> LogItemChainTypeEnum.Sweep) OrElse l.MediaItem.HasLength = False Then Exit For

                            b = True
                            Exit For
                        End If

                    Next

                    ' GetSweeperImpact weighs the remaining extro tail of the previous item
                    ' against the timings of this sweeper and its target, and picks a placement
                    ' style.
                    If b = True Then
                        'get the sweeper impact
                        Dim currentItemTiming As MediaItemTimingClass = New MediaItemTimingClass(nextSeg.LogItem.MediaItem)
                        Dim nextItemTiming As MediaItemTimingClass = New MediaItemTimingClass(nextItemWhichWillBeSwept.LogItem.MediaItem)
                        Dim sweeperImpact As MyriadLog.GetSweeperImpactResult = MyriadLog.GetSweeperImpact(overSweeperTimeLeft, nextItemTiming, currentItemTiming)

                        If sweeperImpact IsNot Nothing Then
                            sweeperPresent = True
                            Select Case sweeperImpact.SweeperStyle
                                ' Nothing is changed here, so the item keeps its full effective
                                ' main length in the running time.
                                Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.WillSkip

                                ' The sweeper plays in sequence at full length. sweeperPresent is
                                ' still set, so the target builds its volume points.
                                Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.PlayDry
                                    segueItem.StartTimeInSegue = startTimeInSegue

                                ' The sweeper runs before the target for its computed impact,
                                ' which becomes its share of the running time. The -1s offset
                                ' makes the target start ducked.
                                Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.StartBeforeItem
                                    segueItem.StartTimeInSegue = startTimeInSegue
                                    effectiveMainLength = sweeperImpact.SweeperImpact
                                    sweeperPresent = True
                                    sweeperTimeOffset = TimeSpan.FromSeconds(-1)
                                    lastOversweepDurationSetOnEachItem = sweeperImpact.SweeperOversweepDuration
                                    itemHasStartOffset = True

                                    segueItem.ItemWillBeSwept = True

                                ' The sweeper overlays the target's intro. Top ends the sweeper at
                                ' the target's intro end. Middle starts it at the intro start.
                                ' Example for Top: intro end 12s, media start 2s and sweeper main
                                ' 4s give an offset of 6s, so the sweeper ends 10s into the
                                ' target. Other positions leave the offset unchanged.
                                Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.StartAfterItem
                                    sweeperPresent = True

                                    Select Case sweeperPosition
                                        Case SweeperPositionEnum.Top
                                            segueItem.StartTimeInSegue = startTimeInSegue + (nextItemTiming.IntroEnd - nextItemTiming.MediaStart) - currentItemTiming.GetMainLength
                                            sweeperTimeOffset = nextItemTiming.IntroEnd - nextItemTiming.MediaStart - currentItemTiming.GetMainLength
                                            lastOversweepDurationSetOnEachItem = currentItemTiming.GetMainLength
                                        Case SweeperPositionEnum.Middle
                                            segueItem.StartTimeInSegue = startTimeInSegue + nextItemTiming.IntroStart - nextItemTiming.MediaStart
                                            sweeperTimeOffset = nextItemTiming.IntroStart - nextItemTiming.MediaStart
                                            lastOversweepDurationSetOnEachItem = currentItemTiming.GetMainLength
                                    End Select


                                    itemHasStartOffset = False
                                    ' A zero length keeps the running time still, so the target
                                    ' starts at the same segue time as this sweeper.
                                    effectiveMainLength = TimeSpan.Zero
                                    segueItem.ItemWillBeSwept = True


                            End Select

                        End If
                    Else

                        ' Without a target, this item's own extro tail becomes the room a later
                        ' sweeper may use.
                        If segueItem.LogItem?.MediaItem?.Extro IsNot Nothing Then
                            overSweeperTimeLeft = segueItem.LogItem.MediaItem.MediaLength.End - segueItem.LogItem.MediaItem.Extro.Start
                        Else
                            overSweeperTimeLeft = TimeSpan.Zero
                        End If
                    End If

                Else
                    If segueItem.LogItem.MediaItem?.Extro IsNot Nothing Then
                        overSweeperTimeLeft = segueItem.LogItem.MediaItem.MediaLength.End - segueItem.LogItem.MediaItem.Extro.Start
                    Else
                        overSweeperTimeLeft = TimeSpan.Zero
                    End If

                    'sweepable item w/length
                    Await segueItem.VolumeInstructionPointSemaphore.WaitAsync

                    Try
                        ' A sweeper came before this item, so duck points are needed.
                        If sweeperPresent = True Then
                            ' When the user has edited start-type points, the automatic duck
                            ' points below are not rebuilt.
                            Dim gotPresetVol As Boolean = segueItem.HasAnyEditedVolumeInstructionPointsByType(MediaVolumePoint.PointTypeEnum.Start)
                            ' The start and end anchors go at the front and back so the duck
                            ' points can be inserted between them in order.
                            If segueItem.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart) = False Then
                                segueItem.VolumeInstructionPoints.Insert(0, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart, segueItem.LogItem.EffectiveAbsoluteMediaStart, 100.0F, MediaVolumePoint.PointTypeEnum.Start, Not gotPresetVol))
                                segueItem.VolumeInstructionPoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd, segueItem.LogItem.EffectiveAbsoluteMediaEnd, 100.0F, MediaVolumePoint.PointTypeEnum.[End], Not gotPresetVol))
                            End If

                            If gotPresetVol = False Then
                                ' Earlier automatic points are pulled out by key and reused below
                                ' when present. Any not reused are dropped.
                                Dim firstVolPoint As MediaVolumePoint = segueItem.RemoveVolumeInstructionPoint(51)
                                Dim firstDuckPoint As MediaVolumePoint = segueItem.RemoveVolumeInstructionPoint(52)
                                Dim lastDuckPoint As MediaVolumePoint = segueItem.RemoveVolumeInstructionPoint(56)
                                Dim lastVolPoint As MediaVolumePoint = segueItem.RemoveVolumeInstructionPoint(57)

                                ' This is the insertion index after the start anchor at 0. Each
                                ' insert increments it first, so the new points follow one another
                                ' in time order.
                                Dim a As Integer = 0
                                ' With an offset of 0.5s or less (including the -1s marker), there
                                ' is no room for a ramp before the sweeper. Instead, the automatic
                                ' start point itself is set to ducked if the sweeper overlaps, or
                                ' to general volume if it does not.
                                If sweeperTimeOffset <= TimeSpan.FromSeconds(0.5) Then
                                    Dim gvpItemStart As MediaVolumePoint = segueItem.GetVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart)
                                    If gvpItemStart.IsAutoGenerated Then
                                        If lastOversweepDurationSetOnEachItem > TimeSpan.Zero Then
                                            gvpItemStart.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.DuckedVolume
                                        Else
                                            gvpItemStart.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                        End If
                                    End If

                                Else
                                    Dim gvpItemStart As MediaVolumePoint = segueItem.GetVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart)
                                    If gvpItemStart.IsAutoGenerated Then gvpItemStart.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume

                                    a += 1
                                    Dim vpFirstVolPoint As MediaVolumePoint = If(firstVolPoint, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.IntroDuckDownBegin, True))
                                    vpFirstVolPoint.IsAutoGenerated = True
                                    vpFirstVolPoint.Position = nextSeg.LogItem.EffectiveAbsoluteMediaStart + sweeperTimeOffset - TimeSpan.FromSeconds(0.5)
                                    vpFirstVolPoint.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                    segueItem.VolumeInstructionPoints.Insert(a, vpFirstVolPoint)
                                    a += 1

                                    Dim vpFirstDuckPoint As MediaVolumePoint = If(firstDuckPoint, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.IntroDuckDownFinish, True))
                                    vpFirstDuckPoint.IsAutoGenerated = True
                                    vpFirstDuckPoint.Position = nextSeg.LogItem.EffectiveAbsoluteMediaStart + sweeperTimeOffset
                                    vpFirstDuckPoint.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.DuckedVolume
                                    segueItem.VolumeInstructionPoints.Insert(a, vpFirstDuckPoint)

                                End If

                                ' This is where the duck back up begins: the item's start, plus
                                ' the non-negative offset, plus the overlap. Example: 2s + 6s + 3s
                                ' = 11s, ramping up to 11.5s. Both points are clamped into the
                                ' item's media range.
                                Dim duckStart As TimeSpan = nextSeg.LogItem.EffectiveAbsoluteMediaStart + Max(sweeperTimeOffset, TimeSpan.Zero) + lastOversweepDurationSetOnEachItem

                                ' The ducked hold point is added only for overlaps longer than
                                ' 0.5s. A shorter positive overlap gets only the return-to-general
                                ' point.
                                If lastOversweepDurationSetOnEachItem > TimeSpan.FromSeconds(0.5) Then
                                    a += 1
                                    Dim vpLastDuckPoint As MediaVolumePoint = If(lastDuckPoint, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.IntroDuckUpBegin, True))
                                    vpLastDuckPoint.IsAutoGenerated = True
                                    vpLastDuckPoint.Position = ToRange(duckStart, nextSeg.LogItem.EffectiveAbsoluteMediaStart, nextSeg.LogItem.EffectiveAbsoluteMediaEnd)
                                    vpLastDuckPoint.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.DuckedVolume
                                    segueItem.VolumeInstructionPoints.Insert(a, vpLastDuckPoint)
                                End If

                                If lastOversweepDurationSetOnEachItem > TimeSpan.Zero Then
                                    a += 1
                                    Dim vpLastVol As MediaVolumePoint = If(lastVolPoint, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.IntroDuckUpFinish, True))
                                    vpLastVol.IsAutoGenerated = True
                                    vpLastVol.Position = ToRange(duckStart + TimeSpan.FromSeconds(0.5), nextSeg.LogItem.EffectiveAbsoluteMediaStart, nextSeg.LogItem.EffectiveAbsoluteMediaEnd)
                                    vpLastVol.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                    segueItem.VolumeInstructionPoints.Insert(a, vpLastVol)
                                End If

                                ' Points are stored into the log item first, then instructions are
                                ' built from the same points.
                                Await segueItem.SetVolumePointsIntoLogItemAsync
                                segueItem.CreateVolumeInstructionsFromPoints()

                            End If

                        Else
                            'if no autotrim is occurring, then set the first point volume to 100%:
                            If segueItem.LogItem.HasLength = True AndAlso segueItem.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart) = False AndAlso segueItem.VolumeInstructionPoints IsNot Nothing Then
                                segueItem.VolumeInstructionPoints.Insert(0, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart, segueItem.LogItem.EffectiveAbsoluteMediaStart, 100.0F, MediaVolumePoint.PointTypeEnum.Start, True))
                                segueItem.VolumeInstructionPoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd, segueItem.LogItem.EffectiveAbsoluteMediaEnd, 100.0F, MediaVolumePoint.PointTypeEnum.[End], True))
                            End If
                            ' The anchors and any existing points are written back so the log item
                            ' matches the editor even when no sweeper is involved.
                            Await segueItem.SetVolumePointsIntoLogItemAsync
                            segueItem.CreateVolumeInstructionsFromPoints()
                        End If

                    Catch ex As Exception

                    Finally
                        segueItem.VolumeInstructionPointSemaphore.Release()
                    End Try

                    ' The sweeper state is consumed by this item, so the next item starts clean.
                    sweeperPresent = False
                    prevItemHadStartOffset = False
                End If

                'there is an item before this one.. lets fade it out:
                If i > 0 Then
                    nextSeg = segItems(i - 1)
                    If nextSeg.LogItem?.MediaItem IsNot Nothing AndAlso nextSeg.HasAnyEditedVolumeInstructionPointsByType(MediaVolumePoint.PointTypeEnum.[End]) = False Then  'dont do fades if we have edited fade out points

                        Await nextSeg.VolumeInstructionPointSemaphore.WaitAsync

                        Try
                            ' Missing anchors are added at general volume so the ending points
                            ' have a last point to insert before.
                            If nextSeg.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart) = False Then
                                nextSeg.VolumeInstructionPoints.Insert(0, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemStart, nextSeg.LogItem.EffectiveAbsoluteMediaStart, _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume, MediaVolumePoint.PointTypeEnum.Start, True))
                            End If
                            If nextSeg.HasVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd) = False Then
                                nextSeg.VolumeInstructionPoints.Add(New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd, nextSeg.LogItem.EffectiveAbsoluteMediaEnd, _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume, MediaVolumePoint.PointTypeEnum.[End], True))
                            End If

                            ' Earlier ending points are pulled out by key and reused below when
                            ' present.
                            Dim fadePreEndVol As MediaVolumePoint = nextSeg.RemoveVolumeInstructionPoint(91)
                            Dim fadePreStartVol As MediaVolumePoint = nextSeg.RemoveVolumeInstructionPoint(92)
                            Dim itemEndPoint As MediaVolumePoint = nextSeg.GetVolumePoint(MediaVolumePoint.ReferenceEnum.ItemEnd)

                            ' Without a fade-out, an automatic end point goes back to general
                            ' volume. This undoes a zero left by an earlier auto-trim.
                            If (itemEndPoint IsNot Nothing AndAlso itemEndPoint.IsAutoGenerated = True) And nextSeg.LogItem.HasFadeOut = False Then
                                itemEndPoint.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume
                            End If

                            Dim doAutoTrim As Boolean = False
                            Dim autoTrimRule As AutoTrimRulesEnum = Me._Log.StationSettings.AutoTrim.AutoTrimRules
                            ' Fading is considered only for Voice items. It is skipped when the
                            ' item has a fade-out, has edited end points, or follows a playlist
                            ' sweeper while recording.
                            Dim doFadeOut As Boolean = nextSeg.LogItem.ItemType = MyriadItemTypes.Voice

                            If nextSeg.HasAnyEditedVolumeInstructionPointsByType(MediaVolumePoint.PointTypeEnum.[End]) Then
                                doFadeOut = False
                            End If

                            If nextSeg.LogItem.HasFadeOut Then doFadeOut = False

                            If prevItemHadStartOffset = True AndAlso Status = StatusEnum.Recording AndAlso IsInRange(_RecordingSegueItemIndex, 0, SegueItems.Count - 1) Then doFadeOut = False

                            ' Each rule that triggers a trim also clears itemHasStartOffset, so
                            ' trimming wins over the smooth duck below. Manual never trims here.
                            If doFadeOut = True Then
                                Select Case autoTrimRule
                                    Case AutoTrimRulesEnum.Manual
                                        'default it to no autotrim - let them decide

                                    Case AutoTrimRulesEnum.Always
                                        'always do an autotrim
                                        doAutoTrim = True
                                        itemHasStartOffset = False

                                    Case AutoTrimRulesEnum.Fast
                                        If nextSeg.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.Fades Or nextSeg.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.SlowFade Then
                                            doAutoTrim = True
                                            itemHasStartOffset = False
                                        End If


                                    Case AutoTrimRulesEnum.Short
                                        If nextSeg.LogItem.ParentSectionHourMode = QaeModeEnum.OpenSegment Then
                                            doAutoTrim = True
                                            itemHasStartOffset = False
                                        End If

                                    Case AutoTrimRulesEnum.Smart
                                        If nextSeg.LogItem.ParentSectionHourMode = QaeModeEnum.OpenSegment And (nextSeg.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.Fades Or nextSeg.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.SlowFade) Then
                                            doAutoTrim = True
                                            itemHasStartOffset = False
                                        End If

                                    Case Else

                                End Select

                            End If

                            ' Smooth timing: the previous item ramps from general to ducked volume
                            ' over the 0.5s before its extro, and its last point stays ducked.
                            ' Insertion at Count-1 keeps both points ahead of the end anchor.
                            ' Example: an extro at 180s gives 179.5s general and 180s ducked.
                            If itemHasStartOffset = True Then
                                'apply smooth timing at the end of the item
                                Dim a As Integer = nextSeg.VolumeInstructionPoints.Count - 1

                                Dim b As Boolean = True
                                If Status = StatusEnum.Recording AndAlso IsInRange(_RecordingSegueItemIndex, 0, SegueItems.Count - 1) Then
                                    If SegueItems(_RecordingSegueItemIndex).HasStarted = True Then b = False
                                    doAutoTrim = False
                                End If


                                '91
                                Dim itemFadePreEnd As MediaVolumePoint = If(fadePreEndVol, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownBegin, b))
                                itemFadePreEnd.IsAutoGenerated = b
                                itemFadePreEnd.Position = nextSeg.LogItem.EffectiveAbsoluteExtro - TimeSpan.FromSeconds(0.5)
                                itemFadePreEnd.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                nextSeg.VolumeInstructionPoints.Insert(a, itemFadePreEnd)
                                a += 1

                                '92 - Item Fade Pre Extro
                                Dim itemFadePreStart As MediaVolumePoint = If(fadePreStartVol, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownFinish, b))
                                itemFadePreStart.IsAutoGenerated = b
                                itemFadePreStart.Position = nextSeg.LogItem.EffectiveAbsoluteExtro
                                itemFadePreStart.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.DuckedVolume
                                nextSeg.VolumeInstructionPoints.Insert(a, itemFadePreStart)

                                nextSeg.VolumeInstructionPoints.Last.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.DuckedVolume

                            ElseIf prevItemHadStartOffset = False OrElse (prevItemHadStartOffset = True AndAlso _Log.StationSettings.AutoTrim.GetFadePreVoiceLinksByItemType(nextSeg.LogItem.ItemType) = True) Then

                                ' Auto-trim fades from general volume to silence over
                                ' AudioNormalFadeDuration, starting GetFadePreOffset before the
                                ' extro. Example: extro 200s, offset 1s and duration 3s give
                                ' general volume at 199s and silence at 202s, clamped to the media
                                ' end.
                                If doAutoTrim = True Or nextSeg.LogItem.HasAutoTrim = True Then

                                    Dim autoTrimPoint As Integer = nextSeg.VolumeInstructionPoints.Count - 1

                                    Dim autoTrimPointFadePreEndVol As MediaVolumePoint = If(fadePreEndVol, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownBegin, True))
                                    autoTrimPointFadePreEndVol.IsAutoGenerated = True


                                    Dim t As TimeSpan = TimeSpan.Zero

                                    With _MyriadDatabaseBase.DatabaseSettings
                                        t = .PlayerVolumes.GetFadePreOffset(_Log.StationSettings.AutoTrim.AudioNormalFadeDuration, .PlayerVolumes.GeneralVolume, .PlayerVolumes.FadeFirePercent)


                                    End With
                                    autoTrimPointFadePreEndVol.Position = nextSeg.LogItem.EffectiveAbsoluteExtro - t
                                    autoTrimPointFadePreEndVol.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume
                                    nextSeg.VolumeInstructionPoints.Insert(autoTrimPoint, autoTrimPointFadePreEndVol)
                                    autoTrimPoint += 1

                                    Dim autoTrimPointFadePreStartVol As MediaVolumePoint = If(fadePreStartVol, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownFinish, True))
                                    autoTrimPointFadePreStartVol.IsAutoGenerated = True
                                    autoTrimPointFadePreStartVol.Position = autoTrimPointFadePreEndVol.Position + _Log.StationSettings.AutoTrim.AudioNormalFadeDuration
                                    autoTrimPointFadePreStartVol.Volume = 0
                                    If autoTrimPointFadePreStartVol.Position > nextSeg.LogItem.EffectiveAbsoluteMediaEnd Then autoTrimPointFadePreStartVol.Position = nextSeg.LogItem.EffectiveAbsoluteMediaEnd
                                    nextSeg.VolumeInstructionPoints.Insert(autoTrimPoint, autoTrimPointFadePreStartVol)

                                    nextSeg.VolumeInstructionPoints.Last.Volume = 0

                                End If

                            End If

                            ' The previous item's points are written back, and its instructions
                            ' rebuilt, whether or not any ending points were added.
                            Await nextSeg.SetVolumePointsIntoLogItemAsync
                            nextSeg.CreateVolumeInstructionsFromPoints()

                        Catch ex As Exception
                        Finally
                            nextSeg.VolumeInstructionPointSemaphore.Release()

                        End Try
                    End If
                    ' nextSeg is cleared so it is not mistaken for the current item later in the
                    ' iteration.
                    nextSeg = Nothing
                End If


                'do we need to remove trim out??
                If i = segItems.Count - 1 Then

                    'remove the fade out volume points
                    Dim itemUsePostVoiceLinks As Boolean = False
                    Dim autoTrimRule As AutoTrimRulesEnum = _Log.StationSettings.AutoTrim.AutoTrimRules


                    ' The same rule table as the fade step is used, limited to Voice items without
                    ' a fade-out.
                    If segueItem.LogItem.HasFadeOut = False And segueItem.LogItem.ItemType = MyriadItemTypes.Voice Then
                        Select Case autoTrimRule
                            Case AutoTrimRulesEnum.Manual
                                'default it to no autotrim - let them decide

                            Case AutoTrimRulesEnum.Always
                                'always do an autotrim
                                itemUsePostVoiceLinks = True

                            Case AutoTrimRulesEnum.Fast
                                If segueItem.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.Fades Or
                                    segueItem.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.SlowFade Then
                                    itemUsePostVoiceLinks = True
                                End If

                            Case AutoTrimRulesEnum.Short
                                If segueItem.LogItem.ParentSectionHourMode = QaeModeEnum.OpenSegment Then
                                    itemUsePostVoiceLinks = True
                                End If

                            Case AutoTrimRulesEnum.Smart
                                If segueItem.LogItem.ParentSectionHourMode = QaeModeEnum.OpenSegment And
                                    (segueItem.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.Fades Or
                                     segueItem.LogItem.MediaItem.Ending = MediaItem.MediaEndingEnum.SlowFade) Then
                                    itemUsePostVoiceLinks = True
                                End If

                            Case Else

                        End Select

                    End If

                    ' The final item's points are written back even when no trim applies.
                    Await segueItem.VolumeInstructionPointSemaphore.WaitAsync

                    Try
                        If itemUsePostVoiceLinks Then
                            Dim fadePreEndVol As MediaVolumePoint = segueItem.RemoveVolumeInstructionPoint(91)
                            Dim fadePreStartVol As MediaVolumePoint = segueItem.RemoveVolumeInstructionPoint(92)
                            Dim fadePreEndPoint As MediaVolumePoint = If(fadePreEndVol, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownBegin, True))
                            fadePreEndPoint.IsAutoGenerated = True
                            Dim t As TimeSpan = TimeSpan.Zero

                            With _MyriadDatabaseBase.DatabaseSettings
                                t = .PlayerVolumes.GetFadePreOffset(_Log.StationSettings.AutoTrim.AudioNormalFadeDuration, .PlayerVolumes.GeneralVolume, .PlayerVolumes.FadeFirePercent)


                            End With


                            ' The placement matches the auto-trim above: general volume at the
                            ' extro minus the fade-pre offset, then silence one fade duration
                            ' later, clamped to the media end.
                            fadePreEndPoint.Position = segueItem.LogItem.EffectiveAbsoluteExtro - t
                            fadePreEndPoint.Volume = _MyriadDatabaseBase.DatabaseSettings.PlayerVolumes.GeneralVolume
                            Dim volPointCount As Integer = segueItem.VolumeInstructionPoints.Count - 1
                            segueItem.VolumeInstructionPoints.Insert(volPointCount, fadePreEndPoint)
                            volPointCount += 1
                            Dim fadePreStartPoint As MediaVolumePoint = If(fadePreStartVol, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.EndingDuckDownFinish, True))
                            fadePreStartPoint.IsAutoGenerated = True
                            fadePreStartPoint.Position = fadePreEndPoint.Position + _Log.StationSettings.AutoTrim.AudioNormalFadeDuration
                            fadePreStartPoint.Volume = 0
                            If fadePreStartPoint.Position > segueItem.LogItem.EffectiveAbsoluteMediaEnd Then fadePreStartPoint.Position = segueItem.LogItem.EffectiveAbsoluteMediaEnd

                            segueItem.VolumeInstructionPoints.Insert(volPointCount, fadePreStartPoint)
                            segueItem.VolumeInstructionPoints.Last.Volume = 0
                        End If

                        Await segueItem.SetVolumePointsIntoLogItemAsync
                        segueItem.CreateVolumeInstructionsFromPoints()

                    Catch ex As Exception

                    Finally
                        segueItem.VolumeInstructionPointSemaphore.Release()
                    End Try

                End If

            End If

            ' Readings, announcements, interviews and notes show a nominal 1s length. Types not
            ' listed clear the extro tail, so a following sweeper gets no room over them.
            Select Case segueItem.LogItem.ItemType
                Case MyriadItemTypes.Song, MyriadItemTypes.Advert, MyriadItemTypes.Jingle, MyriadItemTypes.Voice, MyriadItemTypes.Playlist, MyriadItemTypes.Microphone, MyriadItemTypes.Sweeper, MyriadItemTypes.Complex, MyriadItemTypes.Liner, MyriadItemTypes.Promo, MyriadItemTypes.Trail
                    'use the displayLength

                Case MyriadItemTypes.Reading
                    segueItem.DisplayLength = TimeSpan.FromSeconds(1)

                Case MyriadItemTypes.Announcement, MyriadItemTypes.Interview, MyriadItemTypes.Note
                    segueItem.DisplayLength = TimeSpan.FromSeconds(1)

                Case Else
                    overSweeperTimeLeft = TimeSpan.Zero
            End Select

            ' An item right after a sweeper acts from its start, with a zero first action time.
            ' Otherwise it acts after its effective main length.
            If i > 0 AndAlso segItems(i - 1).IsSweeper = True Then
                segueItem.FirstActionTime = TimeSpan.Zero
            Else
                segueItem.FirstActionTime = segueItem.LogItem.GetEffectiveMainLength(False)
            End If

            ' The running start time is used, not the item's shifted start. A sweeper with zero
            ' effective length therefore has its extro at the running time, and the next item
            ' starts there too.
            segueItem.ExtroTimeInSegue = startTimeInSegue + effectiveMainLength
            startTimeInSegue += effectiveMainLength

            segueItem = Nothing

        Next

        ' These are raised only after a walk that did not throw, because an exception skips them
        ' on the way to the Finally.
        NotifyPropertyChanged(NameOf(HasEdits))
        NotifyPropertyChanged(NameOf(IsDeletable))
        Finally
        ' Clearing the flag here lets the next call run even if this pass failed.
        _UpdateSegueItemTimingsInProgress = False
        End Try

    End Function


End Class
