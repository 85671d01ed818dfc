Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadDatabaseCore5.Ui.PanelsView

Imports DevComponents.WPF.Controls
Imports System.Windows.Threading
Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore5
Imports GaldeLio.Common5.Metrics

Partial Public Class LogView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Jump to next hour start
    ''' </summary>
    Public Async Function JumpToNextHourStartAsync() As Task
        Dim caller As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace) ' call just after the entry into the event handler
        Dim theseProps As New Dictionary(Of String, String) From {{"callerType", caller.ToString}}
        Me.MetricsWatcher.TrackEvent("JumpToNextHourStartAsync", theseProps, Nothing)

        UpdateUserLastActive()

        ' calculate the current time here rather than hour() so that we jump down by an hour and a bit, so that the window for autojumping ahead to 00:xx won't trigger by mistake. Not a big deal, but can annoy users
        Dim thisLogItem As QaeLogItemViewModel = _VisibleLogViewItems?.HighlitItem
        ' The metric above is recorded even when there is nothing to jump from.
        If thisLogItem?.LogItem Is Nothing Then Exit Function ' ********************* EARLY OUT ********************

        ' ** calculate the utc and local time of the first record in the next hour **

        Dim currentSequenceBaseUtc As Date = thisLogItem.LogItem.SequenceBaseDateTimeUtc
        ' The next hour is worked out from the highlighted item's sequence base, not the
        ' clock. HourStartIndex targets the first record of that hour.
        Dim nextHourStartSequence As New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(currentSequenceBaseUtc.AddHours(1)), MyriadLog.HourStartIndex)

        ' ** try in the display items first **

        Dim indexOfExistingItemsSequence As Integer = _VisibleLogViewItems.IndexOfItemSequence(nextHourStartSequence)
        ' Already on screen, so only the highlight moves and nothing is reloaded.
        If indexOfExistingItemsSequence >= 0 Then
            ' we found it in the existing data
            _VisibleLogViewItems.HighlitIndex = indexOfExistingItemsSequence
            Exit Function   ' ************************ EARLY OUT **********************
        End If

        ' ** try in the cache next **

        Dim currentSequenceFirstIndex As Integer = -1, currentSequenceCount As Integer = 0
        ' Index and count are read in the same lock so they describe one cache state. Only
        ' these two numbers are used after the lock is released.
        SyncLock _CurrentSequenceLogDisplayItemsLock
            If _CurrentSequenceLogDisplayItems IsNot Nothing Then
                currentSequenceFirstIndex = _CurrentSequenceLogDisplayItems.IndexOfItemSequence(nextHourStartSequence)
                currentSequenceCount = _CurrentSequenceLogDisplayItems.Count
            End If
        End SyncLock

        ' Taken only if the cache holds more than _NumberItemsToDisplay items from the target
        ' onward, enough to fill the display. For example, target at index 10 with 20
        ' displayed needs a count of at least 31. A partly loaded hour falls through to the
        ' database read.
        If currentSequenceFirstIndex >= 0 And currentSequenceFirstIndex + _NumberItemsToDisplay < currentSequenceCount Then
            ' we found it in the cache and it appears to be complete - fast path
            _BaseLogItemSequence = nextHourStartSequence
            ' make sure the highlight index is retained in situ after the refresh
            Await SetLogViewItemsAsync(PreserveLogViewSelection.DontSelect)
            ' Set after the refresh, which was told not to select, so the highlight lands on
            ' the hour start in the refreshed items.
            _VisibleLogViewItems.HighlitSequence = nextHourStartSequence
            Exit Function   ' ************************ EARLY OUT **********************
        End If

        ' ** didn't find it - start a new query to pull it in from the db **
        _BaseLogItemSequence = nextHourStartSequence

        ' _BaseLogItemSequence must be set before this read, which rebuilds the display from
        ' that base.
        Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.ResetToFirst, True, RestartNotificationEnum.Delayed, False)
    End Function

    ''' <summary>
    ''' User wants to jump to a particular point in the log
    ''' </summary>
    Private Async Sub JumpToDateTimeAsync()
        ' get the user to select or edit the sequencebasedatetime to jump too
        Dim existingSequence As Date, newSequence As Date
        Dim thisDebugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(thisDebugMode, "")

        ' if we don't have an existing sequencebasedatetime/start time, default to now
        If _VisibleLogViewItems?.HighlitItem?.LogItem Is Nothing Then
            ' Local time truncated to the hour, e.g. 14:37 today gives 14:00 today. This
            ' matches the local value in the other branch.
            existingSequence = Date.Today.AddHours(Now.Hour)
        Else
            ' The dialog works in local time; the result is converted back to UTC before
            ' building the sequence.
            existingSequence = _VisibleLogViewItems.HighlitItem.LogItem.SequenceBaseDateTimeUtc.ToLocalTime
        End If

        Dim frameworkElement As System.Windows.FrameworkElement = Me
        ' Only whole hours can be picked, so the target is always an hour start.
        If SelectDateTimeWindow.Show(frameworkElement, existingSequence, "Which hour do you want to go to", "Select date/time", New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True, .ShowSeconds = False}) = True Then
            newSequence = existingSequence
        Else
            ' Cancelling leaves the view unchanged.
            ___BRDebug.ExitMethod2(DebugMode.Normal, "user cancelled datetime dialog")
            Exit Sub
        End If

        ' seek to that start time in the where we are at right now by doing another initial query, and ensuring that we have
        ' enough items after the basedate time to pre-fill the queue
        ' inevitably, there will be a statistical glitch here as we go from one display to another. So we will need to
        ' express this in a somewhat beautiful way, or possibly have a plan to do the pre-fill later, but get enough records
        ' to quickly fill the display.

        Dim newSequenceUtc As Date = newSequence.ToUniversalTime
        Dim newLogItemSequence As New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(newSequenceUtc), MyriadLog.HourStartIndex)

        ' ** try in the display items first **

        Dim indexOfExistingItemsSequence As Integer = -1
        ' Unlike the next-hour jump, this path can run with no visible items, so the null
        ' check guards the lookup.
        If _VisibleLogViewItems IsNot Nothing Then
            indexOfExistingItemsSequence = _VisibleLogViewItems.IndexOfItemSequence(newLogItemSequence)
            If indexOfExistingItemsSequence >= 0 Then
                ' we found it in the existing data
                _VisibleLogViewItems.HighlitIndex = indexOfExistingItemsSequence
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Found in existing view")
                Exit Sub ' ************************ EARLY OUT **********************
            End If
        End If

        ' ** try in the cache next **

        Dim currentSequenceFirstIndex As Integer = -1, currentSequenceCount As Integer = 0
        SyncLock _CurrentSequenceLogDisplayItemsLock
            If _CurrentSequenceLogDisplayItems IsNot Nothing Then
                currentSequenceFirstIndex = _CurrentSequenceLogDisplayItems.IndexOfItemSequence(newLogItemSequence)
                currentSequenceCount = _CurrentSequenceLogDisplayItems.Count
            End If
        End SyncLock

        ' Same fill rule as the next-hour jump: the cache must hold more than
        ' _NumberItemsToDisplay items from the target onward, or the database is read.
        If currentSequenceFirstIndex >= 0 And currentSequenceFirstIndex + _NumberItemsToDisplay < currentSequenceCount Then
            ' we found it in the cache and it appears to be complete - fast path
            _BaseLogItemSequence = newLogItemSequence
            ' make sure the highlight index is retained in situ after the refresh
            Await SetLogViewItemsAsync(PreserveLogViewSelection.DontSelect)
            ' Set after the refresh so the highlight lands on the chosen hour start in the
            ' refreshed items.
            _VisibleLogViewItems.HighlitSequence = newLogItemSequence
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Found in cache")
            Exit Sub    ' ************************ EARLY OUT **********************
        End If

        ' ** didn't find it - start a new query to pull it in from the db **
        _BaseLogItemSequence = newLogItemSequence

        Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.ResetToFirst, True, RestartNotificationEnum.Delayed, False)
        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
    End Sub


    ''' <summary>
    ''' Jump display to just track after next hourly time into the future
    ''' </summary>
    ''' <param name="callerType"></param>
    Public Async Sub JumpToNowByUser(callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum?)
        ' A caller type passed in by the command wins. Otherwise it is read from the stack,
        ' which must happen at entry.
        Dim caller As PlayoutCoreShared.DelegateCommandCallerTypeEnum = If(callerType, PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace))  ' call just after the entry into the command or event handler
        Dim theseProps As New Dictionary(Of String, String) From {{"callerType", caller.ToString}}
        Me.MetricsWatcher.TrackEvent("JumpToNowByUser", theseProps, Nothing)

        ' Activity is recorded before the jump, whatever the jump then does.
        UpdateUserLastActive()

        Await JumpToNowAsync()
    End Sub

End Class
