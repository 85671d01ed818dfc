Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Microsoft.Win32
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui.Reports
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

''' <summary>
''' LogView's editing rules (who may edit, delete or drop which item, and when), cut and swap, the
''' last item put in the bin, exports and mixdowns of a selection, the hour an import starts at,
''' report rows opened in the view, and the view's own trace lines.
''' </summary>
Partial Public Class LogView

#Region "Names and trace"

    ''' <summary>The Information slot a log item keeps each value in</summary>
    Private Enum InformationEnum
        ''' <summary>The reference of the source a story or item came from</summary>
        ItemReference = 1
    End Enum

    ''' <summary>The statuses the view picks items by</summary>
    Private NotInheritable Class LogItemStatuses
        ''' <summary>An item the unscheduler emptied (no longer required): it is marked Bad</summary>
        Public Const Unscheduled As LogItemStatusEnum = LogItemStatusEnum.Bad
    End Class

    Private Sub Begin(info As String, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.EnterMethod2(Common5.DebugMode.Normal, info, method, file, line)
    End Sub

    Private Sub [End](Optional info As String = "", <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
        ___BRDebug.ExitMethod2(Common5.DebugMode.Normal, info, method, file, line)
    End Sub

#End Region

#Region "Editing rules"

    Private _LastTrashedLogItem As LogItem
    ''' <summary>
    ''' The item last dropped on the bin (deleted), until the station changes or the tile stops
    ''' </summary>
    Public Property LastTrashedLogItem As LogItem
        Get
            Return _LastTrashedLogItem
        End Get
        Set(value As LogItem)
            If value IsNot _LastTrashedLogItem Then
                _LastTrashedLogItem = value
                NotifyPropertyChanged(NameOf(LastTrashedLogItem))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whether the user may edit the hour of the highlit item
    ''' </summary>
    Public ReadOnly Property IsHighlitHourEditable As Boolean
        Get
            Dim logItem As LogItem = _VisibleLogViewItems?.HighlitItem?.LogItem
            Return logItem IsNot Nothing AndAlso CanEditHour(logItem.SequenceBaseDateTimeUtc)
        End Get
    End Property

    ''' <summary>
    ''' The log may be edited by the user (no user: unrestricted); the hour on air only with the
    ''' permission to edit it anywhere or where this location controls the air
    ''' </summary>
    Private Function CanEditHour(hourUtc As Date) As Boolean
        If _Log Is Nothing Then Return False
        Dim permissions As LogPermissions = CurrentUser?.MyriadPermissions?.Log
        If permissions IsNot Nothing AndAlso Not permissions.CanEditLog Then Return False
        Dim hourStartUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(LogItemSequence.GetSequenceBaseFromUtcDateTime(hourUtc))
        If hourStartUtc > Date.UtcNow OrElse hourStartUtc.AddHours(1) <= Date.UtcNow Then Return True
        If permissions Is Nothing OrElse permissions.CanEditOnAirHourAnywhere Then Return True
        Dim onAirControl As OnAirControl = TryCast(_Log, MyriadLog)?.OnAirControl
        Return onAirControl Is Nothing OrElse onAirControl.IsController
    End Function

    ''' <summary>
    ''' The item may be changed in full: its hour may be edited by the user, and it is not locked,
    ''' playing or played
    ''' </summary>
    Private Function CanFullyEditItem(item As QaeLogItemViewModel) As Boolean
        If item?.LogItem Is Nothing Then Return False
        Return CanEditHour(item.LogItem.SequenceBaseDateTimeUtc) AndAlso PlayoutCoreShared.IsLogItemEditable(item.LogItem, _Log)
    End Function

    ''' <summary>
    ''' The item opens in its editor: one that may be fully edited, or a played item (its notes)
    ''' </summary>
    Private Function CanViewEditItem(item As QaeLogItemViewModel) As Boolean
        If item?.LogItem Is Nothing Then Return False
        Return CanFullyEditItem(item) OrElse item.LogItem.EffectiveItemType = MyriadItemTypes.Played
    End Function

    Private Function CanDeleteItem(item As QaeLogItemViewModel) As Boolean
        Return CanFullyEditItem(item)
    End Function

    ''' <summary>
    ''' An item may be dropped or restored while its hour may be edited and it is not playing or
    ''' played (a dropped item may be restored)
    ''' </summary>
    Private Function CanSoftDeleteItem(item As QaeLogItemViewModel) As Boolean
        If item?.LogItem Is Nothing OrElse Not CanEditHour(item.LogItem.SequenceBaseDateTimeUtc) Then Return False
        With item.LogItem
            Return (.ItemStatus And (LogItemStatusEnum.Playing Or LogItemStatusEnum.Played)) = 0 AndAlso
                Not MyriadLog.IsItemLocked(.ItemFlags, .PlayingLocation, .PlayingState, False, True)
        End With
    End Function

    ''' <summary>
    ''' The item's chain type may become newChain: it is another chain type and the item may be
    ''' changed
    ''' </summary>
    Private Shared Function CanChangeLogItemChainType(item As QaeLogItemViewModel, newChain As LogItemChainTypeEnum, log As ILog, silentMode As Boolean) As Boolean
        If item?.LogItem Is Nothing OrElse log Is Nothing OrElse item.LogItem.ChainType = newChain Then Return False
        Return PlayoutCoreShared.IsLogItemEditable(item.LogItem, log, True, silentMode)
    End Function

    ''' <summary>
    ''' Sets the highlit (or given) item's chain type and shows the log again
    ''' </summary>
    Private Async Function ChangeItemChainTypeAsync(item As QaeLogItemViewModel, newChain As LogItemChainTypeEnum) As Task
        UpdateUserLastActive()
        If Not CanChangeLogItemChainType(item, newChain, _Log, False) Then Return
        If Await _Log.SetItemChainTypeAsync(item.LogItem.ItemSequence, newChain, False) Then
            Await RefreshDisplayAsync()
        End If
    End Function

    Private Sub InitialiseChainTypeCommands()
        _ChangeHighlitItemChainTypeCommand = New DelegateCommand(Of LogItemChainTypeEnum?)(
            Async Sub(newChain) Await ChangeItemChainTypeAsync(_VisibleLogViewItems?.HighlitItem, newChain.Value), AddressOf CanChangeHighlitItemChainType)
        _ToggleItemChainTypeCommand = New DelegateCommand(Of QaeLogItemViewModel)(
            Async Sub(item) Await ChangeItemChainTypeAsync(item, If(item.LogItem.ChainType = LogItemChainTypeEnum.WeakChain, LogItemChainTypeEnum.CanSeparate, LogItemChainTypeEnum.WeakChain)),
            AddressOf CanToggleItemChainType)
    End Sub

#End Region

#Region "Cut and swap"

    Public ReadOnly Property SwapItemCommand As DelegateCommand(Of QaeLogItemViewModel)
        Get
            Return _SwapItemCommand
        End Get
    End Property

    ''' <summary>
    ''' The first item of a swap is picked (selected); the next item picked swaps places with it
    ''' </summary>
    Public Property IsSwapModeActive As Boolean
        Get
            Return _IsSwapModeActive
        End Get
        Set(value As Boolean)
            If _IsSwapModeActive <> value Then
                _IsSwapModeActive = value
                NotifyPropertyChanged(NameOf(IsSwapModeActive))
            End If
        End Set
    End Property

    Private Sub InitialiseCutAndSwapCommands()
        _CutItemsCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf ExecuteCutHighlitItem, AddressOf CanExecuteCopyHighlitItem)
        _SwapItemCommand = New DelegateCommand(Of QaeLogItemViewModel)(AddressOf ExecuteSwapItemAsync, AddressOf CanExecuteCopyHighlitItem)
    End Sub

    ''' <summary>
    ''' Puts the selection (or the item alone) on the clipboard to be moved where it is pasted
    ''' </summary>
    Private Sub ExecuteCutHighlitItem(item As QaeLogItemViewModel)
        UpdateUserLastActive()
        If item?.LogItem Is Nothing OrElse _Log Is Nothing Then Return
        If SelectionMode = LogItemSelectedEnum.None Then
            SelectionStartItemSequence = item.LogItem.ItemSequence
            SelectionEndItemSequence = item.LogItem.ItemSequence
        End If
        Dim items As List(Of LogItem) = IsSelectionFullyEditable("cut", False)
        If items Is Nothing Then
            ClearSelection()
            Return
        End If
        Dim cutItems As New LogItems
        cutItems.AddRange(items)
        PlayoutCoreShared.Clipboard.SetLogItems(cutItems)
        SelectionMode = LogItemSelectedEnum.Cut
        PasteItemsCommand.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Moves the cut items, in their order, to after target; the clipboard and selection are
    ''' cleared
    ''' </summary>
    Private Function MoveCutItemsAfter(target As LogItem, canMassEdit As Boolean) As Boolean
        Dim items As LogItems = PlayoutCoreShared.Clipboard.GetLogItems()
        If items Is Nothing OrElse Not PlayoutCoreShared.IsLogItemEditable(target, _Log, True) Then Return False
        Dim beforeSequence As LogItemSequence = _Log.ReadNextItemSequence(target.ItemSequence)
        Using New WaitCursor
            For Each cutItem As LogItem In items
                If cutItem.ItemSequence.IsSameSequence(target.ItemSequence) Then Continue For
                If _Log.MoveLogItem(cutItem.ItemSequence, beforeSequence, canMassEdit, False).SequenceBase = 0 Then Exit For
            Next
        End Using
        PlayoutCoreShared.Clipboard.ClearData()
        ClearSelection()
        Return True
    End Function

    Private Async Sub ExecuteSwapItemAsync(item As QaeLogItemViewModel)
        UpdateUserLastActive()
        If item?.LogItem Is Nothing OrElse _Log Is Nothing Then Return
        If Not IsSwapModeActive Then
            ClearSelection()
            SelectionStartItemSequence = item.LogItem.ItemSequence
            SelectionEndItemSequence = item.LogItem.ItemSequence
            SelectionMode = LogItemSelectedEnum.Selected
            IsSwapModeActive = True
            Return
        End If
        Dim first As LogItemSequence = SelectionStartItemSequence
        Dim second As LogItemSequence = item.LogItem.ItemSequence
        ClearSelection()
        If first.IsSameSequence(second) Then Return
        If first.IsAfter(second) Then
            Dim later As LogItemSequence = first
            first = second
            second = later
        End If
        Dim firstItem As LogItem = _Log.ReadItem(first.Reference, LogItem.AdditionalInfoEnum.None)
        Dim secondItem As LogItem = _Log.ReadItem(second.Reference, LogItem.AdditionalInfoEnum.None)
        If Not PlayoutCoreShared.IsLogItemEditable(firstItem, _Log, True) OrElse Not PlayoutCoreShared.IsLogItemEditable(secondItem, _Log, True) Then Return
        Dim canMassEdit As Boolean = If(CurrentUser?.MyriadPermissions?.Log?.CanMassEditLog, False)
        Using New WaitCursor
            Dim afterFirst As LogItemSequence = _Log.ReadNextItemSequence(first)
            If afterFirst.IsSameSequence(second) Then
                _Log.MoveLogItem(second, first, canMassEdit, False)
            Else
                _Log.MoveLogItem(first, second, canMassEdit, False)
                _Log.MoveLogItem(second, afterFirst, canMassEdit, False)
            End If
        End Using
        Await RefreshDisplayAsync()
    End Sub

#End Region

#Region "Display"

    ''' <summary>
    ''' Waits the delay, then (unless cancelled meanwhile) reads and shows the log again
    ''' </summary>
    Private Async Function RefreshDisplayDelayed(delayIntervalMsec As Integer, cancelToken As CancellationToken, silentMode As Boolean) As Task(Of Boolean)
        Try
            Await Task.Delay(delayIntervalMsec, cancelToken)
        Catch ex As TaskCanceledException
            Return False
        End Try
        Return Await Dispatcher.InvokeAsync(Function() ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveIndex, True, RestartNotificationEnum.Delayed, silentMode)).Task.Unwrap()
    End Function

    ''' <summary>
    ''' The row height changed: as many rows as now fit are shown
    ''' </summary>
    Private Async Sub UserDisplayPrefsChangedAsync()
        UpdateUserLastActive()
        RecalculateLogItemDisplayCount()
        Await ReadAndUpdateLogDisplayAsync(PreserveLogViewSelection.PreserveIndex, True, RestartNotificationEnum.Delayed, True)
    End Sub

    ''' <summary>
    ''' A row opened in a report: a log item is shown highlit, an hour is shown from its start
    ''' </summary>
    Private Async Sub OpenReportItemHandlerAsync(sender As ReportWindow, e As ReportWindow.OpenResultItemEventArgs)
        UpdateUserLastActive()
        Dim reference As Object = e?.Item?.Reference
        If TypeOf reference Is LogItem Then
            Dim sequence As LogItemSequence = DirectCast(reference, LogItem).ItemSequence
            If Await JumpToAsync(sequence, 0) AndAlso _VisibleLogViewItems IsNot Nothing Then _VisibleLogViewItems.HighlitSequence = sequence
        ElseIf TypeOf reference Is Date Then
            Await JumpToHourStartAsync(DirectCast(reference, Date))
        End If
    End Sub

#End Region

#Region "Import, export and mixdown"

    ''' <summary>
    ''' The first hour from the current one that the log has not scheduled yet (not in the log, or
    ''' its hour start not marked scheduled), within the next week
    ''' </summary>
    Private Function GetFirstHourThatNeedsImporting() As Date
        Dim hourUtc As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow))
        If _Log Is Nothing Then Return hourUtc
        For hour As Integer = 0 To 24 * 7 - 1
            Dim hourStart As ILog.HourStartItem = _Log.ReadHourStartItem(hourUtc, True)
            If hourStart Is Nothing OrElse (hourStart.HourFlags And LogItemFlagsEnum.HourScheduled) = 0 Then Exit For
            hourUtc = hourUtc.AddHours(1)
        Next
        Return hourUtc
    End Function

    ''' <summary>
    ''' Asks where to save (when no file name is given) and saves the items there; the file name,
    ''' or "" when cancelled or not saved
    ''' </summary>
    Private Async Function ExportLogItemsToFileAsync(items As LogItems, fileName As String, fileType As ScheduledLogFile.SaveLogFileTypeEnum) As Task(Of String)
        If items Is Nothing OrElse items.Count = 0 Then Return ""
        If fileName = "" Then
            Dim dialog As New SaveFileDialog With {.Title = "Export the Log items to", .Filter = "Log Files (*.log)|*.log|All Files (*.*)|*.*", .DefaultExt = "log"}
            If dialog.ShowDialog(Window.GetWindow(Me)) <> True Then Return ""
            fileName = dialog.FileName
        End If
        Return If(Await Task.Run(Function() ScheduledLogFile.SaveLogItems(fileName, items, fileType)), fileName, "")
    End Function

    ''' <summary>
    ''' The media of the items as a list, in log order, or Nothing when none has media
    ''' </summary>
    Private Shared Function GetMixdownList(items As LogItems) As MediaList
        Dim media As New MediaItems(If(items, New LogItems).Where(Function(i) i.MediaItem IsNot Nothing).Select(Function(i) i.MediaItem))
        If media.Count = 0 Then
            MessageBox.Show("There is no media in the selected Log items to mix down", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return Nothing
        End If
        Return New MediaList(media, False)
    End Function

    ''' <summary>
    ''' Mixes the items' media down to one file of the given format (asking where, when no file name
    ''' is given); the file name, or "" when cancelled or failed
    ''' </summary>
    Private Async Function MixdownLogItemsToFileAsync(items As LogItems, fileName As String, audioFormat As AudioFormat) As Task(Of String)
        Using list As MediaList = GetMixdownList(items)
            If list Is Nothing Then Return ""
            If fileName = "" Then
                Dim extension As String = AudioFormat.GetAudioFileExtension(audioFormat.FormatType)
                Dim dialog As New SaveFileDialog With {.Title = "Mix the Log items down to", .DefaultExt = extension,
                    .Filter = If(extension > "", $"Audio Files (*.{extension})|*.{extension}|", "") & "All Files (*.*)|*.*"}
                If dialog.ShowDialog(Window.GetWindow(Me)) <> True Then Return ""
                fileName = dialog.FileName
            End If
            Dim params As New MediaList.MixdownParams With {.Filename = fileName, .AudioFormat = audioFormat, .HookMode = list.HookMode}
            Return If(Await Task.Run(Function() list.MixdownToFile(params)), fileName, "")
        End Using
    End Function

    ''' <summary>
    ''' Mixes the items' media down into a media item the user picks in the library
    ''' </summary>
    Private Async Function MixdownToMediaItemAsync(items As LogItems) As Task
        If MyriadDatabase Is Nothing Then Return
        Using list As MediaList = GetMixdownList(items)
            If list Is Nothing Then Return
            Dim destination As MediaItem = Await PlayoutCoreShared.BrowseForLibraryItemAsync(Me, _MyriadDatabaseBasic, CurrentUser, MediaEngine, _Qae, AppCallback, StationRecentInfo,
                                                                                            New PlayoutCoreShared.BrowseForLibraryItemParams With {.StationId = StationId})
            If destination Is Nothing Then Return
            If destination.HasPlayableContent AndAlso MessageBox.Show($"There is already something in Item {destination.MediaId} ('{destination.ItemTitle}'), are you sure want to overwrite it?",
                                                                       GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return
            Dim params As New MyriadMedia.ImportMediaListParams With {.Items = list, .HookMode = list.HookMode,
                .ItemTitleOverride = $"Log Mixdown - {list.Items.Count} item" & If(list.Items.Count > 1, "s", "")}
            Await MyriadDatabase.Media.ImportMediaListMixDownAsync(destination.MediaId, params)
        End Using
    End Function

#End Region

End Class
