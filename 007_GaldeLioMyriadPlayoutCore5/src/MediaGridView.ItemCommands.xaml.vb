' Provides the grid's commands for the selected media item: editing, publishing, recording,
' showing item info, adding to the pad, log or favourites, and importing. Every command reads
' `_AllViewModelItems.SelectedItem`. The CanExecute functions share `SelectedItemHasContent` or
' the `CanEditMediaItem` permission rule, so the content and permission tests are kept in one
' place. Tracked execute methods first classify the caller from the current stack trace and record
' a metrics event. They then either raise an event for the host to handle, or change the pad, the
' shared playout log or the current favourites set directly.
Imports System.Windows
Imports Prism.Commands
Imports GaldeLio.Common5
Imports GaldeLio.Common5.WPF
Imports GaldeLio.Common5.Utilities
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5


Partial Public Class MediaGridView
    Inherits System.Windows.Controls.UserControl
    Implements ComponentModel.INotifyPropertyChanged

    Implements IViewTileEngine
    Implements IViewTileSmartInfoSource
    Implements IViewTileEditable
    Implements IViewTilePlayout
    Implements IViewTileQae
    Implements IViewTileDatabase
    Implements IViewTileStation
    Implements IViewTileHardware
    Implements IViewTileNotification
    Implements IViewTilePreferences
    Implements IJogable
    Implements GongSolutions.Wpf.DragDrop.IDropTarget

#Region "Member Objects"

#End Region

#Region "IViewTileEditable Members"

    Public Event ImportFiles As IViewTileEditable.ImportFilesEventHandler Implements IViewTileEditable.ImportFiles

    Public Event PublishItem As IViewTileEditable.PublishItemEventHandler Implements IViewTileEditable.PublishItem

    ''' <summary>
    ''' Backing field for the edit command. Its parameter is nullable because `EditMedia` replaces a
    ''' missing edit type with `FullEdit`.
    ''' </summary>
    Private _EditMediaCommand As DelegateCommand(Of EditMediaTypeEnum?)

    Public Overloads Property EditMediaCommand As DelegateCommand(Of EditMediaTypeEnum?)
        Get
            Return _EditMediaCommand
        End Get
        Set(value As DelegateCommand(Of EditMediaTypeEnum?))
            _EditMediaCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Raises `EditItem` for the selected view model. It does nothing when there is no item list or
    ''' no selection.
    ''' </summary>
    Private Overloads Sub EditMedia(editType As EditMediaTypeEnum?)
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.SelectedItem Is Nothing Then
            Exit Sub
        End If

        If editType Is Nothing Then editType = EditMediaTypeEnum.FullEdit

        ' The caller type is worked out from a fresh stack trace, so it reflects how this method
        ' was reached. It is recorded only as a metrics tag.
        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

        Dim metrics As New Dictionary(Of String, String) From {
            {"callerType", callerType.ToString},
            {"editType", editType.ToString}}

        MetricsWatcher.TrackEvent("EditMedia", metrics, Nothing)

        ' `editType.Value` cannot fail here, because a Nothing edit type was already replaced with
        ' `FullEdit`.
        Dim args As New EditMediaItemEventArgs(_AllViewModelItems.SelectedItem, editType.Value)

        RaiseEvent EditItem(Me, args)
    End Sub

    ''' <summary>
    ''' The edit type is ignored, so every edit type shares the same permission check as
    ''' `CanExecuteEditMedia`.
    ''' </summary>
    Private Overloads Function CanExecuteEditMediaByEditType(editType As EditMediaTypeEnum?) As Boolean
        Return CanExecuteEditMedia()
    End Function

    Private _PublishMediaCommand As DelegateCommand

    Public Overloads Property PublishMediaCommand As DelegateCommand
        Get
            Return _PublishMediaCommand
        End Get
        Set(value As DelegateCommand)
            _PublishMediaCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Records a `PublishMedia` metric and raises `PublishItem` with the selected view model. With
    ''' no selection nothing is tracked or raised.
    ''' </summary>
    Private Overloads Sub PublishMedia()
        If Not _AllViewModelItems Is Nothing AndAlso Not _AllViewModelItems.SelectedItem Is Nothing Then
            Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

            Dim metrics As New Dictionary(Of String, String) From {
                {"callerType", callerType.ToString}}

            MetricsWatcher.TrackEvent("PublishMedia", metrics, Nothing)


            Dim args As New IViewTileEditable.PublishItemEventArgs(_AllViewModelItems.SelectedItem)
            RaiseEvent PublishItem(Me, args)
        End If
    End Sub

    ''' <summary>
    ''' Needs three things: the user's `CanPublishItems` permission (a missing user or permission
    ''' chain counts as False), a selected media item, and content that is playable. For example, an
    ''' AudioFile with `HasPlayableContent` = True passes, while any non-audio, non-video content
    ''' type returns False.
    ''' </summary>
    Private Overloads Function CanExecutePublishMedia() As Boolean
        If Not If(CurrentUser?.MyriadPermissions?.MediaItems?.CanPublishItems, False) Then Return False
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.Count = 0 Then Return False
        Dim selectedItem As MediaItemViewModel = _AllViewModelItems.SelectedItem
        If selectedItem?.MediaItem Is Nothing Then Return False

        Select Case selectedItem.MediaItem.ContentType
            Case MediaItem.ContentTypesEnum.AudioFile, MediaItem.ContentTypesEnum.Video
                Return selectedItem.HasPlayableContent
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Relies on the order of `ContentStatusEnum`: any status after `NoItem` counts as content.
    ''' </summary>
    Private Overloads Function SelectedItemHasContent() As Boolean
        Dim selectedItem As MediaItemViewModel = _AllViewModelItems.SelectedItem

        If selectedItem Is Nothing Then
            Return False
        Else
            Return selectedItem.ContentStatus > MediaItemViewModel.ContentStatusEnum.NoItem
        End If
    End Function


    ''' <summary>
    ''' Like `CanExecuteEditMedia`, but it also rejects a selection whose slot has no item, so it
    ''' only allows editing media that already exists.
    ''' </summary>
    Private Function CanExecuteEditExistingMedia() As Boolean
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.Count = 0 Then Return False

        Dim itemViewModel As MediaItemViewModel = _AllViewModelItems.SelectedItem
        If itemViewModel Is Nothing Then Return False
        If itemViewModel.ContentStatus = MediaItemViewModel.ContentStatusEnum.NoItem Then Return False

        Return DbCoreShared.CanEditMediaItem(itemViewModel.MediaId, _CurrentUser)
    End Function


    ''' <summary>
    ''' Allows editing even when the selected slot is empty. Only an empty list, no selection, or
    ''' `CanEditMediaItem` refusing the media id for `_CurrentUser` blocks it.
    ''' </summary>
    Private Overloads Function CanExecuteEditMedia() As Boolean
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.Count = 0 Then Return False

        Dim itemViewModel As MediaItemViewModel = _AllViewModelItems.SelectedItem
        If itemViewModel Is Nothing Then Return False
        Return DbCoreShared.CanEditMediaItem(itemViewModel.MediaId, _CurrentUser)
    End Function

    ''' <summary>
    ''' Raised by `ExecuteRecordItem` with only the media id of the selected slot.
    ''' </summary>
    Public Event RecordItem As IViewTileEditable.RecordItemEventHandler Implements IViewTileEditable.RecordItem


    Private _RecordItemCommand As DelegateCommand

    Public Overloads Property RecordItemCommand As DelegateCommand
        Get
            Return _RecordItemCommand
        End Get
        Set(value As DelegateCommand)
            _RecordItemCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Records into the selected slot. It is gated first by `ShowRecordItem` and then by the
    ''' selection.
    ''' </summary>
    Private Overloads Sub ExecuteRecordItem()
        If Not ShowRecordItem Then Exit Sub
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.SelectedItem Is Nothing Then Exit Sub

        If SelectedItemHasContent() Then
            ' The overwrite prompt defaults to No. Answering No ends the method before the metric
            ' is tracked or the event is raised.
            Dim answer As MessageBoxResult = MessageBox.Show(String.Format("Media Item {0} is already in use, are you sure you want to overwrite it?", _AllViewModelItems.SelectedItem.MediaItem.ToString), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If answer = MessageBoxResult.No Then Exit Sub
        End If

        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

        Dim metrics As New Dictionary(Of String, String) From {
            {"callerType", callerType.ToString}}

        MetricsWatcher.TrackEvent("RecordItem", metrics, Nothing)

        Dim args As New IViewTileEditable.EditMediaIdEventArgs(_AllViewModelItems.SelectedItem.MediaId)
        RaiseEvent RecordItem(Me, args)
    End Sub

    Private Overloads Function CanExecuteRecordItem() As Boolean
        Return CanExecuteEditMedia()
    End Function

    Private _DisplayItemInfoCommand As DelegateCommand

    Public ReadOnly Property DisplayItemInfoCommand As DelegateCommand
        Get
            Return _DisplayItemInfoCommand
        End Get
    End Property

    ''' <summary>
    ''' Item info is only offered when the selected slot holds content.
    ''' </summary>
    Private Function CanExecuteDisplayItemInfo() As Boolean
        Return SelectedItemHasContent()
    End Function


    ''' <summary>
    ''' An empty slot produces a warning showing its id string instead of an info request.
    ''' </summary>
    Private Sub ExecuteDisplayItemInfo()
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.SelectedItem Is Nothing Then Exit Sub

        If Not SelectedItemHasContent() Then
            MessageBox.Show(String.Format("Media Item {0} is Empty!",
                                          _AllViewModelItems.SelectedItem.MediaIdString), ___BRGeneral.GetApplicationTitle(),
                            MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        ' Reads the whole item by id instead of using the view model's item. A Nothing result ends
        ' the method without raising `DisplayItemInfo`.
        Dim myItem As MediaItem = _MyriadMedia.ReadEntireItem(_AllViewModelItems.SelectedItem.MediaId, False)
        If myItem Is Nothing Then Exit Sub
        ' The event carries the station id, the full item, `Qae` and `StationRecentInfo`, so the
        ' receiver can show its information in station context.
        RaiseEvent DisplayItemInfo(Me, New IViewTileSmartInfoSource.DisplayInfoItemEventArgs(StationId, myItem, Qae, StationRecentInfo))
    End Sub


    Private _FixOrphanedItemCommand As DelegateCommand

    Public Overloads Property FixOrphanedItemCommand As DelegateCommand
        Get
            Return _FixOrphanedItemCommand
        End Get
        Set(value As DelegateCommand)
            _FixOrphanedItemCommand = value
        End Set
    End Property

    Private _AddMediaToPadCommand As DelegateCommand

    Public Overloads ReadOnly Property AddMediaToPadCommand As DelegateCommand
        Get
            Return _AddMediaToPadCommand
        End Get
    End Property

    ''' <summary>
    ''' Adding to the pad needs a pad list and a selected slot that holds content.
    ''' </summary>
    Private Overloads Function CanExecuteAddToPad() As Boolean
        If _PadMediaList Is Nothing Then
            Return False
        ElseIf Not SelectedItemHasContent() Then
            Return False
        End If

        Return True
    End Function

    Private Overloads Sub ExecuteAddToPad()
        If _PadMediaList IsNot Nothing Then
            Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

            Dim metrics As New Dictionary(Of String, String) From {
                {"callerType", callerType.ToString}}

            MetricsWatcher.TrackEvent("AddToPad", metrics, Nothing)


            ' The pad receives the selected view model's `MediaItem` object itself.
            _PadMediaList.AddItem(_AllViewModelItems.SelectedItem.MediaItem)
        End If
    End Sub

    Private _ImportPadMixdownCommand As DelegateCommand

    Public Overloads ReadOnly Property ImportPadMixdownCommand As DelegateCommand
        Get
            Return _ImportPadMixdownCommand
        End Get
    End Property

    ''' <summary>
    ''' A mixdown import needs at least one item on the pad. It also needs the same edit permission
    ''' on the selected slot as `CanExecuteImportFile`.
    ''' </summary>
    Private Overloads Function CanExecuteImportPadMixdown() As Boolean
        If _PadMediaList Is Nothing Then
            Return False
        ElseIf _PadMediaList.Items.Count = 0 Then
            Return False
        ElseIf CanExecuteImportFile() = False Then
            Return False
        End If

        Return True
    End Function

    Private _AddMediaToLogCommand As DelegateCommand

    Public Overloads ReadOnly Property AddMediaToLogCommand As DelegateCommand
        Get
            Return _AddMediaToLogCommand
        End Get
    End Property

    ''' <summary>
    ''' Decides whether the selected content may be inserted after the last highlighted log
    ''' position. This needs a shared playout log for the station, a `_Qae`, a highlight that
    ''' resolves to a real hour, and an Allow result from `CanEditHourResult` for that hour.
    ''' </summary>
    Private Function CanExecuteAddToLogFull() As Boolean
        If Not SelectedItemHasContent() Then Return False

        If MyriadDatabase?.GetSharedPlayoutLog(StationId, True) Is Nothing Then Return False
        If _Qae Is Nothing Then Return False

        Dim lis As LogItemSequence = _Qae.LastHighlightedLogItemSequence
        ' The highlighted hour comes from the sequence base as a UTC date. A result at or below
        ' `Date.MinValue` means there is no usable highlight.
        Dim highlightHour As Date = LogItemSequence.GetUtcDateTimeFromSequenceBase(lis.SequenceBase)

        If highlightHour <= Date.MinValue Then Return False

        ' Index 0 moves the checked hour back one. For example, a base resolving to 10:00 UTC with
        ' index 0 checks 09:00. If the reference is also 0, the user additionally needs
        ' `CanMassEditLog`.
        If lis.SequenceIndex = 0 Then
            highlightHour = highlightHour.AddHours(-1)
            If lis.Reference = 0 Then
                If Not If(CurrentUser?.MyriadPermissions?.Log?.CanMassEditLog, False) Then Return False
            End If
        End If

        Dim myLog As ILog = _MyriadDatabase.GetSharedPlayoutLog(StationId, True)
        If myLog Is Nothing Then Return False

        If PlayoutCoreShared.CanEditHourResult(myLog, highlightHour, True) <> PlayoutCoreShared.AllowUserActionResult.Allow Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Repeats the full check before writing, so a failed check shows a permission message instead
    ''' of changing the log.
    ''' </summary>
    Private Sub ExecuteAddToLog()
        If Not CanExecuteAddToLogFull() Then
            MessageBox.Show("You do not have permissions to edit the currently highlit hour in the log",
                            ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

        Dim metrics As New Dictionary(Of String, String) From {
            {"callerType", callerType.ToString}}

        MetricsWatcher.TrackEvent("AddToLog", metrics, Nothing)


        If MyriadDatabase Is Nothing OrElse _Qae Is Nothing Then
            Exit Sub
        End If

        Dim workingLog As ILog = _MyriadDatabase.GetSharedPlayoutLog(StationId, False)
        If workingLog Is Nothing Then Exit Sub

        Using New WaitCursor
            With workingLog
                ' The log item is built from the `DeepCopy` result of the selected media item. A
                ' Nothing result stops the insert.
                Dim newLogItem As LogItem = .GetNewLogItemFromMediaItem(_AllViewModelItems.SelectedItem.MediaItem.DeepCopy)
                If newLogItem Is Nothing Then Exit Sub

                ' The insert position follows the last highlighted sequence. The user's mass-edit
                ' permission, False when unknown, is passed through to `GetInsertSequenceAfter`.
                newLogItem.ItemSequence = .GetInsertSequenceAfter(_Qae.LastHighlightedLogItemSequence, If(Me.CurrentUser?.MyriadPermissions?.Log?.CanMassEditLog, False), False)
                ' A sequence base of 0 means no insert position was found, so nothing is written.
                If newLogItem.ItemSequence.SequenceBase = 0 Then Exit Sub

                ' A `LogItemSavedNotificationMessage` for the new sequence is sent only when
                ' `WriteNewItem` reports success.
                If .WriteNewItem(newLogItem, False) Then
                    RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.LogView, New LogItemSavedNotificationMessage(StationId, newLogItem.ItemSequence)))
                End If
            End With
        End Using
    End Sub

    Private _AddMediaToFavouritesCommand As DelegateCommand

    Public Overloads ReadOnly Property AddMediaToFavouritesCommand As DelegateCommand
        Get
            Return _AddMediaToFavouritesCommand
        End Get
    End Property

    ''' <summary>
    ''' True only when the current set exists, the selected slot has content and at least one
    ''' favourite slot is empty. A full set disables the command.
    ''' </summary>
    Private Overloads Function CanExecuteAddToFavourites() As Boolean
        If _FavouritesModel Is Nothing OrElse _FavouritesModel.CurrentSet Is Nothing Then Return False
        If Not SelectedItemHasContent() Then Return False

        With _FavouritesModel.CurrentSet
            For Each fiv As FavouriteItemViewModel In .FavouritesList
                If fiv.MediaItem Is Nothing Then Return True
            Next
        End With

        Return False
    End Function

    ''' <summary>
    ''' A missing favourites model ends the method silently. A model without a current set tells the
    ''' user to pick one first.
    ''' </summary>
    Private Overloads Sub ExecuteAddToFavourites()
        If _FavouritesModel Is Nothing Then Exit Sub
        If _FavouritesModel.CurrentSet Is Nothing Then
            MessageBox.Show("You need to select a Favourites Set before you can add item to it!",
                            ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim callerType As PlayoutCoreShared.DelegateCommandCallerTypeEnum = PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace)

        Dim metrics As New Dictionary(Of String, String) From {
            {"callerType", callerType.ToString}}

        MetricsWatcher.TrackEvent("AddToFavourites", metrics, Nothing)


        With _FavouritesModel.CurrentSet
            ' Fills the first empty slot in list order. For example, if slots 0 and 1 hold items
            ' and slot 2 is empty, the `FavouriteIndex` of slot 2 is used.
            Dim targetFavourite As FavouriteItemViewModel = .FavouritesList.FirstOrDefault(Function(fav) fav.MediaItem Is Nothing)
            If targetFavourite Is Nothing Then Exit Sub
            ' A Network set is never changed, even when it has an empty slot.
            If .SetType = DbCoreShared.FavouritesTypeEnum.Network Then Exit Sub

            ' The slot is filled in memory before the user and permission checks, so those checks
            ' only decide whether `SaveToFile` runs.
            .SetFavourite(targetFavourite.FavouriteIndex, _AllViewModelItems.SelectedItem.MediaItem.DeepCopy)
            If CurrentUser Is Nothing Then Exit Sub

            ' Personal and Shared sets save only with the matching edit permission. A Network
            ' set is read only and is left unchanged above.
            Select Case .SetType
                Case DbCoreShared.FavouritesTypeEnum.Personal
                    If CurrentUser.MyriadPermissions.Favourites.CanEditPersonal = False Then Exit Sub
                Case DbCoreShared.FavouritesTypeEnum.Shared
                    If CurrentUser.MyriadPermissions.Favourites.CanEditShared = False Then Exit Sub
            End Select

            ' Reached for a Personal or Shared set whose permission allows it. It is also reached
            ' for any other set type except Network, because the Select has no Case for other
            ' types.
            .SaveToFile()

        End With
    End Sub

    Private _ImportFileCommand As DelegateCommand

    Public Overloads Property ImportFileCommand As DelegateCommand
        Get
            Return _ImportFileCommand
        End Get
        Set(value As DelegateCommand)
            _ImportFileCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rule as `CanExecuteEditMedia`, so importing into an empty selected slot is
    ''' allowed whenever `CanEditMediaItem` accepts its media id for `_CurrentUser`.
    ''' </summary>
    Private Overloads Function CanExecuteImportFile() As Boolean
        If _AllViewModelItems Is Nothing OrElse _AllViewModelItems.Count = 0 Then Return False

        Dim itemViewModel As MediaItemViewModel = _AllViewModelItems.SelectedItem
        If itemViewModel Is Nothing Then Return False

        Return DbCoreShared.CanEditMediaItem(itemViewModel.MediaId, _CurrentUser)
    End Function


#End Region

End Class
