' Handles drag-and-drop and copy-to-clipboard for the log view. As a drag source it accepts log
' rows other than hour starts and builds the payload. As a drop target it sorts the hovered
' element into scroll borders, jump-to-now button, trash can or log row, and sets the allowed
' effects. A one-shot timer auto-scrolls the list while a drag rests on a border. Selection start,
' end and mode are shared state read by the copy, cut, paste, preview, replace and swap commands,
' and each setter refreshes the dependent notifications and CanExecute states. Copy reads the
' selected range from the log, clears play history, puts the items on the shared clipboard and
' then clears the selection.
Imports System.ComponentModel
Imports System.Device.Location
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports GongSolutions.Wpf.DragDrop
Imports Microsoft.AspNet.SignalR.Client.Infrastructure
Imports Prism.Commands
Imports ___BRDataAccess.GaldeLio.Common5
Imports ___BRDataAccess.GaldeLio.Common5.Shared
Imports ___BRDataAccess.GaldeLio.Common5.WpfUtils
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class LogView
    Inherits UserControl
    Implements IViewTilePlayout, IViewTileEngine, IViewTileQae,
               IViewTileDatabase, IViewTileHardware, IViewTileScheduledLog, IViewTileDatabaseBasic,
               IViewTileNotification, IViewTilePreferences, IViewTileStation, INotifyPropertyChanged, IDropTarget, IDragSource, IJogable, IViewTileSmartInfoSource

    ''' <summary>
    ''' The setter stores the command without raising a change notification, so a binding only sees
    ''' a value assigned before it first reads the property.
    ''' </summary>
    Public Property ChangeRestOfHourChainTypeCommand As DelegateCommand(Of LogItemChainTypeEnum?)
        Get
            Return _ChangeRestOfHourChainTypeCommand
        End Get
        Set(value As DelegateCommand(Of LogItemChainTypeEnum?))
            _ChangeRestOfHourChainTypeCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Allows the change only when the highlit hour is editable, its section uses VariableLogTimes,
    ''' and the highlit item is not an hour start with Reference 0. For example, a saved music item
    ''' in a VariableLogTimes hour gives True, and an hour start with Reference 0 gives False.
    ''' </summary>
    Private Function CanChangeRestOfHourChainType(ByVal newChainType As LogItemChainTypeEnum?) As Boolean
        ' Returning Nothing from a Boolean function yields False, so a non-editable hour disables
        ' the command.
        If Not Me.IsHighlitHourEditable Then Return Nothing

        ' Any hour mode other than VariableLogTimes is rejected before the item type is checked.
        If Me._VisibleLogViewItems.HighlitItem.LogItem.ParentSectionHourMode <> DbCoreShared.QaeModeEnum.VariableLogTimes Then
            Return False

        ElseIf _
    Me._VisibleLogViewItems.HighlitItem.LogItem.ItemType = MyriadMediaEngineCore5.MyriadItemTypes.HourStart _
    And Me._VisibleLogViewItems.HighlitItem.LogItem.Reference = 0 Then
            Return False

        Else
            Return True
        End If
    End Function

#Region "IDragSource Implementations"

    ''' <summary>
    ''' Rejects a null drag info, a source that is not a QaeLogItemViewModel, a source without a
    ''' LogItem, and hour starts. Every other row can be dragged.
    ''' </summary>
    Public Function CanStartDrag(dragInfo As GongSolutions.Wpf.DragDrop.IDragInfo) As Boolean Implements GongSolutions.Wpf.DragDrop.IDragSource.CanStartDrag
        If dragInfo Is Nothing Then Return False

        With dragInfo
            Dim sourceItem As QaeLogItemViewModel = TryCast(.SourceItem, QaeLogItemViewModel)
            If sourceItem Is Nothing Then Return False

            ' Editability only decides whether Move is offered; a non-editable item can still be
            ' dragged as a copy.
            Dim sourceItemEditable As Boolean = PlayoutCoreShared.IsLogItemEditable(sourceItem.LogItem, _Log,, True)

            If sourceItem.LogItem Is Nothing Then
                Return False

            ElseIf sourceItem.LogItem.ItemType = MyriadItemTypes.HourStart Then
                ' do not drag hour start items

                Return False

            Else
                ' The payload targets receive is what GetNewViewItem builds from the source
                ' LogItem, the log's item type details (Nothing when no log is loaded) and the
                ' attributes station.
                Dim data As QaeLogItemViewModel = PlayoutCoreShared.GetNewViewItem(_MyriadDatabaseBasic,
                                                                                   _Log?.MyriadItemTypeDetailsDictionary,
                                                                                   sourceItem.LogItem,
                                                                                   _AttributesStationId)
                .Data = data    ' WARNING: Reset the .Data field each time a source (particularly a media item in the Siow)  needs to be resolved
'                   this allows a pre-resolved source to be managed without having to reload it from the database

                If sourceItemEditable Then
                    ' The drop target later narrows this to the single effect it accepts in
                    ' DragOver.
                    .Effects = DragDropEffects.Copy Or DragDropEffects.Move
                Else
                    .Effects = DragDropEffects.Copy
                End If

                Return True

            End If
        End With
    End Function

    Public Sub DragCancelled() Implements GongSolutions.Wpf.DragDrop.IDragSource.DragCancelled
        ' this routine does not need to do anything: everything has been done already by the individual communication specific target classes
    End Sub

    Public Sub Dropped(dropInfo As GongSolutions.Wpf.DragDrop.IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDragSource.Dropped
        ' this routine does not need to do anything: everything has been done already by the individual communication specific target classes
    End Sub

    ''' <summary>
    ''' No clean-up is performed when the operation ends, whatever the resulting effect.
    ''' </summary>
    Public Sub DragDropOperationFinished(operationResult As DragDropEffects, dragInfo As GongSolutions.Wpf.DragDrop.IDragInfo) Implements GongSolutions.Wpf.DragDrop.IDragSource.DragDropOperationFinished
    End Sub

    Public Sub StartDrag(dragInfo As GongSolutions.Wpf.DragDrop.IDragInfo) Implements GongSolutions.Wpf.DragDrop.IDragSource.StartDrag
        ' There's no need to use this class to start the drag: the sorce is an attribute set by the source QaeItemContainerInfo control, and returned by the joint CommunicationBase source GetDragObject function
    End Sub

#End Region

    ''' <summary>
    ''' True while a drag is over an ordinary element of the view. ClearLogScrolling resets it, and
    ''' a change notification is raised only when the value actually changes.
    ''' </summary>
    Public Property IsValidDragOverActive As Boolean
        Get
            Return _IsValidDragOverActive
        End Get
        Set(value As Boolean)
            If Not _IsValidDragOverActive.Equals(value) Then
                _IsValidDragOverActive = value
                NotifyPropertyChanged("IsValidDragOverActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' One-shot timer behind drag auto-scrolling. It is created lazily by SetLogScrollTimerAction,
    ''' and WithEvents lets the Elapsed handler attach through Handles.
    ''' </summary>
    Private WithEvents _LogScrollTimer As System.Timers.Timer

    ''' <summary>
    ''' Stops any pending tick and restarts a 250 ms countdown for the new action. Hovering the up
    ''' border therefore scrolls first after 250 ms, and the Elapsed handler then repeats every 100
    ''' ms.
    ''' </summary>
    Private Sub SetLogScrollTimerAction(ByVal action As LogScrollTimerActionEnum)
        If _LogScrollTimer Is Nothing Then
            _LogScrollTimer = New System.Timers.Timer With{
                .Interval = 250,
                .AutoReset = False
            }
        Else
            _LogScrollTimer.Stop
            _LogScrollTimer.Interval = 250
        End If
        ' The action is stored before Start so the next tick reads the new value rather than the
        ' old one.
        _LogScrollTimerAction = action
        _LogScrollTimer.Start
    End Sub

    ''' <summary>
    ''' Cancels any pending tick, resets the action to None and drops the drag-over flag. DragOver
    ''' calls this for an empty drop and for a trash-can hover, and the Disable tick calls it too.
    ''' </summary>
    Public Sub ClearLogScrolling()
        If _LogScrollTimer IsNot Nothing Then
            _LogScrollTimer.Stop
        End If
        _LogScrollTimerAction = LogScrollTimerActionEnum.None

        IsValidDragOverActive = False
    End Sub

    ''' <summary>
    ''' None does nothing, and Disable clears all scrolling state. The scroll actions scroll once
    ''' and re-arm. Any exception is swallowed, and because the re-arm is then skipped, the
    ''' repetition stops.
    ''' </summary>
    Private Sub _LogScrollTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _LogScrollTimer.Elapsed
        Try
            Select Case _LogScrollTimerAction
                Case LogScrollTimerActionEnum.None
                    Return
                Case LogScrollTimerActionEnum.Disable
                    ClearLogScrolling
                    Return
                Case LogScrollTimerActionEnum.ScrollUp
                    ' ScrollUp passes the highlit index plus one; with index 3 that is 4.
                    ' ScrollDown passes the remaining count; with 20 items and index 3 that is 17.
                    ScrollUpByAsync(VisibleLogViewItems.HighlitIndex + 1)
                Case LogScrollTimerActionEnum.ScrollDown
                    ScrollDownByAsync(VisibleLogViewItems.Count - VisibleLogViewItems.HighlitIndex)
            End Select
            ' AutoReset is False, so the timer fires once per Start; re-arming here at 100 ms is
            ' what keeps scrolling going while the drag stays on a border.
            If _LogScrollTimerAction = LogScrollTimerActionEnum.ScrollDown Or
               _LogScrollTimerAction = LogScrollTimerActionEnum.ScrollUp Then
                _LogScrollTimer.Interval = 100
                _LogScrollTimer.Start
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Leaving schedules Disable instead of clearing at once. Any DragOver within 250 ms replaces
    ''' that action, so brief exits over child edges do not cancel scrolling.
    ''' </summary>
    Private Sub LogView_PreviewDragLeave(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.PreviewDragLeave

        SetLogScrollTimerAction(LogScrollTimerActionEnum.Disable)
    End Sub
#Region "IDropTarget Implementations"

    ''' <summary>
    ''' Called repeatedly while a drag hovers. The nested ReferenceEquals checks pick the branch by
    ''' the visual element under the pointer: up border, down border, jump-to-now button, trash can,
    ''' or else an ordinary element such as a log row.
    ''' </summary>
    Public Sub DragOver(dropInfo As GongSolutions.Wpf.DragDrop.IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.DragOver
        Dim destItem As QaeLogItemViewModel, sourceItem As QaeLogItemViewModel, sourceLogItem As LogItem, mediaItems As List(Of MediaItemViewModel)

        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            ClearLogScrolling()
            dropInfo.NotHandled = True
            Return
        End If

        With dropInfo    ' GongSolutions.Wpf.DragDrop.IDropInfo
            If Not Object.ReferenceEquals(.VisualTargetItem, LogScrollUpBorder) Then
                If Not Object.ReferenceEquals(.VisualTargetItem, LogScrollDownBorder) Then
                    If Not Object.ReferenceEquals(.VisualTargetItem, JumpToNowButton) Then
                        If Not Object.ReferenceEquals(.VisualTargetItem, TrashCanButton) Then
                            IsValidDragOverActive = True
                            ' Re-arming with None cancels any pending scroll once the pointer is
                            ' back over ordinary content.
                            SetLogScrollTimerAction(LogScrollTimerActionEnum.None)

                            ' is the target a log item?
                            destItem = TryCast(.TargetItem, QaeLogItemViewModel)
                            If destItem Is Nothing Then
                                .NotHandled = True
                            Else
                                ' An hour start with LogReference 0 is dropped on as a whole hour.
                                ' Copy is offered only if the user may mass-edit and the hour
                                ' passes the edit check.
                                If destItem.ItemType = MyriadItemTypes.HourStart And destItem.LogReference = 0 Then
                                    ' Determine whether new hour OK

                                    ' get the hour time at the top of the drop
                                    Dim utcHourTime As DateTime = LogItemSequence.GetUtcDateTimeFromSequenceBase(destItem.LogItem.ItemSequence.SequenceBase)
                                    ' InsertPosition is a flags value. With the Before bit set and
                                    ' SequenceIndex 0, the drop lands above the hour's first row,
                                    ' so the previous hour is tested; an hour start for 14:00 UTC
                                    ' becomes 13:00.
                                    If (.InsertPosition And RelativeInsertPosition.BeforeTargetItem) > 0 _
                            AndAlso destItem.LogItem.ItemSequence.SequenceIndex = 0 Then
                                        ' The drop occurs at the top of the first item in the hour: go back one hour
                                        utcHourTime = utcHourTime.AddHours(-1)
                                    End If

                                    ' Only an explicit CanMassEditLog of False blocks the drop. A
                                    ' missing user or missing permissions give Nothing,
                                    ' GetValueOrDefault turns that into False, and Not makes it
                                    ' True. A CanEditHourResult of 0 is treated as permission.
                                    If Not (CurrentUser?.MyriadPermissions?.Log?.CanMassEditLog = False).GetValueOrDefault() _
                            AndAlso PlayoutCoreShared.CanEditHourResult(_Log, utcHourTime, True) = 0 Then
                                        ' allowed to drop in the hour that's hightlit
                                        ' allow this drop
                                        .Effects = DragDropEffects.Copy
                                        .NotHandled = True
                                    End If
                                Else
                                    ' A row that cannot be edited refuses every kind of drop.
                                    If Not PlayoutCoreShared.IsLogItemEditable(destItem.LogItem, _Log, True, True) Then
                                        .Effects = DragDropEffects.None
                                        Return
                                    End If

                                    ' drop into a log item

                                    sourceLogItem = DbCoreShared.GetLogItemFromObject(.Data)
                                    If sourceLogItem IsNot Nothing Then
                                        ' Check if we are moving a source onto itself
                                        If sourceLogItem.Reference = destItem.LogItem.Reference Then
                                            .Effects = DragDropEffects.None
                                            Return
                                        End If

                                        ' The source is a log item so always allowed. 
                                        ' Display the drop target        
                                        .DropTargetAdorner = GongSolutions.Wpf.DragDrop.DropTargetAdorners.Insert
                                        ' Holding Ctrl forces a copy. Otherwise the item moves,
                                        ' unless it is locked, in which case no drop is allowed.
                                        If (.KeyStates And DragDropKeyStates.ControlKey) = DragDropKeyStates.ControlKey Then
                                            .Effects = DragDropEffects.Copy

                                        Else
                                            If MyriadLog.IsItemLocked(sourceLogItem, True, True) Then
                                                ' the source item is locked: do not allow the drag
                                                .Effects = DragDropEffects.None

                                            Else
                                                .Effects = DragDropEffects.Move

                                            End If
                                        End If

                                        Return
                                    End If

                                    ' An empty media list falls through to the single media item
                                    ' check below.
                                    mediaItems = TryCast(.Data, List(Of MediaItemViewModel))
                                    If mediaItems IsNot Nothing AndAlso mediaItems.Count > 0 Then
                                        ' dragging a list of media items
                                        ' all (or no) items are allowed: display the drop target              
                                        .DropTargetAdorner = GongSolutions.Wpf.DragDrop.DropTargetAdorners.Insert
                                        .Effects = DragDropEffects.Copy
                                        Return
                                    End If

                                    ' If the payload is neither a log item nor media, Effects is
                                    ' not set here.
                                    If DbCoreShared.GetMediaItemFromObject(.Data) IsNot Nothing Then
                                        ' all sources are allowed: display the drop target              
                                        .DropTargetAdorner = GongSolutions.Wpf.DragDrop.DropTargetAdorners.Insert
                                        .Effects = DragDropEffects.Copy

                                    End If

                                End If
                            End If

                        Else
                            ' Only a QaeLogItemViewModel that CanDeleteItem accepts can be moved
                            ' to the trash can. Scrolling is cleared so the list stays still while
                            ' the drag rests there.
                            sourceItem = TryCast(.Data, QaeLogItemViewModel)
                            If sourceItem Is Nothing Then
                                ' don't allow a drop that doesn't include a QaeLogItemViewModel
                                .Effects = DragDropEffects.None

                            ElseIf Not CanDeleteItem(sourceItem) Then
                                ' source item not in the log
                                .Effects = DragDropEffects.None

                            Else
                                ClearLogScrolling()
                                .Effects = DragDropEffects.Move
                            End If
                        End If
                    Else
                        ' hightover the jump to navigation button:
                        If LogTilePreferences Is Nothing OrElse LogTilePreferences.EnableNavigationButtonsDragOver Then
                            Me.JumpToNowCommand.Execute(PlayoutCoreShared.DelegateCommandCallerTypeEnum.Button)
                        End If

                        .Effects = DragDropEffects.None
                    End If
                Else
                    ' Re-arming only on a change of action stops repeated DragOver events from
                    ' resetting the 250 ms delay before scrolling could ever begin.
                    If _LogScrollTimerAction <> LogScrollTimerActionEnum.ScrollDown Then
                        SetLogScrollTimerAction(LogScrollTimerActionEnum.ScrollDown)
                    End If

                    ' Copy keeps the cursor showing a valid drag while it rests on a scroll
                    ' border.
                    .Effects = DragDropEffects.Copy
                End If
            Else
                ' Same rule as the down border: the countdown starts only when the action changes
                ' to ScrollUp.
                If _LogScrollTimerAction <> LogScrollTimerActionEnum.ScrollUp Then
                    SetLogScrollTimerAction(LogScrollTimerActionEnum.ScrollUp)
                End If

                .Effects = DragDropEffects.Copy
            End If
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Reports every exception raised during a drag as handled.
    ''' </summary>
    Public Function TryCatchOccurredException(exception As Exception) As Boolean Implements GongSolutions.Wpf.DragDrop.IDragSource.TryCatchOccurredException
        Return True
    End Function

    ''' <summary>
    ''' The value is cast with CType, so a PreferencesBase of any other type fails the cast. A
    ''' display refresh is scheduled after 1250 ms only when a log is loaded and the tile has
    ''' started. Both property names are notified because LogTilePreferences reads the same field.
    ''' </summary>
    Public Property TilePreferences As PreferencesBase
        Get
            Return _TilePreferences
        End Get
        Set(Value As PreferencesBase)
            If _TilePreferences Is Nothing OrElse Not _TilePreferences.Equals(Value) Then
                _TilePreferences = CType(Value, LogTilePreferences)
                If _TilePreferences IsNot Nothing AndAlso _Log IsNot Nothing AndAlso _IsTileStarted Then
                    RefreshDisplayDelayed(1250, True)
                End If
                NotifyPropertyChanged("TilePreferences")
                NotifyPropertyChanged("LogTilePreferences")
            End If
        End Set
    End Property

    Public ReadOnly Property LogTilePreferences As LogTilePreferences
        Get
            Return _TilePreferences
        End Get
    End Property

    ''' <summary>
    ''' Assigning through the setter means defaults trigger the same refresh and notifications as
    ''' any other change.
    ''' </summary>
    Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
        TilePreferences = New LogTilePreferences()
    End Sub

    ''' <summary>
    ''' Returns PlayoutCoreShared.Clipboard, the object that ExecuteCopyHighlitItem writes to and
    ''' ClearClipboard empties.
    ''' </summary>
    Public ReadOnly Property MyriadClipboard As PlayoutCoreShared.MyriadClipboard
        Get
            Return PlayoutCoreShared.Clipboard
        End Get
    End Property

    Public Property SelectionMode As LogItemSelectedEnum
        Get
            Return _SelectionMode
        End Get
        Set(value As LogItemSelectedEnum)
            If Not _SelectionMode.Equals(value) Then
                _SelectionMode = value
                NotifyPropertyChanged("SelectionMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The start setter also re-evaluates paste, and the end setter re-evaluates preview and
    ''' replace. Both raise HasMultipleSelection because it depends on both ends.
    ''' </summary>
    Public Property SelectionStartItemSequence As LogItemSequence
        Get
            Return _SelectionStartItemSequence
        End Get
        Set(value As LogItemSequence)
            If Not _SelectionStartItemSequence.Equals(value) Then
                _SelectionStartItemSequence = value
                NotifyPropertyChanged("SelectionStartItemSequence")
                NotifyPropertyChanged("HasMultipleSelection")
                PasteItemsCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Public Property SelectionEndItemSequence As LogItemSequence
        Get
            Return _SelectionEndItemSequence
        End Get
        Set(value As LogItemSequence)
            If Not _SelectionEndItemSequence.Equals(value) Then
                _SelectionEndItemSequence = value
                NotifyPropertyChanged("SelectionEndItemSequence")
                NotifyPropertyChanged("HasMultipleSelection")
                PreviewItemCommand.RaiseCanExecuteChanged()
                ReplaceItemCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A SequenceBase of zero on either end means there is no selection. Otherwise the result is
    ''' True when the two ends differ, so a single item selected as start equals end gives False.
    ''' </summary>
    Public ReadOnly Property HasMultipleSelection As Boolean
        Get
            If _SelectionStartItemSequence.SequenceBase = 0 Or _SelectionEndItemSequence.SequenceBase = 0 Then
                Return False
            Else
                Return Not _SelectionStartItemSequence.IsSameSequence(_SelectionEndItemSequence)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the selected items when the whole range is editable, and Nothing otherwise. The
    ''' reason is the verb placed in the messages, such as "cut" in "You can only cut multiple
    ''' items…". Messages are shown only when silentMode is False.
    ''' </summary>
    Private Function IsSelectionFullyEditable(ByVal reason As String, ByVal silentMode As Boolean) As List(Of LogItem)
        Dim items As List(Of LogItem)

        ' The range must lie within one hour, meaning both ends share a SequenceBase.
        If SelectionStartItemSequence.SequenceBase <> SelectionEndItemSequence.SequenceBase Then
            If Not silentMode Then
                MessageBox.Show(String.Format("You can only {0} multiple items that are in the same hour", reason), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            Return Nothing
        End If

        If _CurrentSequenceLogDisplayItems Is Nothing Then Return Nothing

        ' The display snapshot is read under its lock and ordered by hour, then by index, before
        ' filtering to the range.
        SyncLock _CurrentSequenceLogDisplayItemsLock
            items = _CurrentSequenceLogDisplayItems.OrderBy(Function(i) i.ItemSequence.SequenceBase) _
                                                   .ThenBy(Function(i) i.ItemSequence.SequenceIndex) _
                                                   .Where(Function(i) i.ItemSequence.IsInRange(SelectionStartItemSequence, SelectionEndItemSequence)) _
                                                   .ToList()
        End SyncLock

        If items Is Nothing OrElse items.Count = 0 Then
            If Not silentMode Then
                MessageBox.Show(String.Format("There are no items to {0} in the current selection", reason), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            Return Nothing
        End If

        If items.Where(Function(i) i.ItemType = MyriadItemTypes.HourStart).Any() Then
            If Not silentMode Then
                MessageBox.Show(String.Format("You cannot {0} a selection that includes an Hour Start", reason), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            Return Nothing
        End If

        For Each item As LogItem In items
            ' Stops at the first item that cannot be edited. silentMode is passed on so that check
            ' can report on its own terms.
            If Not PlayoutCoreShared.IsLogItemEditable(item, _Log, True, silentMode) Then
                Return Nothing
            End If
        Next

        Return items
    End Function

    Public ReadOnly Property ClearClipboardCommand As DelegateCommand
        Get
            Return _ClearClipboardCommand
        End Get
    End Property

    ''' <summary>
    ''' A Cut or swap selection is cleared together with the clipboard data, while an ordinary
    ''' highlight survives. Paste is then re-evaluated against the empty clipboard.
    ''' </summary>
    Private Sub ClearClipboard()
        UpdateUserLastActive()
        If SelectionMode = LogItemSelectedEnum.Cut Or IsSwapModeActive Then
            ClearSelection()
        End If
        MyriadClipboard.ClearData()
        PasteItemsCommand.RaiseCanExecuteChanged()
    End Sub

    Public ReadOnly Property ClearSelectionCommand As DelegateCommand
        Get
            Return _ClearSelectionCommand
        End Get
    End Property

    ''' <summary>
    ''' Each assignment goes through its setter, so the notifications fire. The four commands are
    ''' then re-evaluated, and swap mode is switched off last.
    ''' </summary>
    Public Sub ClearSelection()
        SelectionStartItemSequence = Nothing
        SelectionEndItemSequence = Nothing
        SelectionMode = LogItemSelectedEnum.None
        CopyItemsCommand.RaiseCanExecuteChanged()
        CutItemsCommand.RaiseCanExecuteChanged()
        PasteItemsCommand.RaiseCanExecuteChanged()
        SwapItemCommand.RaiseCanExecuteChanged()
        IsSwapModeActive = False
    End Sub

    Public ReadOnly Property CopyItemsCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _CopyItemsCommand
        End Get
    End Property

    ''' <summary>
    ''' Only items with a positive LogReference can be copied.
    ''' </summary>
    Private Function CanExecuteCopyHighlitItem(ByVal item As QaeLogItemViewModel) As Boolean
        If item Is Nothing Then
            Return False
        Else
            Return item.LogReference > 0
        End If
    End Function

    ''' <summary>
    ''' Copies the current selection to the clipboard, or only the given item when nothing is
    ''' selected. The range is read again from the log, items are refused if the range holds an hour
    ''' start, and play history is cleared before storing.
    ''' </summary>
    Private Sub ExecuteCopyHighlitItem(ByVal item As QaeLogItemViewModel)
        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum
        Dim properties As Dictionary(Of String, String)
        Dim dm As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(dm, "", "ExecuteCopyHighlitItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayoutCore5\LogItems\View\LogView.xaml.vb", 8848)

        ' The metrics event records how the command was invoked, taken from the call stack, and
        ' whether a range was selected.
        callerType = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace())
        properties = New Dictionary(Of String, String) From {{"callerType", callerType.ToString()}, {"HasMultipleSelection", HasMultipleSelection.ToString()}}
        MetricsWatcher.TrackEvent("CopyItem", properties, Nothing)

        UpdateUserLastActive()

        If item?.LogItem Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No DestItem", "ExecuteCopyHighlitItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayoutCore5\LogItems\View\LogView.xaml.vb", 8860)
            Return
        End If

        ' With no selection, the item becomes a one-item selection so the range read below covers
        ' exactly it.
        If SelectionMode = LogItemSelectedEnum.None Then
            ClearSelection()
            SelectionStartItemSequence = item.LogItem.ItemSequence
            SelectionEndItemSequence = item.LogItem.ItemSequence
            SelectionMode = LogItemSelectedEnum.Selected
        End If

        Using wc As New WaitCursor()
            Dim startSequence As LogItemSequence = SelectionStartItemSequence
            Dim endSequence As LogItemSequence = SelectionEndItemSequence
            ' Puts the ends in order so that a selection made upward reads the same range as one
            ' made downward; for example, an end at index 2 before a start at index 7 becomes 2 to
            ' 7.
            If startSequence.IsAfter(endSequence) Then
                startSequence = SelectionEndItemSequence
                endSequence = SelectionStartItemSequence
            End If

            ' Items are read again from the log with all additional info, rather than taken from
            ' the display snapshot.
            Dim items As LogItems = _Log.ReadItems(startSequence, endSequence, LogItem.AdditionalInfoEnum.All, "", False)
            If items Is Nothing OrElse items.Count = 0 Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "no items read from database", "ExecuteCopyHighlitItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayoutCore5\LogItems\View\LogView.xaml.vb", 8887)
                Return
            End If

            If items.Any(Function(i) i.ItemType = MyriadItemTypes.HourStart) Then
                ' Turns off the wait-cursor override so the message box shows a normal cursor.
                wc.DisableCursorOverride = True
                MessageBox.Show("You cannot copy a selection that includes an Hour Start item", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ClearSelection()
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Cannot copy selection including Hour start", "ExecuteCopyHighlitItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayoutCore5\LogItems\View\LogView.xaml.vb", 8896)
                Return
            End If

            ' Pasted copies start unplayed. Locations are set to 0, state and failure to Nothing,
            ' played time to MinValue and played length to zero, and only the Played and Failed
            ' bits are cleared from the status.
            items.ToList().ForEach(Sub(i)
                                       i.PlayingLocation = 0
                                       i.PlayingState = Nothing
                                       i.PlayedDateTime = DateTime.MinValue
                                       i.PlayedLocation = 0
                                       i.FailureCode = Nothing
                                       i.PlayedLength = TimeSpan.Zero
                                       i.ItemStatus = i.ItemStatus And Not (LogItemStatusEnum.Played Or LogItemStatusEnum.Failed)
                                   End Sub)

            Dim toast As New Xceed.Wpf.Toolkit.MaterialToast(LogItemsListBox, Xceed.Wpf.Toolkit.MaterialToastLocationEnum.BottomCenter) With {
                .SlidingDirection = Orientation.Vertical,
                .Content = String.Format("Copied {0} item{1} to the clipboard", items.Count, If(items.Count > 1, "s", "")),
                .DisplayTime = TimeSpan.FromSeconds(2),
                .HideOnClick = True,
                .IsCloseButtonVisible = False,
                .CornerRadius = New CornerRadius(3)
            }
            toast.ShowToast()

            ' Paste is re-evaluated because the clipboard now holds items, and the selection is
            ' cleared once the copy is stored.
            PlayoutCoreShared.Clipboard.SetLogItems(items)
            ClearSelection()
            PasteItemsCommand.RaiseCanExecuteChanged()

            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ExecuteCopyHighlitItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayoutCore5\LogItems\View\LogView.xaml.vb", 8933)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the stored cut command as is.
    ''' </summary>
    Public ReadOnly Property CutItemsCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _CutItemsCommand
        End Get
    End Property

    End Class
