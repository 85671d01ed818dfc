' Works out which range of UTC hours the log view should show around a base log item sequence,
' reads the display items for that range from the current ILog, and hands them to the UI.
' DoReadAndUpdateLogDisplayWorkAsync does the reading and stores the result in
' CurrentSequenceLogDisplayItems. When asked, it passes the selection to SetLogViewItemsAsync,
' which runs SetLogViewItemsInvoked on the dispatcher thread. The log's hours-changed handler
' checks, under _CurrentSequenceLogDisplayItemsLock, whether the changed hours overlap the cached
' items, and only then calls RefreshDisplayAsync. The read needs a positive _NumberItemsToDisplay
' and a _BaseLogItemSequence, which it seeds from the current hour when nothing has been shown
' yet.
#Region " Imports "

Imports System.Threading
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.WPFExtensions
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.LogSupport
Imports GaldeLio.MyriadDatabaseCore5.LogSupport.FromLogExtensions
Imports GaldeLio.MyriadPlayoutCore5.LogItemUtil
Imports GongSolutions.Wpf.DragDrop

#End Region

Partial Public Class LogView
    Inherits System.Windows.Controls.UserControl

#Region " Events "

#End Region

#Region " Properties "

#End Region

#Region " Methods "

#Region " Log Display Methods "


    ''' <summary>
    ''' Read the log items and update display Async.
    ''' </summary>
    ''' <param name="restartNotification"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>

    Public Async Function DoReadAndUpdateLogDisplayWorkAsync(itemSelection As PreserveLogViewSelection, updateDisplay As Boolean, restartNotification As RestartNotificationEnum, silentMode As Boolean) As Task(Of Boolean)

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"stationId:{StationId}, itemSelection:{itemSelection.ToString}")

        ' Works on a local copy, so the reads below, which span several awaits, all use the same
        ' log object even if _Log is replaced in the meantime.
        Dim currentLog As ILog = Me._Log

        If currentLog Is Nothing Then

            ___BRDebug.ExitMethod2(DebugMode.Normal, "No log object")

            Return False

        End If

        ' Exit if we can't get the display hours.

        If Me._NumberItemsToDisplay <= 0 Then
            ' A count of zero or less means the count has not been worked out yet; without a
            ' positive count the offsets below would be zero or negative, so the method gives up
            ' and returns False.
            If Not Me.RecalculateLogItemDisplayCount() Then

                ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed to recalculate log item display count")

                Return False
            End If

        End If

        ' Stop any existing refresh tasks that are still running.

        If Me._RefreshDisplayTask IsNot Nothing AndAlso Not Me._RefreshDisplayTask.IsCompleted Then

            If Me._RefreshDisplayCancelSource IsNot Nothing Then

                ' Only the token is signalled; the old task is not awaited, so it may still be
                ' finishing while this read starts.
                Me._RefreshDisplayCancelSource.Cancel()
                Me._RefreshDisplayCancelSource = Nothing

            End If

            Me._RefreshDisplayTask = Nothing

        End If

        ' Get the first UTC hour to display.

        Dim newFirstHourUtc As DateTime = Me._FirstHourUtc
        Dim newLastHourUtc As DateTime = Me._LastHourUtc
        Dim firstOffset As Integer

        ' Nothing here is the default DateTime, so the base sequence is seeded from the current
        ' UTC hour, at its hour start index, only when no first hour is set and no base has been
        ' chosen.
        If newFirstHourUtc = Nothing AndAlso Me._BaseLogItemSequence.SequenceBase = 0 Then
            Me._BaseLogItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow), MyriadLog.HourStartIndex)
        End If

        ' With N items to display, the window reaches back N items and forward 2N+1 items from the
        ' base; if no item is found, the fallbacks are N hours back and 3N hours forward. With N =
        ' 10 and a base at 12:00, that gives 02:00 and 18:00 the next day.
        firstOffset = Me._NumberItemsToDisplay

        Dim lastBackwardOffset As Integer = Me._NumberItemsToDisplay * 3

        Dim utcDateTime As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(Me._BaseLogItemSequence.SequenceBase)

        Dim waitCursor As WaitCursor = Nothing

        ' Remote mode shows a wait cursor during the reads; the Finally below disposes it whether
        ' or not they throw.
        If Me.RemoteMode Then
            waitCursor = New WaitCursor
        End If

        Try

        ' Wait for the update to finish.

        If Me._Qae IsNot Nothing AndAlso Me._Qae.GetUpdatingLogItemTimingStatus <> UpdatingLogItemTimingStatusEnum.Inactive Then

            ___BRDebug.Append("Waiting for QAETiming Update to complete")

            Try
                ' Waits at most 1.5 seconds for the timing update to go inactive; the result and
                ' any exception are only logged, so the read goes ahead even after a timeout.
                Dim result As Boolean = Me._Qae.UpdateLogTimingInactiveResetEvent.Wait(1500)

                ___BRDebug.Append($"Finished waiting for QAETiming Update to complete, result: {result}")

            Catch ex As Exception

                ___BRDebug.Append($"Finished Waiting for QAETiming Update to complete with {ex.Message}")

            End Try

        End If

        If currentLog Is Nothing Then

            ___BRDebug.ExitMethod2(DebugMode.Normal, "")

            Return False

        End If

        Dim firstItemIndex = Await currentLog.ReadNearestItemSequenceBaseByOffsetAsync(Me._BaseLogItemSequence, -1 * Me._NumberItemsToDisplay, -1 * firstOffset)
        ' Zero means no nearest item was found, so the first hour falls back to firstOffset hours
        ' before the base hour.
        If firstItemIndex = 0 Then
            newFirstHourUtc = utcDateTime.AddHours(-1 * firstOffset)
        Else
            newFirstHourUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(firstItemIndex)
        End If

        Dim baseSequence As LogItemSequence = Me._BaseLogItemSequence

        ' An index of zero names the hour as a whole, so the forward search starts from that
        ' hour's last index instead.
        If baseSequence.SequenceIndex = 0 Then

            baseSequence = MyriadLog.GetSequencesLastIndex(baseSequence.SequenceBase)

        End If

        Dim lastItemIndex As Integer = Await currentLog.ReadNearestItemSequenceBaseByOffsetAsync(baseSequence, Me._NumberItemsToDisplay * 2 + 1, lastBackwardOffset)
        If lastItemIndex = 0 Then
            newLastHourUtc = utcDateTime.AddHours(lastBackwardOffset)
        Else
            newLastHourUtc = LogItemSequence.GetUtcDateTimeFromSequenceBase(lastItemIndex)
        End If

        Finally

        ' Dispose the cursor 

        If waitCursor IsNot Nothing Then
            waitCursor.Dispose()
            waitCursor = Nothing
        End If

        End Try

        ' The new range is set through the properties, then turned back into sequence bases to
        ' bound the read of display items.
        Me.FirstHourUtc = newFirstHourUtc
        Me.LastHourUtc = newLastHourUtc

        Dim firstHourSequenceBase As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(Me._FirstHourUtc)
        Dim lastHourSequenceBase As Integer = LogItemSequence.GetSequenceBaseFromUtcDateTime(Me._LastHourUtc)

        Dim displayItems = Await currentLog.ReadDisplayItemsForHoursAsync(firstHourSequenceBase, lastHourSequenceBase, True, silentMode)

        Me.CurrentSequenceLogDisplayItems = displayItems

        ' Without updateDisplay the items are only cached and the view keeps its current contents.
        If updateDisplay Then

            ___BRDebug.Append($"Calling SetLogViewItemsAsync (StationId:{StationId})", DebugMode.Maximum)

            Await Me.SetLogViewItemsAsync(itemSelection)

            ___BRDebug.Append($"Completed SetLogViewItemsAsync (StationId:{StationId})", DebugMode.Maximum)

        End If

        ' Instant restarts database notification with False and Delayed with True; any other value
        ' leaves notification untouched.
        Select Case restartNotification

            Case RestartNotificationEnum.Instant

                Me.RestartDatabaseNotification(False)


            Case RestartNotificationEnum.Delayed

                Me.RestartDatabaseNotification(True)

        End Select

        ___BRDebug.ExitMethod2(DebugMode.Normal, $"Success - stationId:{StationId}, itemSelection:{itemSelection.ToString}")

        Return True

    End Function

    Private Async Function SetLogViewItemsAsync(itemSelection As PreserveLogViewSelection) As Task

        ' If the _Log_HoursChanged does not run on the UI hread, then
        ' things starts locking up.
        ' Occurs when the hours change (log item approaches "now")
        ' and the log view is zoomed to fit and is following the last click on a log item (QAETiming).

        Try

            ' Off the UI thread the work is queued on the dispatcher and awaited, so callers
            ' resume only after the view has been set.
            If Not Me.Dispatcher.CheckAccess Then

                Await Me.Dispatcher.InvokeAsync(Sub() Me.SetLogViewItemsInvoked(itemSelection))

            Else
                Me.SetLogViewItemsInvoked(itemSelection)
            End If


        Catch ex As Exception

            ___BRDebug.Append($"SetLogViewItemsAsync failed (StationId:{StationId}): {ex.Message}")
            ' Rethrows after logging so the awaiting caller still sees the failure.
            Throw

        End Try

    End Function

    '' Fires when the hours have been changed (Unhide/Insert/paste etc).

    Private Async Sub _Log_HoursChangedEvent(sender As ILog, startHourUtc As Date, endHourUtc As Date, changeType As ILog.HoursChangeTypeEnum) Handles _Log.HoursChangedEvent

        ' Being an Async Sub, the handler returns to the event raiser at its first await, so the
        ' raiser does not wait for the refresh.
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"startHourUtc:{startHourUtc}, endHourUtc:{endHourUtc}, changeType:{changeType.ToString}")

        ' We need to determine if this affects us.

        Select Case changeType

            Case ILog.HoursChangeTypeEnum.Deleted,
                 ILog.HoursChangeTypeEnum.Transferred,
                 ILog.HoursChangeTypeEnum.Hidden,
                 ILog.HoursChangeTypeEnum.Inserted_Blank,
                 ILog.HoursChangeTypeEnum.Inserted_Copied,
                 ILog.HoursChangeTypeEnum.JoinHour,
                 ILog.HoursChangeTypeEnum.Unhidden

                ' Are we displaying the changed hour?

                SyncLock _CurrentSequenceLogDisplayItemsLock

                    ' A missing or empty cache skips the overlap test and refreshes anyway.
                    If _CurrentSequenceLogDisplayItems IsNot Nothing Then

                        Dim logItemCollection As LogItems = _CurrentSequenceLogDisplayItems

                        If logItemCollection.Count > 0 Then

                            ' Skips only when the changed range lies wholly outside the cached
                            ' items. With items cached from 10:00 to 14:00, a change from 15:00 to
                            ' 16:00 returns here, while a change from 09:00 to 10:00 touches the
                            ' first hour and refreshes. Returning inside SyncLock still releases
                            ' the lock.
                            If endHourUtc < logItemCollection.First.SequenceBaseDateTimeUtc OrElse startHourUtc > logItemCollection.Last.SequenceBaseDateTimeUtc Then

                                ___BRDebug.ExitMethod2(DebugMode.Normal, $"hour not in display cache: first:{logItemCollection.First.SequenceBaseDateTimeUtc}-{logItemCollection.Last.SequenceBaseDateTimeUtc}")

                                Return

                            End If


                        End If

                    End If

                End SyncLock

                ' This hour is displayed, update the display.

                Await Me.RefreshDisplayAsync()

            ' Other change types do not affect the display and go straight to the exit log.
            Case Else


        End Select

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

    End Sub

#End Region

#End Region

#Region " IDragSource Interface Methods "


#End Region

End Class
