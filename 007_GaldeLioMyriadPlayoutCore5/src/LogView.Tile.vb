Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

''' <summary>
''' LogView's part as a tile: starting, its commands, the log-editing events it raises for the
''' host, the jog wheel, and what it does with other tiles' notifications and the QAE's
''' promotions.
''' </summary>
Partial Public Class LogView

#Region "Tile"

    ''' <summary>
    ''' Shows the log from now, following playout
    ''' </summary>
    Public Async Sub StartTile() Implements IViewTile.StartTile
        ' The flag is set before the log check, so QAE promotions are followed later even if no
        ' log was open when the tile started; with no log, only the first jump to now is skipped.
        _IsTileStarted = True
        If _Log Is Nothing Then Return
        Await JumpToNowAsync()
    End Sub

    ''' <summary>
    ''' SegEditItem raises this with the database, station, chosen item and the current sequence's
    ''' display items; the handler decides what editor to open.
    ''' </summary>
    Public Event LogSegEditItem As IViewTileScheduledLog.SegEditItemEventHandler Implements IViewTileScheduledLog.LogSegEditItem
    Public Event ScheduleHours(sender As IViewTileScheduledLog, e As IViewTileScheduledLog.ScheduleHoursEventArgs) Implements IViewTileScheduledLog.ScheduleHours

#End Region

#Region "Commands"

    ''' <summary>
    ''' These properties return fields that InitialiseCommands creates, so they stay Nothing until
    ''' it has run; bindings made earlier get no command.
    ''' </summary>
    Public ReadOnly Property PlayItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTilePlayout.PlayItemCommand
        Get
            Return _PlayLogItemCommand
        End Get
    End Property

    Public ReadOnly Property CueItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTileQae.CueItemCommand
        Get
            Return _CueLogItemCommand
        End Get
    End Property

    Public ReadOnly Property PreviewItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTileQae.PreviewItemCommand
        Get
            Return _PreviewItemCommand
        End Get
    End Property

    Public ReadOnly Property EditItemCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _EditItemCommand
        End Get
    End Property

    Public ReadOnly Property DeleteItemCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _DeleteItemCommand
        End Get
    End Property

    ''' <summary>
    ''' The bound handler toggles the item's soft-deleted state; a Nothing parameter makes it use
    ''' the multiple selection, or else the highlighted row.
    ''' </summary>
    Public ReadOnly Property SoftDeleteRestoreItemCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _SoftDeleteRestoreItemCommand
        End Get
    End Property

    ''' <summary>
    ''' ReplaceItemAsync uses the highlighted row when the parameter is Nothing, and works only for
    ''' media item types.
    ''' </summary>
    Public ReadOnly Property ReplaceItemCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _ReplaceItemCommand
        End Get
    End Property

    Public ReadOnly Property AddNewItemCommand As DelegateCommand(Of MyriadItemTypes?)
        Get
            Return _AddNewItemCommand
        End Get
    End Property

    Public ReadOnly Property FillHourRangeInLogCommand As DelegateCommand
        Get
            Return _FillHourRangeInLogCommand
        End Get
    End Property

    Public ReadOnly Property ImportHourIntoLogCommand As DelegateCommand
        Get
            Return _ImportHourIntoLogCommand
        End Get
    End Property

    Public ReadOnly Property SegEditCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _SegEditCommand
        End Get
    End Property

    ''' <summary>
    ''' Its CanExecute looks only at the shared clipboard and the open log, not at the target row;
    ''' PasteItemsAsync checks the target itself.
    ''' </summary>
    Public ReadOnly Property PasteItemsCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _PasteItemsCommand
        End Get
    End Property

    ''' <summary>
    ''' Creates the commands the view's buttons, menus and keys bind to
    ''' </summary>
    Private Sub InitialiseCommands()
        RefreshDisplayCommand = New DelegateCommand(AddressOf RefreshDisplay)
        ' Report commands with a second delegate are enabled only when that delegate returns True;
        ' the summary report has none, so it is always enabled.
        _RunScheduleWarningsReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduleWarningsReport, AddressOf CanExecuteRunScheduleWarningsReport)
        _RunScheduleSummaryReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduleSummaryReport)
        _RunScheduleDiscrepanciesReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduleDiscrepanciesReport, AddressOf CanExecuteRunScheduleDiscrepanciesReport)
        _RunTestedLogItemsReportCommand = New DelegateCommand(Of LogItemViewModel)(AddressOf ExecuteRunTestedLogItemsReport, AddressOf CanExecuteRunTestedLogItemsReport)
        _RunScheduledHourInfoReportCommand = New DelegateCommand(AddressOf ExecuteRunScheduledHourInfoReport, AddressOf CanExecuteRunScheduledHourInfoReport)

        JumpToPreviousHourStartCommand = New DelegateCommand(AddressOf JumpToPreviousHourStartByUser, AddressOf CanJumpToPreviousHourStart)
        ' JumpToNextHourStartAsync returns a Task, so it is wrapped in an Async Sub lambda to fit
        ' the command's Action signature.
        JumpToNextHourStartCommand = New DelegateCommand(Async Sub() Await JumpToNextHourStartAsync(), AddressOf CanJumpToNextHourStart)
        JumpToDateTimeCommand = New DelegateCommand(AddressOf JumpToDateTimeAsync)
        JumpToNowCommand = New DelegateCommand(Of PlayoutCoreShared.DelegateCommandCallerTypeEnum?)(AddressOf JumpToNowByUser)
        ScrollItemUpCommand = New DelegateCommand(AddressOf ScrollItemUpByUser, AddressOf CanScrollItemUp)
        ScrollItemDownCommand = New DelegateCommand(AddressOf ScrollItemDownByUser, AddressOf CanScrollItemDown)
        ScrollPageUpCommand = New DelegateCommand(AddressOf ScrollPageUp, AddressOf CanScrollPageUp)
        ScrollPageDownCommand = New DelegateCommand(AddressOf ScrollPageDown, AddressOf CanScrollPageDown)

        ToggleQaeModeCommand = New DelegateCommand(AddressOf ToggleQaeModeAsync, AddressOf CanToggleQaeMode)
        ChangeQaeModeCommand = New DelegateCommand(Of DbCoreShared.QaeModeEnum?)(AddressOf ChangeQaeModeAsync, AddressOf CanChangeQaeMode)
        _RequestJumpToMediaItemCommand = New DelegateCommand(AddressOf ExecuteRequestJumpToMediaItem, AddressOf CanExecuteRequestJumpToMediaItem)
        _MixdownSelectionCommand = New DelegateCommand(AddressOf ExecuteMixdownSelection, AddressOf CanMixdownSelection)
        _MixdownSelectionToMediaItemCommand = New DelegateCommand(AddressOf ExecuteMixdownSelectionToMediaItem, AddressOf CanMixdownSelection)
        _ExportSelectionCommand = New DelegateCommand(AddressOf ExecuteExportSelection, AddressOf CanExportSelection)

        _ClearClipboardCommand = New DelegateCommand(AddressOf ClearClipboard)
        _ClearSelectionCommand = New DelegateCommand(AddressOf ClearSelection)
        _CopyItemsCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf ExecuteCopyHighlitItem, AddressOf CanExecuteCopyHighlitItem)
        ' The lambda ignores its item argument, so the command is enabled for any row once the
        ' clipboard holds log items and a log is open.
        _PasteItemsCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf PasteItemsAsync, Function(item) PlayoutCoreShared.Clipboard.HasLogItems AndAlso _Log IsNot Nothing)

        _PreviewItemCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(AddressOf PreviewItemAsync)
        ' If(mode, ...) makes a Nothing parameter, such as a binding with no CommandParameter,
        ' mean Play here and Item for the cue command below. Both commands run the same method and
        ' differ only in this default.
        _PlayLogItemCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(Async Sub(mode) Await QuickCueHighlitItemAsync(If(mode, QuickPlayMediaModeEnum.Play)))
        _CueLogItemCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(Async Sub(mode) Await QuickCueHighlitItemAsync(If(mode, QuickPlayMediaModeEnum.Item)))
        _EditItemCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf EditItemAsync)
        _DeleteItemCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf DeleteItemByUserAsync)
        ' The Async Sub wrapper is bound because a command needs an Action. The Task version stays
        ' callable by code that must await it.
        _SoftDeleteRestoreItemCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf SoftDeleteRestoreItemByUserAsync)
        _ReplaceItemCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf ReplaceItemAsync)
        _AddNewItemCommand = New DelegateCommand(Of MyriadItemTypes?)(AddressOf AddNewItemAsync)
        _FillHourRangeInLogCommand = New DelegateCommand(AddressOf FillHourRangeInLogAsync)
        _ImportHourIntoLogCommand = New DelegateCommand(AddressOf ImportHourIntoLogAsync)
        _SegEditCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf SegEditItem)
        InitialiseCutAndSwapCommands()
        InitialiseChainTypeCommands()
    End Sub

    ''' <summary>
    ''' Shows the hour before the one at the top of the view
    ''' </summary>
    Private Async Sub JumpToPreviousHourStartByUser()
        UpdateUserLastActive()
        ' SequenceBase 0 means there is no base sequence, so the current UTC time is used instead,
        ' and the converted value is discarded. For example, with the view based at 14:00 UTC,
        ' 13:00 is passed; with no base at 09:25, 08:25 is passed.
        Dim baseDateUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(_BaseLogItemSequence.SequenceBase)
        If _BaseLogItemSequence.SequenceBase = 0 Then baseDateUtc = Date.UtcNow
        Await JumpToHourStartAsync(baseDateUtc.AddHours(-1))
    End Sub

    ''' <summary>
    ''' Cues (or, in Play mode, plays) the highlit log item's media on a free player
    ''' </summary>
    Private Async Function QuickCueHighlitItemAsync(playMode As QuickPlayMediaModeEnum) As Task
        UpdateUserLastActive()
        ' Any missing link in the chain yields Nothing: no highlighted row, no log item or no
        ' media. The method then returns without cueing.
        Dim mediaItem As MediaItem = _VisibleLogViewItems?.HighlitItem?.LogItem?.MediaItem
        If mediaItem Is Nothing OrElse _MediaEngine Is Nothing Then Return
        ' A deep copy is handed to the engine, so the player never holds the MediaItem object that
        ' belongs to the displayed log item.
        Await PlayoutCoreShared.QuickCueMediaItemAsync(mediaItem.DeepCopy(), playMode, MediaEngCoreShared.PlayMediaSourceEnum.OnScreen,
                                                       PlayerOrderSettings.ItemTypesEnum.Automatic, _MediaEngine, _MyriadDatabaseBasic, False)
    End Function

    ''' <summary>
    ''' Inserts the copied items after the given (or highlit) item, in their order; cut items are moved there
    ''' </summary>
    Private Async Sub PasteItemsAsync(item As QaeLogItemViewModel)
        UpdateUserLastActive()
        Dim items As LogItems = PlayoutCoreShared.Clipboard.GetLogItems()
        ' The explicit item wins; otherwise the highlighted row is the target. The paste goes
        ' after it.
        Dim target As LogItem = If(item, _VisibleLogViewItems?.HighlitItem)?.LogItem
        If items Is Nothing OrElse target Is Nothing OrElse _Log Is Nothing Then Return
        ' Only a Yes result allows the paste. Every other result, including a partial one,
        ' silently leaves the log unchanged.
        If PlayoutCoreShared.CanEditHourResult(_Log, target.SequenceBaseDateTimeUtc, True) <> PlayoutCoreShared.CanEditHourResultEnum.Yes Then Return
        ' A missing user, permission set or log permission counts as no mass-edit right. This
        ' value decides which insert positions the log will give.
        Dim canMassEdit As Boolean = If(CurrentUser?.MyriadPermissions?.Log?.CanMassEditLog, False)
        ' In cut mode the items are moved, not copied. The display is re-read only when the move
        ' reports success. The Return stops the copy loop below from also inserting duplicates.
        If SelectionMode = LogItemSelectedEnum.Cut Then
            If MoveCutItemsAfter(target, canMassEdit) Then Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveSequence, True, RestartNotificationEnum.Instant, False)
            Return
        End If
        ' afterSequence moves to each newly written item, so the clipboard order is kept. For
        ' example, A, B, C pasted after T give T, A, B, C rather than T, C, B, A.
        Dim afterSequence As LogItemSequence = target.ItemSequence
        Using New WaitCursor
            For Each copied As LogItem In items
                copied.ItemSequence = _Log.GetInsertSequenceAfter(afterSequence, canMassEdit, False)
                ' A sequence base of 0 means the log found no insert position. The first such
                ' case, or a failed write, stops the loop, and items written before it stay in the
                ' log.
                If copied.ItemSequence.SequenceBase = 0 OrElse Not _Log.WriteNewItem(copied, False) Then Exit For
                afterSequence = copied.ItemSequence
            Next
        End Using
        ' The display is re-read even after a partial paste, keeping the selection by sequence so
        ' the target stays highlighted.
        Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveSequence, True, RestartNotificationEnum.Instant, False)
    End Sub

    ''' <summary>
    ''' Asks the host to open the item, with the items around it, in a segue editor
    ''' </summary>
    Private Sub SegEditItem(item As QaeLogItemViewModel)
        UpdateUserLastActive()
        ' The same fallback as pasting applies: an explicit item, else the highlighted row. With
        ' neither, no event is raised.
        Dim logItem As LogItem = If(item, _VisibleLogViewItems?.HighlitItem)?.LogItem
        If logItem Is Nothing Then Return
        RaiseEvent LogSegEditItem(Me, New IViewTileScheduledLog.SegEditLogItemEventArgs(MyriadDatabaseBasic, StationId, logItem, CurrentSequenceLogDisplayItems))
    End Sub

#End Region

#Region "Jog wheel and keys"

    ''' <summary>
    ''' Moves the highlight one item back or forward
    ''' </summary>
    Public Sub DoJog(jog As IJogable.JogDirection) Implements IJogable.DoJog
        ' Any other jog direction does nothing.
        Select Case jog
            Case IJogable.JogDirection.Backwards
                ScrollItemUpByUser()
            Case IJogable.JogDirection.Forwards
                ScrollItemDownByUser()
        End Select
    End Sub

    ''' <summary>
    ''' The shuttle scrolls a page each way while held past half its travel, an item otherwise
    ''' </summary>
    Public Sub DoShuttleStart(shuttleAmount As Integer) Implements IJogable.DoShuttleStart
        ' Starting goes through the change handler, so the shuttle's first position scrolls at
        ' once rather than waiting for the next change.
        DoShuttleChanged(shuttleAmount)
    End Sub

    Public Sub DoShuttleChanged(shuttleAmount As Integer) Implements IJogable.DoShuttleChanged
        ' Select Case takes the first matching case, so each page case must stay above its item
        ' case. For example, -7 scrolls a page up, -3 an item up, 0 nothing, 3 an item down and 5
        ' a page down.
        Select Case shuttleAmount
            Case Is <= -5
                ScrollPageUp()
            Case Is < 0
                ScrollItemUpByUser()
            Case Is >= 5
                ScrollPageDown()
            Case Is > 0
                ScrollItemDownByUser()
        End Select
    End Sub

    Public Sub DoShuttleFinish() Implements IJogable.DoShuttleFinish
        ' Releasing the shuttle clears any scrolling still in progress, so the view does not keep
        ' moving.
        ClearLogScrolling()
    End Sub

    ''' <summary>
    ''' Play/Pause previews the highlit item
    ''' </summary>
    Public Sub DoPlayPause() Implements IMediaView.DoPlayPause
        ' Preview always uses Item mode here, unlike the command's own default, which is taken
        ' when the parameter is Nothing.
        If _PreviewItemCommand.CanExecute(QuickPlayMediaModeEnum.Item) Then _PreviewItemCommand.Execute(QuickPlayMediaModeEnum.Item)
    End Sub

    ''' <summary>
    ''' Enter edits the highlit item
    ''' </summary>
    Public Sub DoPlayHook() Implements IMediaView.DoPlayHook
        Dim item As QaeLogItemViewModel = _VisibleLogViewItems?.HighlitItem
        ' The edit command has no CanExecute delegate, so it is run directly whenever a
        ' highlighted row has a log item.
        If item?.LogItem IsNot Nothing Then _EditItemCommand.Execute(item)
    End Sub

#End Region

#Region "Notifications and QAE"

    ''' <summary>
    ''' Another tile changed the log of this station (a new item, a saved segue): the display is
    ''' read again; a request to show a media item in the log highlights it when it is shown
    ''' </summary>
    Private Async Sub _EventSubscriber_OnNextEvent(sender As EventSubscriber, e As EventSubscriber.OnNextEventEventArgs) Handles _EventSubscriber.OnNextEvent
        ' Select Case True runs the first case whose condition is True. Notifications of any other
        ' type fall through and are ignored.
        Select Case True
            Case TypeOf e.Notification.Message Is LogItemSavedNotificationMessage
                ' Saves on other stations are ignored, and a save on this station re-reads the log
                ' with the selection kept by sequence.
                If DirectCast(e.Notification.Message, LogItemSavedNotificationMessage).StationId <> StationId Then Return
                Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveSequence, True, RestartNotificationEnum.Instant, True)
            Case TypeOf e.Notification.Message Is SegueSavedNotificationMessage
                If DirectCast(e.Notification.Message, SegueSavedNotificationMessage).StationId <> StationId Then Return
                Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveSequence, True, RestartNotificationEnum.Instant, True)
            ' Requests whose source is the log view are excluded, so the view does not act again
            ' on a request it sent itself.
            Case TypeOf e.Notification.Message Is JumpToMediaIdRequestNotificationMessage AndAlso e.Notification.Source <> EventNotificationStructure.SourceEnum.LogView
                Dim request = DirectCast(e.Notification.Message, JumpToMediaIdRequestNotificationMessage)
                If request.StationId <> StationId OrElse _VisibleLogViewItems Is Nothing Then Return
                ' Only rows currently shown are searched. If the media is not visible nothing
                ' happens, and if it appears more than once, the first visible row wins.
                Dim shown As QaeLogItemViewModel = _VisibleLogViewItems.FirstOrDefault(Function(i) i?.LogItem IsNot Nothing AndAlso i.LogItem.MediaId = request.MediaId)
                If shown IsNot Nothing Then _VisibleLogViewItems.HighlitSequence = shown.LogItem.ItemSequence
        End Select
    End Sub

    ''' <summary>
    ''' The QAE started its next item: while following playout, the view moves on with it
    ''' </summary>
    Private Async Sub _Qae_ActiveItemPromotedEvent(sender As QnxtAudioEngine, e As QaeBase.QaeItemEventArgs) Handles _Qae.ActiveItemPromotedEvent
        ' Promotions before StartTile has run, or of items that are not log items, are ignored.
        If Not _IsTileStarted OrElse e?.Item?.LogItem Is Nothing Then Return
        ' When the user has scrolled away from playout, the view stays where it is.
        If Not IsFollowingPlayback Then Return
        ' The jump runs on the application's dispatcher, the thread the WPF view belongs to,
        ' whatever thread raised the engine event.
        Await Application.Current.Dispatcher.InvokeAsync(Async Function()
                                                              Await JumpToNowAsync()
                                                          End Function)
    End Sub

#End Region

End Class
