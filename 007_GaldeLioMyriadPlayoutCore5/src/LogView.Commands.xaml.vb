' Partial LogView class that wires ribbon, keyboard and mouse input to the scheduled log view. The
' report commands offer a date/time range dialog, convert the chosen local range to UTC, open a
' report window and hook its OpenReportItemDelegate back to this view. The scroll commands and the
' mouse-wheel handler move the list and the highlighted row through ScrollUpByAsync and
' ScrollDownByAsync. Afterwards they set the shared selection state (SelectionStartItemSequence,
' SelectionEndItemSequence, SelectionMode) from the Shift key. The can-execute functions read
' _VisibleLogViewItems, _Qae and HasMultipleSelection, and RecalculateLogItemDisplayCount keeps
' _NumberItemsToDisplay, which page scrolling uses, in line with the list height.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.PlayoutInfoService5ClientNamespace
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadDatabaseCore5.Ui.Reports
Imports GaldeLio.MyriadMediaEngineCore5
Imports DevComponents.Wpf
Imports DevComponents.WpfRibbon
Imports Prism.Commands

Partial Public Class LogView
    Inherits UserControl

#Region "Run Report Commands"
    ''' <summary>
    ''' Exposes the _RunScheduleWarningsReportCommand backing field without creating it.
    ''' </summary>
    Public ReadOnly Property RunScheduleWarningsReportCommand As DelegateCommand
        Get
            Return _RunScheduleWarningsReportCommand
        End Get
    End Property
    ''' <summary>
    ''' Always enabled; the dialog and report code handle whatever range is picked.
    ''' </summary>
    Private Function CanExecuteRunScheduleWarningsReport() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The default range starts at the current hour, or at the highlighted item's sequence base
    ''' time, and ends at 23:59:59 on that same date. For example, at 14:37 with nothing highlighted
    ''' the dialog opens on today 14:00 to today 23:59:59.
    ''' </summary>
    Private Sub ExecuteRunScheduleWarningsReport()
        Dim traceMode As DebugMode = DebugMode.Normal
        EnterMethod2(traceMode, "")

        ' Date plus the current hour drops minutes and seconds, so 14:37:12 becomes 14:00:00,
        ' which suits a dialog that only lets hours be picked.
        Dim dateTimeStart As DateTime = DateTime.Now.Date.AddHours(DateTime.Now.Hour)
        ' HighlitIndex >= 0 means a row is highlighted, and the null-conditional also skips rows
        ' that have no LogItem behind them.
        If _VisibleLogViewItems IsNot Nothing AndAlso
            _VisibleLogViewItems.HighlitIndex >= 0 AndAlso _VisibleLogViewItems.HighlitItem?.LogItem IsNot Nothing Then
            dateTimeStart = _VisibleLogViewItems.HighlitItem.LogItem.SequenceBaseDateTimeUtc.ToLocalTime
        End If
        ' The end is measured from the start's date and not from today, so a highlighted item on
        ' another day gives that day's 23:59:59.
        Dim dateTimeEnd As DateTime = dateTimeStart.Date.Add(New TimeSpan(23, 59, 59))
        Dim selectParams As New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}
        ' A False result means the user cancelled, so no report is run.
        If SelectDateTimeRangeWindow.Show(Me, dateTimeStart, dateTimeEnd, "Run Scheduled Log warnings report", "Select date/time", selectParams) = False Then
            ExitMethod2(DebugMode.Normal, "User cancelled date selection")
            Exit Sub
        End If

        ' Forcing Local kind makes the ToUniversalTime calls below always apply the local offset;
        ' a value of Utc kind would pass through ToUniversalTime unchanged.
        dateTimeStart = DateTime.SpecifyKind(dateTimeStart, DateTimeKind.Local)
        dateTimeEnd = DateTime.SpecifyKind(dateTimeEnd, DateTimeKind.Local)

        Dim newWindow As ReportWindow = ScheduledLog.RunScheduleWarningsReport(Me, _Log, dateTimeStart.ToUniversalTime, dateTimeEnd.ToUniversalTime, False)
        ' The report call can return Nothing, so the delegate is attached only to a window that
        ' was actually created; it lets report rows open items through this view.
        If newWindow IsNot Nothing Then newWindow.OpenReportItemDelegate = AddressOf OpenReportItemHandlerAsync

        ExitMethod2(DebugMode.Normal, "Success")
    End Sub

    Public ReadOnly Property RunScheduleSummaryReportCommand As DelegateCommand
        Get
            Return _RunScheduleSummaryReportCommand
        End Get
    End Property
    ''' <summary>
    ''' Uses the same default range and conversion as the warnings report, but passes MyriadDatabase
    ''' and catches exceptions, so a failing report is shown through ReportError instead of escaping
    ''' the command.
    ''' </summary>
    Private Sub ExecuteRunScheduleSummaryReport()
        Dim traceMode As DebugMode = DebugMode.Normal
        EnterMethod2(traceMode, "")

        Dim dateTimeStart As DateTime = DateTime.Now.Date.AddHours(DateTime.Now.Hour)
        If _VisibleLogViewItems IsNot Nothing AndAlso
            _VisibleLogViewItems.HighlitIndex >= 0 AndAlso _VisibleLogViewItems.HighlitItem?.LogItem IsNot Nothing Then
            dateTimeStart = _VisibleLogViewItems.HighlitItem.LogItem.SequenceBaseDateTimeUtc.ToLocalTime
        End If
        Dim dateTimeEnd As DateTime = dateTimeStart.Date.Add(New TimeSpan(23, 59, 59))
        Dim selectParams As New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}
        If SelectDateTimeRangeWindow.Show(Me, dateTimeStart, dateTimeEnd, "Run Scheduled Log Summary report", "Select date/time", selectParams) = False Then
            ExitMethod2(DebugMode.Normal, "User cancelled date selection")
            Exit Sub
        End If

        dateTimeStart = DateTime.SpecifyKind(dateTimeStart, DateTimeKind.Local)
        dateTimeEnd = DateTime.SpecifyKind(dateTimeEnd, DateTimeKind.Local)

        Try
            Dim newWindow As ReportWindow = ScheduledLog.RunScheduleLogHourSummaryReport(Me, _Log, MyriadDatabase, dateTimeStart.ToUniversalTime, dateTimeEnd.ToUniversalTime, False)
            If newWindow IsNot Nothing Then newWindow.OpenReportItemDelegate = AddressOf OpenReportItemHandlerAsync
            ExitMethod2(DebugMode.Normal, "Success")
        Catch ex As Exception
            ReportError("displaying the Schedule Discrepancy Report", ex, False)
            ExitMethod2(DebugMode.Normal, "Failed")
        End Try
    End Sub

    Public ReadOnly Property RunScheduleDiscrepanciesReportCommand As DelegateCommand
        Get
            Return _RunScheduleDiscrepanciesReportCommand
        End Get
    End Property
    Private Function CanExecuteRunScheduleDiscrepanciesReport() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Unlike the other reports, this default range looks back from the end of the current hour to
    ''' the start of yesterday.
    ''' </summary>
    Private Sub ExecuteRunScheduleDiscrepanciesReport()
        Dim traceMode As DebugMode = DebugMode.Normal
        EnterMethod2(traceMode, "")

        ' At 14:37 on the 10th this gives a start of the 9th 00:00:00 and an end of the 10th
        ' 14:59:59.
        Dim dateTimeStart As DateTime = DateTime.Now.Date.AddDays(-1)
        Dim dateTimeEnd As DateTime = DateTime.Now.Date.AddHours(DateTime.Now.Hour).AddMinutes(59).AddSeconds(59)

        Dim selectParams As New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}
        If SelectDateTimeRangeWindow.Show(Me, dateTimeStart, dateTimeEnd, "Run Scheduled Log Discrepancies report", "Select date/time", selectParams) = False Then
            ExitMethod2(DebugMode.Normal, "User cancelled date selection")
            Exit Sub
        End If

        dateTimeStart = DateTime.SpecifyKind(dateTimeStart, DateTimeKind.Local)
        dateTimeEnd = DateTime.SpecifyKind(dateTimeEnd, DateTimeKind.Local)

        Try
            ' This report takes the database before the log, the reverse of the order in the
            ' summary report call.
            Dim newWindow As ReportWindow = ScheduledLog.RunScheduledLogDiscrepancyReport(Me, MyriadDatabase, _Log, dateTimeStart.ToUniversalTime,
                           dateTimeEnd.ToUniversalTime, False)
            If newWindow IsNot Nothing Then newWindow.OpenReportItemDelegate = AddressOf OpenReportItemHandlerAsync
            ExitMethod2(DebugMode.Normal, "Success")
        Catch ex As Exception
            ReportError("displaying the Schedule Discrepancy Report", ex, False)
            ExitMethod2(DebugMode.Normal, "Failed")
        End Try
    End Sub

    ''' <summary>
    ''' Takes the row as a command parameter instead of reading the highlighted item.
    ''' </summary>
    Public ReadOnly Property RunTestedLogItemsReportCommand As DelegateCommand(Of LogItemViewModel)
        Get
            Return _RunTestedLogItemsReportCommand
        End Get
    End Property
    ''' <summary>
    ''' Disabled for a missing row and for rows whose LogReference is zero or negative, since the
    ''' tested-items list is looked up per log position.
    ''' </summary>
    Private Function CanExecuteRunTestedLogItemsReport(item As LogItemViewModel) As Boolean
        If item Is Nothing Then Return False
        Return (item.LogReference > 0)
    End Function
    Private Sub ExecuteRunTestedLogItemsReport(item As LogItemViewModel)
        Dim traceMode As DebugMode = DebugMode.Normal
        EnterMethod2(traceMode, "")

        If item IsNot Nothing Then
            ' Non-virtual items need the KeepTestedItemsList scheduling setting, otherwise only a
            ' warning is shown; virtual items go straight to the report whatever that setting is.
            If (item.ItemType <> MyriadItemTypes.Virtual) AndAlso (Not Log.StationSettings.Scheduling.KeepTestedItemsList) Then
                MessageBox.Show("To see a list of the items that were considered you need to turn on the 'Keep a list of each item tested but rejected for each position in the Scheduled Log...' setting on the Scheduler tab in Station Settings and then re-schedule", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                Try
                    Dim newWindow As ReportWindow = SchedulingReports.RunTestedLogItemsReport(Me, MyriadDatabase, _Log, item.LogItem, False)
                    If newWindow IsNot Nothing Then newWindow.OpenReportItemDelegate = AddressOf OpenReportItemHandlerAsync
                    ExitMethod2(DebugMode.Normal, "Success")
                Catch ex As Exception
                    ReportError("displaying the Schedule Discrepancy Report", ex, False)
                    ExitMethod2(DebugMode.Normal, "Failed")
                End Try
            End If
        End If

    End Sub
#End Region

#Region "Jump to date/time commands"
    ''' <summary>
    ''' These jump commands are settable properties and their can-execute functions always return
    ''' True, so they stay enabled.
    ''' </summary>
    Public Property JumpToPreviousHourStartCommand As DelegateCommand
    Private Function CanJumpToPreviousHourStart() As Boolean
        Return True
    End Function

    Public Property JumpToNextHourStartCommand As DelegateCommand
    Private Function CanJumpToNextHourStart() As Boolean
        Return True
    End Function

    Public Property JumpToDateTimeCommand As DelegateCommand

    ''' <summary>
    ''' The optional caller type parameter tells the handler what kind of input invoked the jump.
    ''' </summary>
    Public Property JumpToNowCommand As DelegateCommand(Of DelegateCommandCallerTypeEnum?)

#End Region

#Region "ScrollItemUp"

    Public Property ScrollItemUpCommand As DelegateCommand
    Private Function CanScrollItemUp() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Remembers the highlighted row, scrolls one row up and then updates the selection. With Shift
    ''' held the selection runs from an anchor to the new highlight; without Shift the old selection
    ''' is dropped and the new highlight becomes the anchor for a later Shift move.
    ''' </summary>
    Public Sub ScrollItemUpByUser()

        ''  Save the highlit item
        Dim savedHighlitSequence As New LogItemSequence
        If _VisibleLogViewItems IsNot Nothing Then
            savedHighlitSequence = _VisibleLogViewItems.HighlitSequence
        End If

        ' The call is not awaited, so the highlight read below is whatever state the scroll has
        ' reached when control returns here.
        ScrollUpByAsync(1)

        If _VisibleLogViewItems IsNot Nothing Then

            ''  This is what we should be seeing
            Dim isShiftPressed As Boolean = False
            ' The WPF Keyboard query is made through DispatchService so that it runs on the
            ' dispatcher thread.
            DispatchService.Invoke(Sub() isShiftPressed = (Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift)))

            If isShiftPressed Then
                ' The anchor is only set when there is none, so repeated Shift moves keep
                ' extending from the first row. The row highlighted before the scroll is
                ' preferred, so the row the user started on is part of the selection.
                If (_SelectionStartItemSequence.SequenceBase = 0) Then
                    If (savedHighlitSequence.SequenceBase > 0) Then
                        SelectionStartItemSequence = savedHighlitSequence
                    Else
                        SelectionStartItemSequence = _VisibleLogViewItems.HighlitSequence
                    End If
                End If
                SelectionEndItemSequence = _VisibleLogViewItems.HighlitSequence
                SelectionMode = LogItemSelectedEnum.Selected
            Else
                ' A Cut selection survives plain navigation, so the user can move to the paste
                ' point without losing what was cut.
                If (SelectionMode <> LogItemSelectedEnum.Cut) Then
                    ClearSelection()
                    SelectionStartItemSequence = _VisibleLogViewItems.HighlitSequence
                End If
            End If

        End If

    End Sub

#End Region

#Region "ScrollItemDown"

    Public Property ScrollItemDownCommand As DelegateCommand
    ''' <summary>
    ''' Unlike scrolling up, scrolling down is disabled until the visible item list exists.
    ''' </summary>
    Private Function CanScrollItemDown() As Boolean
        If _VisibleLogViewItems Is Nothing Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Mirror of ScrollItemUpByUser for one row down, with the same Shift, anchor and Cut rules.
    ''' </summary>
    Public Sub ScrollItemDownByUser()

        ''  Save the highlit item
        Dim savedHighlitSequence As New LogItemSequence
        If _VisibleLogViewItems IsNot Nothing Then
            savedHighlitSequence = _VisibleLogViewItems.HighlitSequence
        End If

        ScrollDownByAsync(1)

        If _VisibleLogViewItems IsNot Nothing Then

            ''  This is what we should be seeing
            Dim isShiftPressed As Boolean = False
            DispatchService.Invoke(Sub() isShiftPressed = (Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift)))

            If isShiftPressed Then
                If (_SelectionStartItemSequence.SequenceBase = 0) Then
                    If (savedHighlitSequence.SequenceBase > 0) Then
                        SelectionStartItemSequence = savedHighlitSequence
                    Else
                        SelectionStartItemSequence = _VisibleLogViewItems.HighlitSequence
                    End If
                End If
                SelectionEndItemSequence = _VisibleLogViewItems.HighlitSequence
                SelectionMode = LogItemSelectedEnum.Selected
            Else
                If (SelectionMode <> LogItemSelectedEnum.Cut) Then
                    ClearSelection()
                    SelectionStartItemSequence = _VisibleLogViewItems.HighlitSequence
                End If
            End If

        End If

    End Sub

#End Region

    Public Property ScrollPageUpCommand As DelegateCommand
    Private Function CanScrollPageUp() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' A first press moves the highlight to the top row. A press when the top row, or no row, is
    ''' already highlighted scrolls up by one page less one row, so one row stays in view; with 12
    ''' rows shown it scrolls 11.
    ''' </summary>
    Public Sub ScrollPageUp()
        ' The caller type is taken from the call stack and only used to tag the metric.
        Dim callerType As DelegateCommandCallerTypeEnum = GetDelegateCommandCallerType(New StackTrace)
        MetricsWatcher.TrackEvent("ScrollPageUp", New Dictionary(Of String, String) From {{"callerType", callerType.ToString}}, Nothing)
        UpdateUserLastActive()
        If _VisibleLogViewItems IsNot Nothing Then
            If _VisibleLogViewItems.HighlitIndex <= 0 Then
                ScrollUpByAsync(_NumberItemsToDisplay - 1)
            Else
                _VisibleLogViewItems.HighlitIndex = 0
            End If
        End If
    End Sub

    Public Property ScrollPageDownCommand As DelegateCommand
    Private Function CanScrollPageDown() As Boolean
        If _VisibleLogViewItems Is Nothing Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Mirror of ScrollPageUp: the highlight first jumps to the last row, and the next press
    ''' scrolls by _NumberItemsToDisplay - 1. With an empty list, Count - 1 is -1, so the comparison
    ''' holds and it scrolls.
    ''' </summary>
    Public Sub ScrollPageDown()
        Dim callerType As DelegateCommandCallerTypeEnum = GetDelegateCommandCallerType(New StackTrace)
        MetricsWatcher.TrackEvent("ScrollPageDown", New Dictionary(Of String, String) From {{"callerType", callerType.ToString}}, Nothing)
        UpdateUserLastActive()
        If _VisibleLogViewItems IsNot Nothing Then
            If _VisibleLogViewItems.HighlitIndex >= _VisibleLogViewItems.Count - 1 Then
                ScrollDownByAsync(_NumberItemsToDisplay - 1)
            Else
                _VisibleLogViewItems.HighlitIndex = _VisibleLogViewItems.Count - 1
            End If
        End If
    End Sub

#Region "Ribbon"
    Private Sub Ribbon_Loaded(sender As Object, e As RoutedEventArgs)
        ' The sender is cast straight to Ribbon, so this handler is only meant to be attached to a
        ' Ribbon's Loaded event.
        SetupRibbon(CType(sender, Ribbon), True)
    End Sub

    Private Sub Ribbon_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Marking the right-button release as handled stops it from routing on past the ribbon.
        ' Both conditions are always evaluated because And does not short-circuit.
        If e.ChangedButton = MouseButton.Right And e.ButtonState = MouseButtonState.Released Then
            e.Handled = True
        End If
    End Sub
#End Region

#Region "Mouse events"
    ''' <summary>
    ''' Taking focus on any click lets the key handlers below, such as the Apps key, reach this
    ''' control. Errors from Focus are ignored so a click can never throw.
    ''' </summary>
    Private Sub LogView_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        Try
            Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The context-menu key opens the highlighted row's menu as a right click would, but Logo rows
    ''' get none. The key is always marked handled, even when no menu opens.
    ''' </summary>
    Private Sub LogView_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
        If e.Key = Key.Apps Then
            e.Handled = True
            If _VisibleLogViewItems?.HighlitItem Is Nothing Then Return
            If (_VisibleLogViewItems.HighlitItem.ItemType = MyriadItemTypes.Logo) Then Return
            ' ContainerFromItem gives Nothing when the row has no generated container, for example
            ' when it is scrolled out of view, and then nothing opens.
            Dim parentFrameworkElement As FrameworkElement = CType(LogItemsListBox.ItemContainerGenerator.ContainerFromItem(_VisibleLogViewItems.HighlitItem), FrameworkElement)
            If parentFrameworkElement IsNot Nothing Then
                ' The container's Tag is set to this view before its menu opens.
                parentFrameworkElement.Tag = Me
                Dim contextView As LogItemView = HelperWpf.FindVisualChild(Of LogItemView)(parentFrameworkElement)
                If contextView IsNot Nothing Then
                    Dim contextMenu As ContextMenu = contextView.ContextMenu
                    ' Placing the menu on the row container makes it appear next to the
                    ' highlighted row and not at the mouse pointer.
                    contextMenu.PlacementTarget = parentFrameworkElement
                    contextMenu.IsOpen = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any click, wheel turn or key press in the list counts as user activity.
    ''' </summary>
    Private Sub LogItemsListBox_MouseDown(sender As Object, e As MouseButtonEventArgs)
        UpdateUserLastActive()
    End Sub

    Private Sub LogItemsListBox_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        UpdateUserLastActive()
    End Sub

    Private Sub LogItemsListBox_KeyDown(sender As Object, e As KeyEventArgs)
        UpdateUserLastActive()
    End Sub

    Private Sub LogView_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.MouseWheel

        ' One standard wheel notch is a Delta of 120. CInt rounds to even, so 240 scrolls 2 rows,
        ' 180 scrolls 2 and 60 scrolls 0.
        Dim numItemsToScroll As Integer = CInt(Math.Abs(e.Delta) / 120)

        ''  Save the highlit item
        Dim savedHighlitSequence As New LogItemSequence
        If _VisibleLogViewItems IsNot Nothing Then
            savedHighlitSequence = _VisibleLogViewItems.HighlitSequence
        End If

        ' A positive Delta scrolls up. Each direction first checks its can-execute function, so a
        ' wheel turn down does nothing while there is no list.
        If e.Delta > 0 Then
            ''  Scroll up
            If CanScrollItemUp() Then ScrollUpByAsync(numItemsToScroll)
        Else
            ''  Scroll down
            If CanScrollItemDown() Then ScrollDownByAsync(numItemsToScroll)
        End If

        ' Applies the same Shift, anchor and Cut rules as the keyboard single-row scroll.
        If _VisibleLogViewItems IsNot Nothing Then

            ''  This is what we should be seeing
            Dim isShiftPressed As Boolean = False
            DispatchService.Invoke(Sub() isShiftPressed = (Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift)))

            If isShiftPressed Then
                If (_SelectionStartItemSequence.SequenceBase = 0) Then
                    If (savedHighlitSequence.SequenceBase > 0) Then
                        SelectionStartItemSequence = savedHighlitSequence
                    Else
                        SelectionStartItemSequence = _VisibleLogViewItems.HighlitSequence
                    End If
                End If
                SelectionEndItemSequence = _VisibleLogViewItems.HighlitSequence
                SelectionMode = LogItemSelectedEnum.Selected
            Else
                If (SelectionMode <> LogItemSelectedEnum.Cut) Then
                    ClearSelection()
                    SelectionStartItemSequence = _VisibleLogViewItems.HighlitSequence
                End If
            End If

        End If

    End Sub
#End Region

    ''' <summary>
    ''' Works out how many rows fit in the list and returns True only when that number changed, so
    ''' the caller can skip a refresh when it did not.
    ''' </summary>
    Private Function RecalculateLogItemDisplayCount() As Boolean
        ''  The height of the log items depends on whether FullHeight items are being shown
        Dim standardHeight As Double = 30
        If (CurrentUser IsNot Nothing) AndAlso (_TilePreferences IsNot Nothing) Then
            If (_TilePreferences.DoubleHeight) Then
                standardHeight = 50
                If (_CurrentUser?.Preferences?.Layout IsNot Nothing) Then
                    If (_CurrentUser?.Preferences?.Layout.ShowLargeFonts) Then
                        standardHeight = 75
                    End If
                End If
            Else
                If (_CurrentUser?.Preferences?.Layout IsNot Nothing) Then
                    If (_CurrentUser?.Preferences?.Layout.ShowLargeFonts) Then
                        standardHeight = 45
                    End If
                End If
            End If
        End If

        ' Ten rows are assumed until the list box has been laid out and has a height.
        Dim newNumItemsToDisplay As Integer = 10
        If LogItemsListBox.ActualHeight > 0 Then
            ' The height is floored at 20 to keep the result bounded. For example, 600 px of
            ' double-height rows with large fonts gives 600 / 75 = 8 rows.
            newNumItemsToDisplay = CInt(LogItemsListBox.ActualHeight / Math.Max(20, standardHeight))
        End If
        If (newNumItemsToDisplay = _NumberItemsToDisplay) Then
            Return False
        Else
            _NumberItemsToDisplay = newNumItemsToDisplay
            Return True
        End If
    End Function

    ''' <summary>
    ''' The async preference update is started and not awaited, so it may finish after this handler
    ''' returns.
    ''' </summary>
    Private Sub DoubleHeightCheckBox_Checked(sender As Object, e As RoutedEventArgs)
        UserDisplayPrefsChangedAsync()
    End Sub

#Region "Set Auto-mode commands"
    ''' <summary>
    ''' Both Qae mode commands stay disabled while no _Qae is attached.
    ''' </summary>
    Private Function CanToggleQaeMode() As Boolean
        If _Qae Is Nothing Then Return False
        Return True
    End Function
    Public Property ToggleQaeModeCommand As DelegateCommand
    Private Function CanChangeQaeMode(newMode As QaeModeEnum?) As Boolean
        If _Qae Is Nothing Then Return False
        Return True
    End Function
    Public Property ChangeQaeModeCommand As DelegateCommand(Of QaeModeEnum?)
    ''' <summary>
    ''' Read from the per-user registry on every get; a missing value reads as 0, which hides the
    ''' button.
    ''' </summary>
    Public ReadOnly Property ShowAutoModeButton As Boolean
        Get
            Return BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_CURRENT_USER, PlayoutSettingsCore.SharedHkcuRegistryKey & "\LogView", "ShowAutoModeButton", 0) <> 0
        End Get
    End Property
#End Region

    Public ReadOnly Property RequestJumpToMediaItemCommand As DelegateCommand
    ''' <summary>
    ''' Enabled only for a highlighted row with a log item whose MediaId is positive.
    ''' </summary>
    Private Function CanExecuteRequestJumpToMediaItem() As Boolean
        If _VisibleLogViewItems?.HighlitItem?.LogItem Is Nothing Then Return False
        Return _VisibleLogViewItems.HighlitItem.LogItem.MediaId > 0
    End Function
    ''' <summary>
    ''' The metric is recorded before the recheck, so refused attempts are counted too. The command
    ''' does not move anything itself; it raises a notification carrying the media ID and StationId
    ''' for a listener to handle.
    ''' </summary>
    Private Sub ExecuteRequestJumpToMediaItem()
        Dim callerType As DelegateCommandCallerTypeEnum = GetDelegateCommandCallerType(New StackTrace)
        MetricsWatcher.TrackEvent("JumpToMediaItem", New Dictionary(Of String, String) From {{"callerType", callerType.ToString}}, Nothing)
        If Not CanExecuteRequestJumpToMediaItem() Then Exit Sub

        RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.LogView, New JumpToMediaIdRequestNotificationMessage(_VisibleLogViewItems.HighlitItem.LogItem.MediaId, StationId)))

    End Sub

    Public ReadOnly Property MixdownSelectionCommand As DelegateCommand
    Public ReadOnly Property MixdownSelectionToMediaItemCommand As DelegateCommand
    ''' <summary>
    ''' Mixdown, mixdown to media item and export all need more than one item selected.
    ''' </summary>
    Private Function CanMixdownSelection() As Boolean
        Return HasMultipleSelection
    End Function
    Public ReadOnly Property ExportSelectionCommand As DelegateCommand
    Private Function CanExportSelection() As Boolean
        Return HasMultipleSelection
    End Function

    Public ReadOnly Property AddToPadCommand As DelegateCommand
    ''' <summary>
    ''' Phono rows can be added to the pad without a media ID; every other row needs a positive
    ''' MediaId.
    ''' </summary>
    Private Function CanExecuteAddToPad() As Boolean
        If _VisibleLogViewItems?.HighlitItem?.LogItem Is Nothing Then Return False
        If _VisibleLogViewItems.HighlitItem.ItemType = MyriadItemTypes.Phono Then Return True
        Return _VisibleLogViewItems.HighlitItem.LogItem.MediaId > 0

    End Function
#Region "Log Tile Preferences"
#End Region

#Region "Multi-select"
#End Region


End Class
