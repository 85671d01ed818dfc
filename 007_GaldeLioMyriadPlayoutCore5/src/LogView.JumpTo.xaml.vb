Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GongSolutions.Wpf.DragDrop

Partial Public Class LogView
  Inherits System.Windows.Controls.UserControl

  Implements INotifyPropertyChanged
  Implements IDragSource
  Implements IDropTarget
  Implements IViewTileSmartInfoSource
  Implements IViewTileDatabase
  Implements IViewTileDatabaseBasic
  Implements IViewTileStation
  Implements IViewTilePlayout
  Implements IViewTileEngine
  Implements IViewTileQae
  Implements IViewTileHardware
  Implements IViewTileScheduledLog
  Implements IViewTileNotification
  Implements IViewTilePreferences
  Implements IJogable

  Public Async Function JumpToAsync(ByVal specificTime As Date) As Task(Of Boolean)
    '   go to a specific date/time in the log
    '   try to work out log start and make that the base sequence
    '   substituting baseDate for hour start
    '   then synchronize and update
    EnterMethod(DebugMode.Normal)

    ' if just from now, then we have an non-zero-microsecond date now that might not match the log 
    If Me._Log Is Nothing Then
      ExitMethod(DebugMode.Normal, "No Log object")
      Return False
    End If

    ' Log sequences are UTC, so a local time is converted first; the exact-match check below also
    ' needs sub-second ticks to match.
    Dim inputTime As Date = specificTime.ToUniversalTime
    ' this is start of the last full hour ago sequence
    Dim hourStartSequence As New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(inputTime), MyriadLog.HourStartIndex)
    Me._BaseLogItemSequence = hourStartSequence

    Try

      ' At most two passes. The first checks the items already loaded and may reload from the hour
      ' start. The second checks the reloaded items and accepts any match, even with few items
      ' after it.
      For n As Integer = 1 To 2

        ' see if that found it
        If Me._CurrentSequenceLogDisplayItems IsNot Nothing Then
          Dim targetLogItem As LogItem = (From l In Me._CurrentSequenceLogDisplayItems Where l.ItemSequence.DateTimeUtc = inputTime Select l).FirstOrDefault
          If targetLogItem Is Nothing Then
            targetLogItem = (From l In Me._CurrentSequenceLogDisplayItems Where l.ItemSequence.SequenceBase = hourStartSequence.SequenceBase And l.ItemSequence.DateTimeUtc.Second <= 1 And l.ItemSequence.QueueId = 0 Select l).FirstOrDefault
          End If

          If targetLogItem IsNot Nothing Then
            Dim contextLogItem As LogItem = targetLogItem
            Dim logItemIndex As Integer = Me._CurrentSequenceLogDisplayItems.IndexOf(targetLogItem)
            ' The item before the target becomes the base, so one row of context shows above it.
            If logItemIndex > 0 Then contextLogItem = Me._CurrentSequenceLogDisplayItems(logItemIndex - 1) ' want a bit of context, not selectable
            Me._BaseLogItemSequence = contextLogItem.ItemSequence

            ' Too few items follow the target. For example, with 10 items to display, index 20 of
            ' 30 gives 20 + 15 = 35 > 30, so the first pass reloads from the hour start instead.
            If n = 1 And logItemIndex > 0 And (logItemIndex + Me._NumberItemsToDisplay * 1.5) > Me._CurrentSequenceLogDisplayItems.Count Then
              ' first round and not enough log items to display
              ' fall back on to the hour start sequence below and see if it is displayed
            Else
              Await Me.SetLogViewItemsAsync(PreserveLogViewSelection.DontSelect)
              Me._VisibleLogViewItems.HighlitSequence = targetLogItem.ItemSequence
              Exit For
            End If

          End If
        End If

        ' Display updates are serialised, and the base is set again only once the semaphore is
        ' held. A concurrent update could have replaced it after the earlier assignment.
        Await Me._DisplayUpdateSemaphore.WaitAsync
        Me._BaseLogItemSequence = hourStartSequence

        Try
          ' A failed reload returns False. If the time is still not found after the second pass,
          ' the method still returns True.
          Await Me.DoReadAndUpdateLogDisplayWorkAsync(PreserveLogViewSelection.PreserveSequence, False, RestartNotificationEnum.Delayed, False)
        Catch ex As Exception
          BRDebug.ReportError("while updating the Log Display", ex, False)
          ExitMethod(DebugMode.Normal)
          Return False
        Finally
          Me._DisplayUpdateSemaphore.Release()
        End Try

      Next

    Catch ex As Exception
      BRDebug.ReportError("while jumping to a time in the Log Display", ex, False)
      ExitMethod(DebugMode.Normal)
      Return False
    End Try

    ExitMethod(DebugMode.Normal)
    Return True

  End Function

  Public Async Function JumpToHourStartAsync(ByVal baseDate As Date) As Task(Of Boolean)
    '   go to the start of the hour of a specific date/time in the log
    EnterMethod(DebugMode.Normal, $"baseDate: {baseDate.ToString}")
    Me.UpdateUserLastActive()

    If Me._Log Is Nothing Then
      ExitMethod(DebugMode.Normal, "No Log object")
      Return False
    End If

    If baseDate <= Date.MinValue Then
      ExitMethod(DebugMode.Normal, "Invalid Date")
      Return False
    End If

    ' this is start of the last full hour ago sequence
    Dim hourStartSequence As LogItemSequence = MyriadLog.GetSequenceWithHourStartIndex(baseDate.ToUniversalTime)

    ' A zero base means no sequence for that hour, so the display is left as it was.
    If hourStartSequence.SequenceBase > 0 Then
      Me._BaseLogItemSequence = hourStartSequence

      ' now jump to the hour start sequence
      Await Me.ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.ResetToFirst, True, RestartNotificationEnum.Delayed, False)

    End If

    ' Stop following playback so the jumped-to position is not replaced by the playing item.
    Me.IsFollowingPlayback = False

    ExitMethod(DebugMode.Normal)
    Return True

  End Function

  Public Async Function JumpToAsync(ByVal sequence As LogItemSequence, ByVal selectedIndex As Integer) As Task(Of Boolean)

    EnterMethod(DebugMode.Normal, $"sequence: {sequence.ToString}")
    Me.UpdateUserLastActive()

    If Me._Log Is Nothing Then
      ExitMethod(DebugMode.Normal, "No Log object")
      Return False
    End If

    If sequence.SequenceBase <= 0 Then
      ExitMethod(DebugMode.Normal, "Invalid sequence")
      Return False
    End If

    Me._BaseLogItemSequence = sequence

    ' The caller's index is passed on as a PreserveLogViewSelection value.
    Await Me.ReadAndUpdateLogDisplayAsync(CType(selectedIndex, PreserveLogViewSelection), True, RestartNotificationEnum.Delayed, False)
    Me.IsFollowingPlayback = False

    ExitMethod(DebugMode.Normal)
    Return True

  End Function
  Private Async Sub ScrollUpByAsync(ByVal numberItems As Integer)
    ' scrolls up by numberItems
    ' don't try to scroll past first available item

    Me.UpdateUserLastActive()
    If Me._VisibleLogViewItems Is Nothing Then Exit Sub
    If Me._CurrentSequenceLogDisplayItems Is Nothing Then Exit Sub
    If Me._Log Is Nothing Then Exit Sub

    ' Calls made while a scroll is still awaiting are dropped, not queued. The Catch swallows
    ' every exception, so the flag is always cleared at the end.
    If Me._IsScrolling Then Exit Sub
    Me._IsScrolling = True

    Try
      ' first try to scroll through the currently available items
      Dim logItemIndex As Integer = Me._VisibleLogViewItems.HighlitIndex
      logItemIndex -= numberItems

      ' The target is above the visible rows, so the window base has to move.
      If logItemIndex < 0 Then
        ' don't try to scroll past beginning of log
        Dim baseLogItemIndex As Integer = Me._CurrentSequenceLogDisplayItems.IndexOfItemSequence(Me._VisibleLogViewItems.HighlitSequence)
        ' IndexOfItemSequence gives a negative index when the highlighted item is not loaded;
        ' start from the first loaded item then.
        If baseLogItemIndex <= 0 Then baseLogItemIndex = 0
        If baseLogItemIndex - numberItems >= 0 Then
          ' scroll within the available sequence
          Dim baseItemIndex As Integer = ToRange(baseLogItemIndex - numberItems, 0, Me._CurrentSequenceLogDisplayItems.Count - 1)
          Me._BaseLogItemSequence = Me._CurrentSequenceLogDisplayItems(baseItemIndex).ItemSequence
          Await Me.SetLogViewItemsAsync(PreserveLogViewSelection.DontSelect)
        Else
          ' not enough existing items to scroll by
          Dim deltaHours As Integer = CInt(Me._NumberItemsToDisplay / 2)
          Dim currentDateTime As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(Me._BaseLogItemSequence.SequenceBase)

          ' that wasn't in the current log queue, see what is there 
          '   if there is an hours before this item then use that one, else move in half a screen of hours or an hour
          Dim hoursBefore As Integer = 0

          Dim baseItemSequence As LogItemSequence = Me._Log.ReadItemSequenceByOffset(Me._BaseLogItemSequence, logItemIndex, False)
          If baseItemSequence.SequenceBase > 0 Then
            Dim baseDateTime As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(baseItemSequence.SequenceBase)
            Dim deltaTimespan As TimeSpan = currentDateTime - baseDateTime

            hoursBefore = CInt(deltaTimespan.TotalHours)
          End If

          ' No earlier item was found, or it is too far back. Step back by half the overshoot in
          ' whole hours instead, e.g. an index of -5 steps back 3 hours to that hour's start.
          If hoursBefore <= 0 Or hoursBefore > deltaHours Then
            ' no time the before the item
            Dim baseTime As Date = currentDateTime.AddHours(-1 * Math.Ceiling(Math.Abs(logItemIndex) / 2))
            Me._BaseLogItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(baseTime), MyriadLog.HourStartIndex)
          Else
            ' use the earlier item
            Me._BaseLogItemSequence = baseItemSequence

          End If

          Await Me.ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.DontSelect, True, RestartNotificationEnum.Delayed, False)

        End If

        ' After the window moves, the highlight goes to its top row.
        Me._VisibleLogViewItems.HighlitIndex = 0

      Else
        Me._VisibleLogViewItems.HighlitIndex = logItemIndex

      End If

    Catch ex As Exception
      ' bust but don't crash, JIC
    End Try

    Me._IsScrolling = False

  End Sub


End Class
