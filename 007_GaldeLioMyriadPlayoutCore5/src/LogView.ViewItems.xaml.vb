' Keeps a fixed number of log row view models in step with the current sequence list and the Qae
' active items, and handles row clicks, chain-type commands and scheduling report menus.
' SetLogViewItemsInvoked reads _CurrentSequenceLogDisplayItems under its lock, pads or trims
' _VisibleLogViewItems to _NumberItemsToDisplay, and fills the rows from _BaseLogItemSequence
' onward. It then calls UpdateQaeItemDisplay to re-link rows with Qae items, and finally restores
' the highlight as the PreserveLogViewSelection argument asks. Refreshes are triggered by SQL
' change notifications through RefreshDisplayDelayed, which cancels any pending refresh before
' starting a new one. User activity turns off IsFollowingPlayback and restarts a one-shot timer
' when auto-follow is enabled.
#Region " Imports "

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports Prism.Commands

Imports GaldeLio.Common5
Imports GaldeLio.Common5.KernelProcess
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.Wpf.Extensions
Imports GaldeLio.Common5.Ultilities
Imports GaldeLio.Common5.Messaging
Imports GaldeLio.Common5.Reflection
Imports GaldeLio.Common5.SelectDateTimeWindow
Imports GaldeLio.Common5.StringUtil
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadDatabaseCore5.Ui.FindReplaceMediaItem
Imports GaldeLio.MyriadDatabaseCore5.Ui.Reports
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared

#End Region

Partial Public Class LogView
    Inherits UserControl
    Implements INotifyPropertyChanged,
        GongSolutions.Wpf.DragDrop.IDragSource,
        GongSolutions.Wpf.DragDrop.IDropTarget,
        IViewTileSmartInfoSource,
        IViewTileDatabase,
        IViewTileDatabaseBasic,
        IViewTileStation,
        IViewTilePlayout,
        IViewTileEngine,
        IViewTileQae,
        IViewTileHardware,
        IViewTileScheduledLog,
        IViewTileNotification,
        IViewTilePreferences,
        IJogable

#Region " Log ViewItem management "
    ''' <summary>
    ''' Rebuilds the visible rows from the current sequence list. itemSelection is either a named
    ''' PreserveLogViewSelection case or, when it is non-negative and matches none of them, a row
    ''' index to highlight and to keep the base item in.
    ''' </summary>
    Private Sub SetLogViewItemsInvoked(ByVal itemSelection As PreserveLogViewSelection)
        ' Until a sequence list has been loaded there is nothing to show, and the existing rows
        ' are left untouched.
        If _CurrentSequenceLogDisplayItems Is Nothing Then Return

        ' The old highlight index and sequence are captured before rows are reassigned, because
        ' reassigning LogItem changes what HighlitItem refers to; oldSequence keeps its default
        ' when no row is highlit.
        Dim oldIndex As Integer = 0
        Dim oldSequence As LogItemSequence

        If _VisibleLogViewItems IsNot Nothing Then
            oldIndex = _VisibleLogViewItems.HighlitIndex
            If _VisibleLogViewItems?.HighlitItem?.LogItem IsNot Nothing Then
                oldSequence = _VisibleLogViewItems.HighlitItem.LogItem.ItemSequence
            End If
        End If

        ' The lock stops the sequence list from being swapped while rows are being filled; the Qae
        ' re-link and the highlight restore run after it is released.
        SyncLock _CurrentSequenceLogDisplayItemsLock
            Dim newItems As LogItems = _CurrentSequenceLogDisplayItems
            Dim ocItems As LogViewItems = _VisibleLogViewItems

            ' On the first call the collection is built here and only assigned to
            ' VisibleLogViewItems once it is filled; later calls reuse and mutate the same
            ' instance.
            If ocItems Is Nothing Then
                ocItems = New LogViewItems
            End If
            With ocItems
                ' Pads the collection to exactly _NumberItemsToDisplay rows, e.g. from 8 to 12 by
                ' adding 4 empty view models; the next loop trims surplus rows from the end.
                Do While .Count < (_NumberItemsToDisplay)
                    Dim item As QaeLogItemViewModel = GetNewEmptyViewItem(_Log.MyriadItemTypeDetailsDictionary)

                    ' New rows take the tile's colour flags only when preferences exist; otherwise
                    ' they keep whatever GetNewEmptyViewItem gave them.
                    If (item Is Nothing = False) AndAlso (_TilePreferences Is Nothing = False) Then
                        item.UseItemTypeColors = _TilePreferences.UseItemColor
                        item.UseCustomColors = _TilePreferences.UseCustomColors
                        item.UseCategoryColors = _TilePreferences.UseCategoryColors
                    End If

                    ocItems.Add(item)
                Loop
                Do While .Count > (_NumberItemsToDisplay)
                    .RemoveAt(.Count - 1)
                Loop
            End With

            If newItems.Count > 0 Then
                ' If the base item is no longer in the list, the earliest item whose sequence is
                ' at least the base is used instead, ordered by SequenceBase and then
                ' SequenceIndex; _BaseLogItemSequence itself is left unchanged in that case.
                Dim baseIndex As Integer = newItems.IndexOfItemSequence(_BaseLogItemSequence)
                If baseIndex < 0 Then
                    'Find the next item which is at or after the base sequence
                    Dim nextItem As LogItem = (
                        From i As LogItem In _CurrentSequenceLogDisplayItems
                        Where i.ItemSequence.IsAtLeast(_BaseLogItemSequence)
                        Order By i.SequenceBase, i.SequenceIndex).FirstOrDefault
                    If nextItem IsNot Nothing Then
                        baseIndex = newItems.IndexOf(nextItem)
                    End If

                ElseIf itemSelection >= 0 Then
                    'Reset the base display to N records before the selected item so
                    'that the selected item stays in the same relative position.
                    baseIndex = Math.Max(baseIndex - itemSelection, 0)
                End If

                ' When no item is at or after the base sequence, display starts at the first item
                ' and the base is re-anchored to it, so the next call finds it directly.
                If baseIndex < 0 Then
                    baseIndex = 0
                    _BaseLogItemSequence = newItems(baseIndex).ItemSequence
                End If

                ' Rows take consecutive items starting at the base; rows past the end are cleared.
                ' Example: 10 rows, base 95 and 100 items give items 95–99 in rows 0–4 and empty
                ' rows 5–9. Every row, cleared or not, then gets its database details.
                For count As Integer = 0 To _NumberItemsToDisplay - 1
                    If baseIndex >= newItems.Count Then
                        ocItems(count).SetQaeAndLogItem(Nothing)
                    Else
                        ocItems(count).LogItem = newItems(baseIndex)
                    End If

                    DbCoreShared.SetLogItemViewModelFromDatabase(ocItems(count), _MyriadDatabaseBasic, _AttributesStationId)
                    baseIndex += 1
                Next

            Else
                ' For an empty list every row is cleared but kept, so the row count still equals
                ' _NumberItemsToDisplay.
                For Each item As QaeLogItemViewModel In ocItems
                    item.SetQaeAndLogItem(Nothing)
                Next
            End If

            If VisibleLogViewItems Is Nothing Then VisibleLogViewItems = ocItems

        End SyncLock

        ' Rows may now show different log items, so their Qae links are recomputed.
        If _Qae IsNot Nothing Then
            UpdateQaeItemDisplay()
        End If

        ' PreserveIndex keeps the same row position, PreserveSequence follows the same log item
        ' wherever it moved, ResetToFirst picks row 0, and DontSelect sets -1 so nothing is
        ' highlit.
        Select Case itemSelection
            Case PreserveLogViewSelection.PreserveIndex
                _VisibleLogViewItems.HighlitIndex = oldIndex

            Case PreserveLogViewSelection.PreserveSequence
                _VisibleLogViewItems.HighlitSequence = oldSequence

            Case PreserveLogViewSelection.ResetToFirst
                _VisibleLogViewItems.HighlitIndex = 0

            Case PreserveLogViewSelection.DontSelect
                _VisibleLogViewItems.HighlitIndex = -1

            Case Else
                'See if the selection is greater than 0 - if so we treat it as a requested index and
                'set it accordingly
                If itemSelection >= 0 Then
                    _VisibleLogViewItems.HighlitIndex = itemSelection
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Works in two passes. First each active Qae item is attached to the visible row whose log
    ''' item has the same Reference. Then any row whose Qae item's reference is not among the active
    ''' items loses it, so when Qae has no active items every row is cleared.
    ''' </summary>
    Private Sub UpdateQaeItemDisplay()

        If _VisibleLogViewItems Is Nothing Then Return

        Dim qaeItems As List(Of QaeBaseItem) = Nothing

        qaeItems = _Qae?.ActiveItems?.GetAllItems

        If qaeItems IsNot Nothing Then
            ' Null entries are dropped so the reference comparisons below never dereference a null
            ' Qae item.
            qaeItems = (From q As QaeBaseItem In qaeItems
                        Where q IsNot Nothing).ToList

            'first determine if our visible items already have an item - 
            'at times the QaeItem may become out of sync.  Make sure
            'we remap them if they are not already right

            For Each qaeItem As QaeBaseItem In qaeItems
                ' A Reference of 0 is skipped and never used to match a row.
                If qaeItem.LogItem.Reference <> 0 Then
                    Dim OurLogViewItem As QaeLogItemViewModel = _VisibleLogViewItems.ItemByReference(qaeItem.LogItem.Reference)
                    If OurLogViewItem IsNot Nothing Then
                        OurLogViewItem.QaeItem = qaeItem
                    End If
                End If
            Next
        End If

        ' The rows are snapshotted with ToArray before QaeItem is changed on them.
        For Each lvItem As QaeLogItemViewModel In (From lv In _VisibleLogViewItems
                                                   Where lv.QaeItem IsNot Nothing).Select(Function(lv) lv).ToArray
            If qaeItems IsNot Nothing AndAlso
                (From q In qaeItems
                 Where q.LogItem.Reference = lvItem.QaeItem.LogItem.Reference).Select(Function(q) q).Any Then
                'we have our item yet!
            Else
                lvItem.QaeItem = Nothing
            End If

        Next

    End Sub


    ''' <summary>
    ''' Any refresh task still running has its token cancelled before a new task is started, so only
    ''' the newest request is left uncancelled; the delay and work run in the overload that receives
    ''' the token.
    ''' </summary>
    Private Sub RefreshDisplayDelayed(delayIntervalMsec As Integer, silentMode As Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        If (_RefreshDisplayTask IsNot Nothing) AndAlso (_RefreshDisplayTask.IsCompleted = False) Then
            If _RefreshDisplayCancelSource IsNot Nothing Then
                _RefreshDisplayCancelSource.Cancel()
                ' The reference is cleared so that a fresh source, and a fresh token, is created
                ' below for the new task.
                _RefreshDisplayCancelSource = Nothing

            End If
            _RefreshDisplayTask = Nothing
        End If
        _RefreshDisplayCancelSource = New CancellationTokenSource
        With _RefreshDisplayCancelSource
            Dim cancelToken As CancellationToken = .Token
            ' The token is also given to Task.Run, so a request cancelled before its task starts
            ' never runs.
            _RefreshDisplayTask = Task.Run(
                    Function() As Task(Of Boolean)
                        Return RefreshDisplayDelayed(delayIntervalMsec, cancelToken, silentMode)
                    End Function, cancelToken)
        End With
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    Public Property RefreshDisplayCommand As DelegateCommand

    ''' <summary>
    ''' Records which kind of caller invoked the command, derived from the stack trace, as a metrics
    ''' event, then starts the async refresh without awaiting it.
    ''' </summary>
    Private Sub RefreshDisplay()
        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
        Dim props As New Dictionary(Of String, String) From {{NameOf(callerType), callerType.ToString()}}
        MetricsWatcher.TrackEvent("RefreshDisplay", props, Nothing)

        RefreshDisplayAsync()
    End Sub

    ''' <summary>
    ''' Change notifications are ignored while Qae auto-trim is running; otherwise a silent refresh
    ''' is scheduled 1250 ms later, and a newer notification cancels the previous pending refresh.
    ''' </summary>
    Private Sub _DatabaseNotification_NotificationTriggered(sender As SqlNotification, e As SqlNotificationEventArgs) Handles _DatabaseNotification.NotificationTriggered
        ___BRDebug.EnterMethod2(DebugMode.Maximum, CStr(e.Info))
        If _QaeAutoTrimInProgress Then
            ___BRDebug.ExitMethod2(DebugMode.Maximum, "Trim in progress")
            Return
        End If


        RefreshDisplayDelayed(1250, True)

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub


    ''' <summary>
    ''' Registers the SQL notification for the range from the first hour's start index to the last
    ''' hour's last index at this location. It does nothing in remote mode or without a notification
    ''' object. With delayedStart the notification is set up with False and started after 1250 ms;
    ''' otherwise it is set up with True and no delayed start is requested.
    ''' </summary>
    Private Sub RestartDatabaseNotification(delayedStart As Boolean)
        If RemoteMode = False AndAlso (_DatabaseNotification Is Nothing) = False Then
            With _DatabaseNotification
                'make sure we measure enough time for the entire hour +1
                'so we don't have situations where an item is added and scheduled an hour later, and we don't see it in the current table
                'because we did not include enough time
                Dim notificationParams As SqlNotification.NotificationParams = MyriadLog.GetSqlNotificationParams(MyriadLog.GetSequenceWithHourStartIndex(_FirstHourUtc), MyriadLog.GetSequenceWithLastIndex(_LastHourUtc), SharedSettings.LocationId)
                ' _Log must be a MyriadLog here, or CType throws InvalidCastException before
                ' anything is registered.
                notificationParams.CommandString = CType(_Log, MyriadLog).ProcessSqlString(notificationParams.CommandString)
                If delayedStart = True Then
                    .SetupNotification(notificationParams.CommandString, notificationParams.Params, False)
                    .StartNotificationDelayed(1250)
                Else
                    .SetupNotification(notificationParams.CommandString, notificationParams.Params, True)
                End If
            End With
        End If
    End Sub


    ''' <summary>
    ''' One-shot timer that UpdateUserLastActive creates on first use and restarts on each activity.
    ''' </summary>
    Private WithEvents _AutoFollowPlaybackTimer As Timers.Timer
    Public Property IsFollowingPlayback As Boolean
        Get
            Return _IsFollowingPlayback
        End Get
        Set(value As Boolean)
            If _IsFollowingPlayback.Equals(value) = False Then
                _IsFollowingPlayback = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any user activity stops following playback and records the time in UTC. With
    ''' AutoFollowPlayback on, the timer is created with a 1 ms interval and AutoReset off, or
    ''' stopped and started again if it exists, so it fires once shortly after each activity.
    ''' </summary>
    Public Sub UpdateUserLastActive()
        IsFollowingPlayback = False
        _LastUserActivityUtc = DateTime.UtcNow

        If (_TilePreferences Is Nothing) = False Then

            If _TilePreferences.AutoFollowPlayback = True Then

                If _AutoFollowPlaybackTimer Is Nothing Then
                    _AutoFollowPlaybackTimer = New Timers.Timer(1)
                    _AutoFollowPlaybackTimer.AutoReset = False
                Else
                    _AutoFollowPlaybackTimer.Stop()
                End If
                _AutoFollowPlaybackTimer.Start()
            End If

        End If

    End Sub

    Public Property SecondsUntilAutoHome As Integer
        Get
            Return _SecondsUntilAutoHome
        End Get
        Set(value As Integer)
            If _SecondsUntilAutoHome.Equals(value) = False Then
                _SecondsUntilAutoHome = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

#End Region

#Region " Mouse Events "

    ''' <summary>
    ''' A Shift+left click extends a range: the start is set only when none exists (SequenceBase 0),
    ''' from the highlit row if it has one or else from the clicked item, and the end is always the
    ''' clicked item. A plain left click clears the selection and anchors a new start, unless a Cut
    ''' selection is pending, which is kept. Any click highlights the clicked row, and exceptions
    ''' are swallowed.
    ''' </summary>
    Private Sub LogItemMouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim control As LogItemView = CType(sender, LogItemView)
        Try
            Dim dataItem As QaeLogItemViewModel

            If TypeOf control.DataContext Is QaeLogItemViewModel Then
                dataItem = CType(control.DataContext, QaeLogItemViewModel)

                If dataItem.LogItem IsNot Nothing And e.LeftButton = MouseButtonState.Pressed Then
                    Dim isShiftKeyDown As Boolean = False
                    ' Keyboard.Modifiers is read through DispatchService.Invoke, which runs the
                    ' read before the Shift check below uses it.
                    DispatchService.Invoke(
                        Sub()
                            isShiftKeyDown = ((Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift)

                        End Sub)

                    If isShiftKeyDown = True Then
                        If _SelectionStartItemSequence.SequenceBase = 0 Then
                            If _VisibleLogViewItems.HighlitSequence.SequenceBase > 0 Then
                                SelectionStartItemSequence = _VisibleLogViewItems.HighlitSequence
                            Else
                                SelectionStartItemSequence = dataItem.LogItem.ItemSequence
                            End If
                        End If
                        SelectionEndItemSequence = dataItem.LogItem.ItemSequence
                        SelectionMode = LogItemSelectedEnum.Selected
                    ElseIf SelectionMode <> LogItemSelectedEnum.Cut Then
                        ClearSelection()
                        SelectionStartItemSequence = dataItem.LogItem.ItemSequence
                    End If
                End If
                If dataItem.IsHighlit = False Then
                    _VisibleLogViewItems.HighlitIndex = _VisibleLogViewItems.IndexOf(dataItem)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub LogItemMouseUp(sender As Object, e As MouseButtonEventArgs)
    End Sub

    ''' <summary>
    ''' Items that CanViewEditItem rejects open in the segment editor only when
    ''' OpenSegEditOnDoubleClick is set and the item type is a media item; otherwise the
    ''' double-click does nothing. Editable items open in the editor without awaiting it, and
    ''' failures are reported through ___BRDebug.
    ''' </summary>
    Private Sub LogItemMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim control As LogItemView = CType(sender, LogItemView)
        Try
            If control.ViewModel IsNot Nothing Then
                Dim viewModel As QaeLogItemViewModel = control.ViewModel
                If (CanViewEditItem(viewModel)) = False Then
                    If (LogTilePreferences Is Nothing) = False AndAlso LogTilePreferences.OpenSegEditOnDoubleClick AndAlso MediaEngCoreShared.IsMyriadTypeMediaItem(viewModel.ItemType) Then
                        SegEditCommand.Execute(viewModel)
                    End If

                    Exit Sub
                End If
                EditItemAsync(viewModel)
            End If

        Catch ex As Exception
            ___BRDebug.ReportError("opening the log item editor", ex, False)
        End Try
    End Sub

#End Region

#Region " Change ItemChainTypeMenu "
    Public ReadOnly Property ChangeHighlitItemChainTypeCommand As DelegateCommand(Of LogItemChainTypeEnum?)

    ''' <summary>
    ''' Disabled when no chain type is given, there are no rows, or the highlit row has no log item;
    ''' otherwise the decision comes from CanChangeLogItemChainType against _Log.
    ''' </summary>
    Private Function CanChangeHighlitItemChainType(newChain As LogItemChainTypeEnum?) As Boolean
        If newChain.HasValue = False Then Return False

        If _VisibleLogViewItems Is Nothing Then Return False

        Dim item As QaeLogItemViewModel = _VisibleLogViewItems.HighlitItem

        If item?.LogItem Is Nothing Then Return False

        Return CanChangeLogItemChainType(item, newChain.Value, _Log, True)

    End Function

    Public ReadOnly Property ToggleItemChainTypeCommand As DelegateCommand(Of QaeLogItemViewModel)

    ''' <summary>
    ''' The toggle target is CanSeparate for a WeakChain item and WeakChain for any other chain
    ''' type; the command is enabled only if that change is allowed.
    ''' </summary>
    Private Function CanToggleItemChainType(item As QaeLogItemViewModel) As Boolean
        If _VisibleLogViewItems Is Nothing Then Return False

        If item?.LogItem Is Nothing Then Return False

        Dim newChain As LogItemChainTypeEnum = If(item.LogItem.ChainType = LogItemChainTypeEnum.WeakChain,
                                            LogItemChainTypeEnum.CanSeparate,
                                            LogItemChainTypeEnum.WeakChain)

        Return CanChangeLogItemChainType(item, newChain, _Log, True)

    End Function


#End Region

#Region " ShowTopSongRuleFails "
    ''' <summary>
    ''' Only hour-start rows with a log item run the report, which covers the song rule failures
    ''' from the hour start to one second before the next hour, e.g. 14:00:00 to 14:59:59 UTC.
    ''' </summary>
    Private Sub ShowTopSongRuleFailsMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
        Dim props As New Dictionary(Of String, String) From {{NameOf(callerType), callerType.ToString()}}
        MetricsWatcher.TrackEvent("ShowTopSongRuleFailsForHour", props, Nothing)

        Dim control As FrameworkElement = CType(sender, FrameworkElement)
        If TypeOf control.DataContext Is QaeLogItemViewModel Then
            Dim viewItem As QaeLogItemViewModel = CType(control.DataContext, QaeLogItemViewModel)
            If (viewItem.ItemType = MyriadItemTypes.HourStart) AndAlso
                (viewItem.LogItem Is Nothing = False) Then

                Dim hourStartItem As ILog.HourStartItem = New ILog.HourStartItem(viewItem.LogItem)

                SchedulingReports.RunTopRuleFailsPerHourReport(Me,
                        _MyriadDatabaseBasic,
                        Log,
                        MyriadItemTypes.Song,
                        hourStartItem.HourStartDateTimeUtc,
                        hourStartItem.HourStartDateTimeUtc.AddHours(1).AddSeconds(-1),
                        False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same hour window as the song report, but the report is run for link items.
    ''' </summary>
    Private Sub ShowTopLinkRuleFailsMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)
        Dim props As New Dictionary(Of String, String) From {{NameOf(callerType), callerType.ToString()}}
        MetricsWatcher.TrackEvent("ShowTopLinkRuleFailsForHour", props, Nothing)

        Dim control As FrameworkElement = CType(sender, FrameworkElement)
        If TypeOf control.DataContext Is QaeLogItemViewModel Then
            Dim viewItem As QaeLogItemViewModel = CType(control.DataContext, QaeLogItemViewModel)
            If (viewItem.ItemType = MyriadItemTypes.HourStart) AndAlso
                (viewItem.LogItem Is Nothing = False) Then

                Dim hourStartItem As ILog.HourStartItem = New ILog.HourStartItem(viewItem.LogItem)

                SchedulingReports.RunTopRuleFailsPerHourReport(Me,
                        _MyriadDatabaseBasic,
                        Log,
                        MyriadItemTypes.Link,
                        hourStartItem.HourStartDateTimeUtc,
                        hourStartItem.HourStartDateTimeUtc.AddHours(1).AddSeconds(-1),
                        False)
            End If
        End If
    End Sub
#End Region

#Region " Run Scheduled Hour Info report "
    Public ReadOnly Property RunScheduledHourInfoReportCommand As DelegateCommand

    ''' <summary>
    ''' The command is always enabled; the date range is chosen when it runs.
    ''' </summary>
    Private Function CanExecuteRunScheduledHourInfoReport() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The start defaults to the current local hour, or the highlit item's sequence time in local
    ''' time. If StartOfWeek returns day D, the offered range runs from D−7 days at midnight to day
    ''' D+13 at 23:59, three weeks less one minute. Cancelling the date dialog ends the command.
    ''' </summary>
    Private Sub ExecuteRunScheduledHourInfoReport()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Dim startTime As DateTime = (DateTime.Now.Date).AddHours(DateTime.Now.Hour)
        If _VisibleLogViewItems IsNot Nothing AndAlso _VisibleLogViewItems.HighlitIndex >= 0 AndAlso _VisibleLogViewItems.HighlitItem?.LogItem IsNot Nothing Then
            startTime = _VisibleLogViewItems.HighlitItem.LogItem.SequenceBaseDateTimeUtc.ToLocalTime()
        End If
        Dim tmpStartTime As DateTime = StartOfWeek(startTime.Date)
        startTime = tmpStartTime.AddDays(-7)
        Dim endTime As DateTime = startTime.Date.AddDays(7 * 3).AddMinutes(-1)

        Dim params As New SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}

        If SelectDateTimeRangeWindow.Show(Me, startTime, endTime, "Run Scheduled Log Hour Information report", "Select date/time", params) = False Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "User cancelled date selection")
            Return
        End If

        ' Both ends are marked as local so the UTC conversion below treats them as local
        ' wall-clock times.
        startTime = DateTime.SpecifyKind(startTime, DateTimeKind.Local)
        endTime = DateTime.SpecifyKind(endTime, DateTimeKind.Local)
        Try
            Dim report As ReportWindow = ScheduledLog.RunScheduledHourInformationReport(Me, _Log, startTime.ToUniversalTime, endTime.ToUniversalTime, False)
            If report Is Nothing = False Then
                ' Lets report rows open their item through OpenReportItemHandlerAsync.
                report.OpenReportItemDelegate = AddressOf OpenReportItemHandlerAsync
            End If
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")

        Catch ex As Exception
            ___BRDebug.ReportError("displaying the Schedule Hour Information Report", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed")
        End Try

    End Sub

#End Region


End Class
