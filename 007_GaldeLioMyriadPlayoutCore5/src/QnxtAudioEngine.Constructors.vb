#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports "

Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayoutCore5.Qae
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadCore5
Imports GaldeLio.Directory5
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports System.ComponentModel
Imports Prism.Commands
Imports Prism.Events
Imports Prism.Mvvm
Imports System.Timers
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading.Tasks
Imports System.Collections.Concurrent

#End Region

Partial Public Class QnxtAudioEngine
    Inherits QaeBase

#Region " Constructors "

    ''' <summary>
    ''' Construction starts from an empty engine, with the state reset to Neutral and all active
    ''' and completing items cleared.
    ''' </summary>
    Public Sub New()
        ClearActiveItems(True, True)
    End Sub

    Public Sub New(ByVal isSegEditMode As Boolean)
        MyBase.New(isSegEditMode)
        ClearActiveItems(True, True)
    End Sub

#End Region

#Region " Events and Event Handlers "

    Private Sub RemoveAutoFadeAndRestoreDropped(ByVal startSequence As LogItemSequence, silentMode As Boolean)

        If _MyriadDatabase Is Nothing Then
            Exit Sub
        End If

        Dim myriadDb As MyriadDatabase = TryCast(_MyriadDatabase, MyriadDatabase)
        If myriadDb Is Nothing Then
            ___BRDebug.ExitMethod("Not a full Myriad DB object")
            Exit Sub
        End If

        If FullLog Is Nothing Then
            ___BRDebug.ExitMethod("Not a full Myriad Log object")
            Exit Sub
        End If

        ' Only the controlling on-air control writes these resets, so the engines that are not
        ' in control leave the log rows alone.
        If _OnAirControl IsNot Nothing AndAlso _OnAirControl.IsController Then

            'Get all items that have a status or item type of drop
            Dim items As LogItems = _Log.ReadItems(startSequence, MyriadLog.GetSequencesLastIndex(startSequence), LogItem.AdditionalInfoEnum.None, "", silentMode)

            If items IsNot Nothing AndAlso items.Count <> 0 Then

                ' This finds the first item that is neither TimeOfDay nor ControlStart, so
                ' that leading markers are not reset.
                Dim firstItemindex As Short
                ' If every item is TimeOfDay or ControlStart, the loop ends with
                ' firstItemindex equal to items.Count, so the reset loop below runs zero
                ' times.
                For firstItemindex = 0 To CShort(items.Count - 1)
                    With items(firstItemindex)
                        If .ItemType <> MyriadItemTypes.TimeOfDay And
                           .ItemType <> MyriadItemTypes.ControlStart Then
                            Exit For
                        End If
                    End With
                Next

                Try
                    Using sqlConnection As SqlConnection = myriadDb.GetNewDbConnection(False)

                        Dim itemIndex As Short
                        For itemIndex = firstItemindex To CShort(items.Count - 1)
                            With items(itemIndex)
                                If .ItemType = MyriadItemTypes.TimeOfDay Or
                                   .ItemType = MyriadItemTypes.ControlStart Then
                                    Exit For
                                End If

                                'Check to see if any info stored in the log that 
                                'needs to be reset (autofade and Play markers) indicating the
                                'item is not yet played
                                Dim resetRequired As Boolean = False
                                If (.ItemStatus And LogItemStatusEnum.Dropped) <> 0 Then
                                    resetRequired = True
                                End If

                                If .AutoTrimMode <> LogItem.AutoTrimModeEnum.TrimNull Then
                                    resetRequired = True
                                End If
                                If .PlayingLocation <> 0 Then
                                    resetRequired = True
                                End If

                                ' AutoTrimMode and AutoTrim are written as NULL, and only the
                                ' Dropped bit is cleared from ItemStatus. Every other status
                                ' bit is written back unchanged.
                                If resetRequired Then
                                    'reset all these flags
                                    Dim commandText As String = "UPDATE [" & FullLog.TableName & "] " &
                                     " SET [AutoTrimMode]=@autoTrimMode,AutoTrim=@autoTrim,ItemStatus=@itemStatus,LastModifiedDateUtc=GETUTCDATE()"

                                    'ensure we reset the dropped status
                                    Dim itemStatus As LogItemStatusEnum = (.ItemStatus And Not LogItemStatusEnum.Dropped)

                                    'If item is marked as playing somewhere and is not in this QAE
                                    'then reset its PlayingLocation to 0
                                    Dim resetPlayingLocation As Boolean = False
                                    ' An item still loaded in this engine keeps its
                                    ' PlayingLocation. Only a location left by an item this
                                    ' engine no longer holds is cleared.
                                    If .PlayingLocation <> 0 AndAlso Not IsLogReferenceInQae(.Reference) Then
                                        resetPlayingLocation = True
                                    End If

                                    If resetPlayingLocation Then
                                        commandText &= ",PlayingLocation=@playingLocation"
                                    End If
                                    commandText &= " WHERE [Reference]=@Reference"

                                    Using sqlCommand As SqlCommand = New SqlCommand(commandText, sqlConnection)
                                        sqlCommand.Parameters.Add("@autoTrimMode", SqlDbType.Int).Value = DBNull.Value
                                        sqlCommand.Parameters.Add("@autoTrim", SqlDbType.Float).Value = DBNull.Value
                                        sqlCommand.Parameters.Add("@itemStatus", SqlDbType.Int).Value = itemStatus

                                        If resetPlayingLocation Then
                                            sqlCommand.Parameters.Add("@playingLocation", SqlDbType.Int).Value = 0
                                        End If

                                        sqlCommand.Parameters.Add("@Reference", SqlDbType.Int).Value = .Reference
                                        ' A failed update for one item is reported and the
                                        ' loop moves on to the next item. Only failures
                                        ' outside the per-item commands reach the outer
                                        ' handler.
                                        Try
                                            sqlCommand.ExecuteNonQuery()
                                        Catch ex As SqlException
                                            ReportError(String.Format("Resetting the AutoFade and Status information for Log Item '{0}'",
                                                                      .Reference),
                                                        ex,
                                                        silentMode)
                                        Catch ex As Exception
                                            ReportError(String.Format("Resetting the AutoFade and Status information for Log Item '{0}'",
                                                                      .Reference),
                                                        ex,
                                                        silentMode)
                                        End Try
                                    End Using
                                End If
                            End With
                        Next
                        sqlConnection.Close()
                    End Using
                Catch ex As Exception
                    ' This report ignores silentMode and always passes False.
                    ReportError(String.Format("opening a connection to the Myriad Database to reset AutoFade and Play markers {0}", ex.ToString), ex, False)
                End Try
            End If
        End If

    End Sub

    Friend Sub ClearActiveItems(ByVal resetState As Boolean, ByVal clearNonRunningItems As Boolean)
        'important that we play nice when ending simulation or stopping playout
        'remove all relevant connections or file pointers

        Try
            'Before we Kill all the items, make sure we log this and do any other neccessary clean-up
            Dim activeItems As List(Of QaeBaseItem) = Nothing
            ' This works on a copy of the active items. Any exception inside the loop is
            ' swallowed and skips the rest of the items.
            activeItems = _ActiveItems?.GetAllItems

            If activeItems IsNot Nothing Then
                For Each qaeItem As QaeBaseItem In activeItems
                    If qaeItem IsNot Nothing Then

                        With qaeItem
                            ' Each item is prepared before it is closed. Closing happens only
                            ' when clearNonRunningItems is True, but the playing-state reset
                            ' and completed work below always run.
                            .PrepareForQaeShutdown()

                            'Now close the item
                            If clearNonRunningItems Then
                                .Close(MediaListPlayer.CloseItemLevelEnum.LogItemPlayer)
                            End If

                            'This is needed to ensure that the Log Shows the Correct Status of each logItem
                            'Because we are closing before the Log Item can be properly Marked as OFF Air,
                            'the logItem may still have a playing state, If this is the case, we need to change the PlayingState to NOTPLAYED
                            'so that Database backups do not incorrecly Think that Log item is still On Air
                            If qaeItem.LogItem.PlayingState <> LogItemPlayingStateEnum.NotPlayed Then
                                ' The returned task is not awaited, so shutdown goes on
                                ' without waiting for the playing-state update to finish.
                                UpdateQaeItemPlayingStateAsync(qaeItem, LogItemPlayingStateEnum.NotPlayed, True).ConfigureAwait(False)
                            End If

                            .DoCompletedWork()
                        End With
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        'Now to finish cleaning up any leftover or orphaned logItems, we need to additionally iterate through the completing items
        Dim completingItems As List(Of QaeBaseItem) = Nothing
        ' The completing items are copied before the collections are cleared, so they can
        ' still be queued as done after the clear. If _CompletingItems is Nothing, the catch
        ' leaves the copy as Nothing and nothing is queued.
        Try
            completingItems = _CompletingItems.GetAllItems
        Catch ex As Exception
        End Try

        _ActiveItems?.ClearAll()
        _CompletingItems?.ClearAll()

        ' Completing items go through the normal done checks, so only items that were on air
        ' and not already marked are queued.
        completingItems?.ForEach(Sub(item) AddToMarkItemsDoneList(item))

        ' The next timed item is always cleared. The mode, hour and show details are reset
        ' only when resetState is True.
        If _QaeState IsNot Nothing Then
            With _QaeState
                .NextTimeItemDateTimeUtc = DateTime.MinValue
                .NextTimeItemSequence = Nothing
                .NextTimeItemType = QaeState.NextTimeItemTypeEnum.None

                If resetState Then
                    SetStateMode(DbCoreShared.QaeModeEnum.Neutral)
                    With _QaeState
                        .CurrentHourDateTimeUtc = Nothing
                        ClearQaeStateMainItem()
                        .BaseTimeRemain = Nothing
                        .BaseTimeToNextStop = Nothing


                        .CurrentHourShowReference = ""
                        .CurrentHourShowTitle = ""
                    End With
                End If
            End With
        End If
    End Sub

    Private Sub UpdateQaeItemAutomaticOffsets(ByVal newQaeItem As QaeBaseItem, ByVal sweptQaeItem As QaeBaseItem)

        Dim playFirst As Boolean = False
        Dim sweeperSweepResult As MyriadLog.GetSweeperImpactResult = Nothing
        If newQaeItem?.LogItem?.MediaItem IsNot Nothing Then
            Dim sweptQaeItemMediaItem As MediaItem
            If TypeOf sweptQaeItem Is QaeSplitItem Then
                sweptQaeItemMediaItem = _
                    New MediaItem(0, _
                                  sweptQaeItem.LogItem.ItemTitle, _
                                  sweptQaeItem.LogItem.EffectiveMainLength) _
                    With {.ContentExists = MediaItem.ContentExistsEnum.DiskFile Or MediaItem.ContentExistsEnum.AudioLength}
                sweptQaeItemMediaItem.Extro.Start = sweptQaeItem.LogItem.EffectiveMainLength
            Else
                If sweptQaeItem?.LogItem?.MediaItem IsNot Nothing Then
                    ' The resolved media may differ from the log item's own media. If nothing
                    ' resolves, the log item's media is used.
                    sweptQaeItemMediaItem = ResolveActualMediaToPlay(sweptQaeItem?.LogItem?.MediaItem, sweptQaeItem?.LogItem.EstimatedEndUtc, (sweptQaeItem?.LogItem.SequenceIndex).Value).ItemToPlay
                    If sweptQaeItemMediaItem Is Nothing Then
                        sweptQaeItemMediaItem = sweptQaeItem.LogItem.MediaItem
                    End If
                Else
                    ' With no media on the swept item, no offsets change and
                    ' PlayAtSweeperVolume is left as it is.
                    Exit Sub
                End If
            End If

            'ignore the reverse manual overlap... 
            '       where we assume manual offset is for sweeper times brought back early
            If sweptQaeItem.LogItem.StartOffset IsNot Nothing Then
                If sweptQaeItem.LogItem.StartOffset < TimeSpan.Zero Then
                    'Reverse Manual Overlap... don't calculate anything
                Else
                    playFirst = True
                End If
            ElseIf _Log.StationSettings.Qae.SweeperPosition = StationSettings.SweeperPositionEnum.PlayFirstSweeper Then
                playFirst = True
            ElseIf Not newQaeItem.LogItem.MediaItem.Intro.HasLength Then
                'Cannot automatic offset if the item we are sweeping under
                '   does not have an intro
                playFirst = True

            Else
                'Check for normal sweeper conditions 
                Dim newItemTiming As New LogItemTiming.MediaItemTimingClass(newQaeItem.LogItem.MediaItem)
                Dim sweptItemTiming As New LogItemTiming.MediaItemTimingClass(sweptQaeItemMediaItem)

                sweeperSweepResult = MyriadLog.GetSweeperImpact(TimeSpan.Zero, newItemTiming, sweptItemTiming)
                If sweeperSweepResult IsNot Nothing Then
                    Select Case sweeperSweepResult.SweeperStyle
                        Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.NoImpact
                            playFirst = True

                        ' Other sweeper styles leave playFirst False, which sends the timing
                        ' through the tail or lead-in choice below.
                        Case MyriadLog.GetSweeperImpactResult.SweeperStyleEnum.Overswept
                            'we can sweep with the sweeper, but we will cut into the extro 
                            '   of the previous main-vocal. 
                            'We need to figure what how much the oversweep is and move that 
                            '   much under the lead-in 
                            sweptQaeItem.LogItem.ExtroOffset = TimeSpan.Zero - (sweeperSweepResult.SweeperOversweepDuration)
                            playFirst = True
                    End Select
                ElseIf newQaeItem.LogItem.MediaItem.Intro.Length >= sweptQaeItem.LogItem.OriginalEffectiveMainLength Then
                    'The entire item is shorter than the swept item's main
                    'No further calculations (overlaps, oversweeps, will occur)
                ElseIf newQaeItem.LogItem.MediaItem.HasIntroStart Then
                    'The new item has an intro start... so we can sweep earlier
                    playFirst = True

                Else
                    playFirst = True
                    ' For example, an intro ending at 12 s in media starting at 0.5 s gives an
                    ' ExtroOffset of -11.5 s.
                    sweptQaeItem.LogItem.ExtroOffset = TimeSpan.FromSeconds((newQaeItem.LogItem.MediaItem.Intro.End - newQaeItem.LogItem.MediaItem.MediaLength.Start).TotalSeconds * -1)
                End If
            End If


            'Now we need to set the appropriate time stamps for this content.

            'a) If the start Offset is already < 0
            If sweptQaeItem.LogItem.StartOffset IsNot Nothing AndAlso (sweptQaeItem.LogItem.StartOffset < TimeSpan.Zero) Then
                'set PlayFirst:=True
                newQaeItem.SecondaryPlayFirst = True
                newQaeItem.SecondaryStartOffset = TimeSpan.Zero - sweptQaeItem.LogItem.EffectiveMainLength

                'b) If the start Offset is set
            ElseIf sweptQaeItem.LogItem.StartOffset IsNot Nothing Then
                'set PlayFirst:=False)
                'set Secondary Start Offset to EffectiveAbsoluteStart + StartOffset
                newQaeItem.SecondaryPlayFirst = False
                ' For example, an absolute media start of 0.4 s plus a StartOffset of 3 s
                ' gives a SecondaryStartOffset of 3.4 s.
                newQaeItem.SecondaryStartOffset = (newQaeItem.LogItem.EffectiveAbsoluteMediaStart + sweptQaeItem.LogItem.StartOffset).Value

            Else '(.StartOffset Is Nothing)
                'set SecondaryStartOffset 
                'set SecondaryPlayFirst:= True
                sweptQaeItem.PlayAtSweeperVolume = True

                If playFirst Then
                    newQaeItem.SecondaryPlayFirst = True

                    If _Log.StationSettings.Qae.SweeperPosition = StationSettings.SweeperPositionEnum.PlayFirstSweeper Then
                        'This should be sweeper Lead-in play marker - (sweeper Lead-in start listen - sweeper Lead-Out start listen)
                        '   ie   negative sweeper lead-in... so the sweeper lead-in will start listen before the start of the (c) item

                        If sweptQaeItemMediaItem IsNot Nothing Then
                            ' For example, an extro at 170 s in media starting at 2 s gives
                            ' -168 s.
                            newQaeItem.SecondaryStartOffset = TimeSpan.Zero - (sweptQaeItemMediaItem.Extro.Start - sweptQaeItemMediaItem.MediaLength.Start)
                        Else
                            'This guarantees that the sweeper lead-in bar will start listen before the logitem
                            newQaeItem.SecondaryStartOffset = TimeSpan.Zero - sweptQaeItem.LogItem.OriginalEffectiveMainLength
                        End If
                    Else
                        If sweptQaeItemMediaItem IsNot Nothing Then
                            If sweeperSweepResult IsNot Nothing Then
                                ' SweeperImpact exists only when GetSweeperImpact ran and
                                ' returned a result, so it is used in preference to the intro
                                ' and extro arithmetic.
                                newQaeItem.SecondaryStartOffset = (TimeSpan.Zero - sweeperSweepResult.SweeperImpact)
                            Else
                                newQaeItem.SecondaryStartOffset = newQaeItem.LogItem.MediaItem.Intro.End - (sweptQaeItemMediaItem.Extro.Start - sweptQaeItemMediaItem.MediaLength.Start)
                            End If
                        Else
                            newQaeItem.SecondaryStartOffset = (newQaeItem.LogItem.MediaItem.Intro.End - sweptQaeItem.LogItem.OriginalEffectiveMainLength)
                        End If
                    End If


                Else
                    Dim sweeperPosition As StationSettings.SweeperPositionEnum = _Log.StationSettings.Qae.SweeperPosition

                    ' With SelectRandom, each call picks tail or lead-in with equal odds.
                    If sweeperPosition = StationSettings.SweeperPositionEnum.SelectRandom Then
                        Dim rcount As New Random
                        If rcount.Next(2) = 0 Then
                            sweeperPosition = StationSettings.SweeperPositionEnum.TailSweeper
                        Else
                            sweeperPosition = StationSettings.SweeperPositionEnum.LeadInSweeper
                        End If
                    End If

                    ' Any other position leaves SecondaryStartOffset as it was.
                    Select Case sweeperPosition
                        Case StationSettings.SweeperPositionEnum.TailSweeper
                            'the analyser/editor should not allow the extro play marker start offset
                            '   to be negative... so we don't need to consider that as an option

                            If sweptQaeItemMediaItem IsNot Nothing Then
                                ' For example, an intro ending at 8 s against an extro 180 s
                                ' into the media gives -172 s.
                                newQaeItem.SecondaryStartOffset = (newQaeItem.LogItem.MediaItem.Intro.End - (sweptQaeItemMediaItem.Extro.Start - sweptQaeItemMediaItem.MediaLength.Start))
                            Else
                                newQaeItem.SecondaryStartOffset = (newQaeItem.LogItem.MediaItem.Intro.End - sweptQaeItem.LogItem.EffectiveAbsoluteExtro)
                            End If

                        Case StationSettings.SweeperPositionEnum.LeadInSweeper
                            ' The lead-in position starts the secondary play at the new item's
                            ' intro start, with no reference to the swept item's timing.
                            newQaeItem.SecondaryStartOffset = newQaeItem.LogItem.MediaItem.Intro.Start

                    End Select

                End If
            End If
        End If
    End Sub

    Public ReadOnly Property PreCueCommand As DelegateCommand
        Get
            Return _PreCueCommand
        End Get
    End Property

    Private Sub _DatabaseNotification_NotificationTriggered(sender As SqlNotification, e As System.Data.SqlClient.SqlNotificationEventArgs)
        ' Any database notification schedules a refresh of the active items.
        RefreshActiveItemsDelayAsync(True)
    End Sub

#End Region

#Region " Public Methods "


    Private Function AddToMarkItemsDoneList(ByVal item As QaeBaseItem) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        'Now mark this item as Marked + Queue it for Update on the DB
        If SegEditMode Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "PreviewOnly Mode")
            Return False
        End If

        ' Items with no log item or with a Reference of zero or less cannot be written back,
        ' so they are rejected before being marked done.
        If item Is Nothing OrElse item.LogItem Is Nothing OrElse item.LogItem.Reference <= 0 Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Invalid qaeItem")
            Return False
        End If

        If item.IsMarkedAsDone Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Already marked as done")
            Return False
        End If

        ' The done flag is set before the queue, on-air and waiting-for-go checks, so an item
        ' turned away by any of those is still flagged done and is never offered again.
        item.IsMarkedAsDone = True

        If _MarkDoneQueue Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "MarkDoneQueue is empty, shutting down?")
            Return False
        End If

        If Not item.HasEverBeenOnAir Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Was never on air")
            Return False
        End If

        'Note that dummy qae items (waitingForgo etc) will not be queued
        If TypeOf item Is QaeWaitingForGoItem Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Dummy item, so no work to do")
            Return False
        End If

        SyncLock _AddToMarkDoneQueueLock
            'make sure we update these item properties for db tracking

            Dim EnteringMessage As String = String.Format("item: '{0}'", item.ToString)
            ___BRDebug.Append(EnteringMessage, DebugMode.Normal, DebugIndent.None)

            Try

                'start the timer to process the items in the queue
                If _MarkDoneTimer Is Nothing Then
                    _MarkDoneTimer = New System.Timers.Timer(MARK_DONE_TIMER_DELAY_MSEC) With {.AutoReset = False}
                    AddHandler _MarkDoneTimer.Elapsed, AddressOf MarkDoneTimerElapsed
                Else
                    ' The timer never repeats on its own. Each new item stops and restarts it,
                    ' so the queue is processed MARK_DONE_TIMER_DELAY_MSEC after the last item
                    ' was added, not after the first.
                    _MarkDoneTimer.Stop()
                End If
            Catch ex As Exception

            End Try

            'Only add this item to the list if it is not already there.
            Dim oldQaeItems() As QAE_MARK_ITEM_DONE = _MarkDoneQueue.ToArray
            ' The duplicate check runs on a snapshot of the queue, by log item Reference,
            ' inside the lock, so two callers cannot both queue the same item.
            If oldQaeItems IsNot Nothing AndAlso oldQaeItems.Count > 0 _
                    AndAlso oldQaeItems.Any(Function(oldQaeItem) oldQaeItem.logItem.Reference = item.LogItem.Reference) Then
                _MarkDoneTimer?.Start()
                ___BRDebug.ExitMethod2(DebugMode.Normal, "already in Queue to be marked as done")
                Return False
            End If

            'order is important here so do not change
            With item
                ' PlayedDateTime is stored in local time, taken from the UTC start of the
                ' item.
                .LogItem.PlayedDateTime = .StartDateTimeUtc.ToLocalTime
                .LogItem.PlayedLocation = SharedSettings.LocationId
                .LogItem.PlayedLength = .FinalPlayedLength
                .LogItem.PlayingState = LogItemPlayingStateEnum.NotPlayed
            End With

            'now add the item to the MarkDone Queue
            Dim markDoneItem As QAE_MARK_ITEM_DONE = New QAE_MARK_ITEM_DONE
            markDoneItem.logItem = item.LogItem

            Try
                ' The interval is set back to the default only when the queue is empty, so an
                ' interval already set for a pending batch is kept while items are still
                ' waiting.
                If _MarkDoneQueue.IsEmpty Then _MarkDoneTimer.Interval = MARK_DONE_TIMER_DELAY_MSEC
                _MarkDoneQueue.Enqueue(markDoneItem)

                _MarkDoneTimer.Start()

            Catch ex As Exception

            End Try


        End SyncLock

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        Return True

    End Function

#End Region

#Region " Private Subs & Functions "

    ''' <summary>
    ''' The marked as done list and DB update for an item is processed on a background thread.
    ''' When the item has been marked as Done, it needs to be sent to the background for processing.
    ''' This is done via a queue.
    ''' </summary>
    ''' <remarks></remarks>
    Private _AddToMarkDoneQueueLock As New Object

#End Region

#Region " Misc commands "

    Private _IsHandlingGoPressed As Boolean = False

#End Region
#Region " Marked Done Timer "

    ''' <summary>
    ''' The queue of items waiting to be processed to the Marked as Done list
    ''' </summary>
    ''' <remarks></remarks>
    Private _MarkDoneQueue As New ConcurrentQueue(Of QAE_MARK_ITEM_DONE)


    ''' <summary>
    ''' The semaphore used to ensure we do not process the Marked Done queue more than once simultaneously
    ''' </summary>
    ''' <remarks></remarks>
    Private _ProcessingMarkedDoneSemaphone As New SemaphoreSlim(1)

#End Region
End Class
