Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.Assets
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadPlayoutCore5.WPF
Imports GaldeLio.MyriadPlayoutCore5.Media.Jump
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.BroadcastGuide
Imports GaldeLio.MyriadCore5.Media.Jump
Imports System.Windows.Markup
Imports System.Windows.Input
Imports GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared

Partial Public Class MediaGridView
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged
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

#Region "Variables"

    Private _LastBaseMediaId As Long

    ' <summary> Filters for searches. </summary>
    Private WithEvents _SearchMediaParams As GaldeLio.MyriadDatabaseCore5.SearchMediaParams

    ' <summary>
    ' Whether or not DoSearchMedia is executing.
    ' </summary>
    Private _IsSearching As Boolean

    ' <summary> Search the media table using the media parameters. </summary>
    Private _SearchMediaCommand As Prism.Commands.DelegateCommand

    ' <summary> View model for records found by _SearchMediaCommand command.</summary>
    Private _SearchResultsMediaItemsViewModel As MediaItemsViewModel

    ' <summary> Search the media table using one of the current media item's attributes. </summary>
    Private _SearchSimilarCommand As Prism.Commands.DelegateCommand(Of MediaGridViewSearchTypeEnum?)

    ' <summary> Current database's Home Media Item Id. </summary>
    Private _JumpHomeCommand As Prism.Commands.DelegateCommand

    ' <summary> Set Home Media Item Id. </summary>
    Private _SetHomeIdCommand As Prism.Commands.DelegateCommand(Of Integer?)

    ' <summary> Show Jump to Id control. </summary>
    Private _ShowJumpToIdCommand As Prism.Commands.DelegateCommand

    ' <summary> Jumpt to the selected media Id. </summary>
    Private _JumpToMediaIdCommand As Prism.Commands.DelegateCommand(Of Integer?)

    ' <summary> Jumpt to the most recent media item. </summary>
    Private _JumpToMostRecentNewMedia As Prism.Commands.DelegateCommand

    ' <summary> Navigate to previous Media Item. </summary>
    Private _NavigationBackCommand As Prism.Commands.DelegateCommand

    ' <summary> Show one of the Media Item record collections. </summary>
    Private _DisplayJumpSetCommand As Prism.Commands.DelegateCommand(Of MediaItemJumpSetTypeEnum?)

    ' <summary> Selected user's personal Jump Set. </summary>
    Private _PersonalJumpSet As MediaItemJumpSet

    ' <summary> User's shared Jump Set. </summary>
    Private _SharedJumpSet As MediaItemJumpSet

    ' <summary> User's local Jump Set. </summary>
    Private _LocalJumpSet As MediaItemJumpSet

    ' <summary> Delete one of the MediaItem table's records. </summary>
    Private _DeleteMediaCommand As Prism.Commands.DelegateCommand

    ' <summary> Move one of the MediaItem table's records. </summary>
    ' <remarks> Just moving the single selected record. Could be extended to move them all in in the current view. </remarks>
    Private _MoveMediaCommand As Prism.Commands.DelegateCommand

    ' <summary> Copy one of the MediaItem table's records. </summary>
    ' <remarks> Just copying the single selected record. Could be extended to move them all in in the current view. </remarks>
    Private _CopyMediaCommand As Prism.Commands.DelegateCommand

    ' <summary> Play one of the Media Library's MediaItem records in the current view. </summary>
    Private _PlayMediaCommand As Prism.Commands.DelegateCommand(Of QuickPlayMediaModeEnum?)

    ' <summary> Cue one of the Media Library's MediaItem records in the current view. </summary>
    Private _CueMediaCommand As Prism.Commands.DelegateCommand(Of QuickPlayMediaModeEnum?)

    ' <summary> Preview one of the Media Library's MediaItem records in the current view. </summary>
    Private _PreviewMediaCommand As Prism.Commands.DelegateCommand(Of QuickPlayMediaModeEnum?)

    ' <summary> Cue and immediately preview one of the Media Library's MediaItem records in the current view. </summary>
    Private _CueMediaPreviewCommand As Prism.Commands.DelegateCommand(Of QuickPlayMediaModeEnum?)

    ' <summary> Id for selected record in the media grid datagrid.</summary>
    ' <remarks>Used to preserve the selected item when switching views between the datagrid and tile view.</remarks>

#End Region

#Region "Search Media Methods"

    ' <summary> Set focus to search text combo if the search row just appeared. </summary>
    Private Sub SearchTextCombo_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles SearchTextCombo.IsVisibleChanged

        ' Set focus to the combo when it appears
        Dim textCombo As System.Windows.FrameworkElement = sender
        ' IsVisibleChanged fires both when the row appears and when it hides. Focus is only moved
        ' when it has just become visible.
        If textCombo.Visibility = Visibility.Visible Then

            ' Setting focus won't work if it's called by the handler that's displaying the combo (it will, however, work if called asynchronously)
            Try

                ' Set focus to the combo's editable textbox
                textCombo.Dispatcher.InvokeAsync(Sub()
                                                     ' Only the ComboBoxEx has its text cleared when it
                                                     ' appears. A standard ComboBox keeps whatever text
                                                     ' it had and just receives focus.
                                                     If TypeOf textCombo Is DevComponents.WpfEditors.ComboBoxEx Then
                                                         CType(textCombo, DevComponents.WpfEditors.ComboBoxEx).Focus()
                                                         CType(textCombo, DevComponents.WpfEditors.ComboBoxEx).Text = String.Empty
                                                     Else
                                                         CType(textCombo, System.Windows.Controls.ComboBox).Focus()
                                                     End If
                                                 End Sub)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ' <summary>
    ' Search filters for media database.
    ' </summary>
    Public Property SearchMediaParams As GaldeLio.MyriadDatabaseCore5.SearchMediaParams
        Get
            Return _SearchMediaParams
        End Get
        Private Set(value As GaldeLio.MyriadDatabaseCore5.SearchMediaParams)
            ' The value is stored and the notification raised only when it differs by Equals from
            ' the current one, or when nothing is stored yet.
            If _SearchMediaParams Is Nothing OrElse Not _SearchMediaParams.Equals(value) Then
                _SearchMediaParams = value
                NotifyPropertyChanged("SearchMediaParams")
            End If
        End Set
    End Property

    ' <summary> Refresh the display if alter search-filter values. </summary>
    ' <param name="sender">Object triggering the event.</param>
    ' <param name="e">Property changed event arguments.</param>
    ' <remarks>Update search results only if already displaying search results.</remarks>
    Private Sub _SearchMediaParams_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _SearchMediaParams.PropertyChanged
        ' A change to any filter only makes the search command re-check CanSearchMedia. It does
        ' not start a new search.
        SearchMediaCommand.RaiseCanExecuteChanged()
    End Sub

    ' <summary>
    ' Whether or not SearchMedia is executing.
    ' </summary>
    Public Property IsSearching As Boolean
        Get
            Return _IsSearching
        End Get
        Set(value As Boolean)
            ' The notification is raised only on a real change, so setting the same value again
            ' does not trigger bound UI.
            If Not _IsSearching.Equals(value) Then
                _IsSearching = value
                NotifyPropertyChanged("IsSearching")
            End If
        End Set
    End Property

    ' <summary> Search the media table using the media parameters. </summary>
    Public Property SearchMediaCommand As Prism.Commands.DelegateCommand
        Get
            Return _SearchMediaCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand)
            _SearchMediaCommand = value
        End Set
    End Property

    ' <summary> Searches the Media Libray's selected database. </summary>
    Private Function CanSearchMedia() As Boolean

        ' Must have a database to search in
        If _MyriadDatabase Is Nothing Then Return False


        ' If already searching don't start another search
        If IsSearching Then Return False

        With SearchMediaParams

            ' Must select some item types to search for
            If Not (.SearchItemTypeLinks _
                    Or .SearchItemTypeSongs _
                    Or .SearchItemTypeOthers _
                    Or .SearchItemTypeAdverts) Then

                ' At least one of links, songs, others or adverts must be selected. With none
                ' selected the search stays disabled.
                Return False

            End If

            ' Must search some item attributes
            If Not (.SearchTitles _
                    Or .SearchArtists _
                    Or .SearchItemDescription) Then

                ' At least one of titles, artists or descriptions must be searched, otherwise the
                ' command stays disabled.
                Return False
            End If
        End With

        Return True

    End Function

    ' <summary> View model for records found by the search media command. </summary>
    Public Property SearchResultsMediaItemsViewModel As GaldeLio.MyriadDatabaseCore5.MediaItemsViewModel
        Get
            ' The getter creates the view model on first use, so it never returns Nothing.
            If _SearchResultsMediaItemsViewModel Is Nothing Then
                _SearchResultsMediaItemsViewModel = New GaldeLio.MyriadDatabaseCore5.MediaItemsViewModel
            End If
            Return _SearchResultsMediaItemsViewModel
        End Get
        Set(value As GaldeLio.MyriadDatabaseCore5.MediaItemsViewModel)
            If _SearchResultsMediaItemsViewModel Is Nothing OrElse Not _SearchResultsMediaItemsViewModel.Equals(value) Then
                ' Assigning Nothing stores a new empty view model instead, so bindings always see
                ' an instance.
                If value Is Nothing Then
                    value = New GaldeLio.MyriadDatabaseCore5.MediaItemsViewModel
                End If
                _SearchResultsMediaItemsViewModel = value
                NotifyPropertyChanged("SearchResultsMediaItemsViewModel")
            End If
        End Set
    End Property

#End Region

#Region "Search Similar Methods"

    ' <summary> Search the media table using one of the current media item's attributes. </summary>
    Public Property SearchSimilarCommand As Prism.Commands.DelegateCommand(Of MediaGridViewSearchTypeEnum?)
        Get
            Return _SearchSimilarCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand(Of MediaGridViewSearchTypeEnum?))
            _SearchSimilarCommand = value
        End Set
    End Property

    Private Function CanSearchSimilarMedia(searchType As MediaGridViewSearchTypeEnum?) As Boolean
        ' A command parameter that is missing or not a search type disables the command.
        If Not searchType.HasValue Then Return False

        Dim mediaItem As MediaItemViewModel = _AllViewModelItems.SelectedItem
        If mediaItem Is Nothing Then Return False

        Select Case searchType
            Case MediaGridViewSearchTypeEnum.SimilarTitle
                Return Not String.IsNullOrWhiteSpace(mediaItem.ItemTitle)

            Case MediaGridViewSearchTypeEnum.SimilarArtist
                ' The artist search reads ItemSubTitle. The other two search types read the title
                ' and description fields directly.
                Return Not String.IsNullOrWhiteSpace(mediaItem.ItemSubTitle)

            Case MediaGridViewSearchTypeEnum.SimilarDescription
                Return Not String.IsNullOrWhiteSpace(mediaItem.ItemDescription)

            Case Else
                Return False
        End Select

    End Function

    Private Sub SearchSimilarMedia(searchType As MediaGridViewSearchTypeEnum?)
        If Not searchType.HasValue Then Return

        Dim mediaItem As MediaItemViewModel = _AllViewModelItems.SelectedItem
        If mediaItem Is Nothing Then Return

        With SearchMediaParams

            Select Case searchType
                Case MediaGridViewSearchTypeEnum.SimilarTitle
                    ' In each case the view switches to the Media Library, then the search text is
                    ' set, then the filters are reset. The search starts only after all three
                    ' steps have run.
                    ShowSearchMedia()    ' Change view to the Media Library
                    .BasicSearchText = mediaItem.ItemTitle
                    .ResetFiltersCommand.Execute()

                Case MediaGridViewSearchTypeEnum.SimilarArtist
                    ShowSearchMedia()    ' Change view to the Media Library
                    .BasicSearchText = mediaItem.ItemSubTitle
                    .ResetFiltersCommand.Execute()

                Case MediaGridViewSearchTypeEnum.SimilarDescription
                    ShowSearchMedia()    ' Change view to the Media Library
                    ' The description is coalesced to an empty string because Execute can be
                    ' called without CanSearchSimilarMedia having rejected a null description.
                    .BasicSearchText = If(mediaItem.ItemDescription, "")
                    .ResetFiltersCommand.Execute()

                Case Else
                    ' An unknown search type leaves the view and the filters untouched and starts
                    ' no search.
                    Exit Sub
            End Select

            ' The search is started without being awaited, so this method returns before any
            ' results arrive.
            SearchMediaAsync()

        End With
    End Sub

#End Region

#Region "Jump"

    ' <summary> Jump to home item in this database </summary>

#Region "Jump Home"

    ' <summary> Current database's Home Media Item Id. </summary>
    Public Property JumpHomeCommand As Prism.Commands.DelegateCommand
        Get
            Return _JumpHomeCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand)
            _JumpHomeCommand = value
        End Set
    End Property

    Public Sub JumpHome()
        ' Without a database nothing happens, and the event is not tracked either.
        If _MyriadDatabase Is Nothing Then Return

        ' Track
        Dim callerType = GetDelegateCommandCallerType(New System.Diagnostics.StackTrace)
        MetricsWatcher.TrackEvent("JumpHome", New Dictionary(Of String, String) _
                              From {{"callerType", callerType.ToString}})

        ' Jump to id
        Dim homeId As Integer = _CurrentUser.Preferences.MediaItems.HomeItemMediaId
        ' A home id that the database does not accept is passed on unchecked. JumpToMediaId then
        ' ignores it.
        JumpToMediaId(homeId)

    End Sub

#End Region

#Region "Set Home Id"

    ' <summary> Set Home Media Item Id. </summary>
    Public Property SetHomeIdCommand As Prism.Commands.DelegateCommand(Of Integer?)
        Get
            Return _SetHomeIdCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand(Of Integer?))
            _SetHomeIdCommand = value
        End Set
    End Property

    ' <summary> Set Home Media Item Id. </summary>
    Public Sub SetHomeId(id As Integer?)
        ' Only the user preference is written here. The id is not checked against the database,
        ' and a Nothing id is ignored.
        If _MyriadDatabase Is Nothing Then Return
        If Not id.HasValue Then Return

        ' Set home id
        _CurrentUser.Preferences.MediaItems.HomeItemMediaId = id.Value

    End Sub

#End Region

#Region "Jump to Id"

    ' <summary> Show Jump to Id control. </summary>
    Public Property ShowJumpToIdCommand As Prism.Commands.DelegateCommand
        Get
            Return _ShowJumpToIdCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand)
            _ShowJumpToIdCommand = value
        End Set
    End Property

    ' <summary> Jump to the selected media Id. </summary>
    Public Property JumpToMediaIdCommand As Prism.Commands.DelegateCommand(Of Integer?)
        Get
            Return _JumpToMediaIdCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand(Of Integer?))
            _JumpToMediaIdCommand = value
        End Set
    End Property

    ' <summary> Jump to the selected media Id. </summary>
    Public Sub JumpToMediaId(mediaId As Integer?)
        ' A null id, a missing database or an id the database rejects makes the jump a silent
        ' no-op. Callers such as JumpHome and JumpToMostRecent rely on this instead of checking
        ' for themselves.
        If mediaId Is Nothing OrElse _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Media.IsMediaIdValid(mediaId.Value) Then Return

        ' IndexOfMediaId returns a negative value when the id is not in the loaded list. In that
        ' case the grid must be reloaded around the new base id instead of just changing the
        ' selection.
        Dim records = _AllViewModelItems.IndexOfMediaId(mediaId.Value)
        If records >= 0 Then

            ' Jump to media Id
            _AllViewModelItems.SelectedIndex = records

        Else

            ' Load a new base media into the base media grid
            SetBaseMediaId(mediaId.Value, True)

            ' Refresh the central media grid to reflect the new base media id
            UpdateMediaDisplayAsync(MediaItemSelection.ResetToFirst, False)

        End If


    End Sub

    ' <summary> Preview Media Item selected in Misc Player. </summary>
    Private Sub PreviewJumpToMediaId(mediaId As Integer?)
        If mediaId Is Nothing OrElse _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Media.IsMediaIdValid(mediaId.Value) Then Return


        ' Jump to media Id
        Dim records = _AllViewModelItems.IndexOfMediaId(mediaId.Value)
        If records >= 0 Then

            ' Jump to media Id
            _AllViewModelItems.SelectedIndex = records

        Else

            ' Load a new base media into the base media grid
            SetBaseMediaId(mediaId.Value, False)

            ' Refresh the central media grid to reflect the new base media id
            UpdateMediaDisplayAsync(MediaItemSelection.ResetToFirst, False)

        End If


    End Sub

#End Region

#Region "Jump To Most Recent"

    ' <summary> Jump to the most recent media item. </summary>
    Public Property JumpToMostRecentNewMedia As Prism.Commands.DelegateCommand
        Get
            Return _JumpToMostRecentNewMedia
        End Get
        Set(value As Prism.Commands.DelegateCommand)
            _JumpToMostRecentNewMedia = value
        End Set
    End Property

    ' <summary> Jump to most recent media item. </summary>
    Private Sub JumpToMostRecent()

        ' Do we have the highest media item id?

        Dim mostRecentId As Integer? = CurrentUser?.Preferences?.MediaItems?.MostRecentNewMediaItemId
        ' If the user, preferences or stored id is Nothing, mostRecentId is Nothing and the jump
        ' does nothing.
        JumpToMediaId(mostRecentId)

    End Sub

#End Region

#Region "Jump Back"

    ' <summary> Navigate to previous Media Item. </summary>
    Public ReadOnly Property NavigationBackCommand As Prism.Commands.DelegateCommand
        Get
            Return _NavigationBackCommand
        End Get
    End Property

    ' <summary> Navigate to previous Media Item.</summary>
    Private Function CanExecuteNavigationBack() As Boolean
        ' A value of 0 means no earlier base media id has been recorded, so Back stays disabled
        ' until one is set.
        Return _LastBaseMediaId > 0
    End Function

#End Region

#Region "Jump Set"

#Region "Properties"

    ' <summary> Show one of the Media Item record collections. </summary>
    Public ReadOnly Property DisplayJumpSetCommand As Prism.Commands.DelegateCommand(Of MediaItemJumpSetTypeEnum?)
        Get
            Return _DisplayJumpSetCommand
        End Get
    End Property

    ' <summary> Displays one of the media item collections </summary>
    Private Sub DisplayJumpSet(setType As MediaItemJumpSetTypeEnum?)
        If Not setType.HasValue Then Return
        ' Without tile preferences there is nowhere to record the chosen set, so the request is
        ' ignored.
        If Me.MediaGridTilePreferences Is Nothing Then Return

        ' Show records
        Me.MediaGridTilePreferences.SelectedJumpSetType = setType.Value
    End Sub

    ' <summary> Selected user's personal Jump Set. </summary>
    Public Property PersonalJumpSet As MediaItemJumpSet
        Get
            Return _PersonalJumpSet
        End Get
        Set(value As MediaItemJumpSet)
            ' Assigning while the field is Nothing always raises the notification, even when the
            ' new value is also Nothing. The shared and local jump sets follow the same rule.
            If _PersonalJumpSet Is Nothing OrElse Not _PersonalJumpSet.Equals(value) Then
                _PersonalJumpSet = value
                NotifyPropertyChanged("PersonalJumpSet")
            End If
        End Set
    End Property

    ' <summary> User's shared Jump Set. </summary>
    Public Property SharedJumpSet As MediaItemJumpSet
        Get
            Return _SharedJumpSet
        End Get
        Set(value As MediaItemJumpSet)
            If _SharedJumpSet Is Nothing OrElse Not _SharedJumpSet.Equals(value) Then
                _SharedJumpSet = value
                NotifyPropertyChanged("SharedJumpSet")
            End If
        End Set
    End Property

    ' <summary> User's local Jump Set. </summary>
    Public Property LocalJumpSet As MediaItemJumpSet
        Get
            Return _LocalJumpSet
        End Get
        Set(value As MediaItemJumpSet)
            If _LocalJumpSet Is Nothing OrElse Not _LocalJumpSet.Equals(value) Then
                _LocalJumpSet = value
                NotifyPropertyChanged("LocalJumpSet")
            End If
        End Set
    End Property

#End Region

#Region "Event Implementations"

    ' <summary> Jump to the selected jump item. </summary>
    ' <param name="sender"></param>
    ' <param name="selectedItem"></param>
    Private Sub JumpSetView_JumpSetSelectedEvent(sender As JumpSetView, selectedItem As MediaJumpItemViewModel)

        ' Jump to this media ID
        If Not selectedItem?.JumpItem Is Nothing Then JumpToMediaId(selectedItem.JumpItem.MediaId)
    End Sub

    ' <summary> Edit a jump set item. </summary>
    ' <remarks>
    ' Is the jump-set view an editor or just a display control?
    ' It's a bit of both. This section enables the user to edit the caption and MediaId of one of its items.
    ' </remarks>
    Private Sub JumpSetView_EditJumpEvent(sender As Object, e As JumpSetView.JumpEventArgs)
        If e Is Nothing Then Return
        With e

            ' Must have a database object
            If (.JumpVm?.JumpItem Is Nothing) Or (.JumpSet Is Nothing) Then Return

            ' Display the edit window
            Dim editJumpWindow As New EditMediaItemJumpWindow
            ' The window edits a separate MediaItemJump built from the existing one. Values reach
            ' e.JumpVm only through the field-by-field copy below, after the dialog returns True.
            Dim editJumpItem As New MediaJumpItemViewModel(New MediaItemJump(.JumpVm.JumpItem))
            With editJumpWindow

                ' Pass context into edit window
                .Database = _MyriadDatabase
                .CurrentUser = CurrentUser

                ' Display current jump details
                .Jump = editJumpItem


                ' Display the window
                If .ShowDialog() Then

                    ' The edit window reports a deletion by returning with Jump set to Nothing.
                    ' Both the delete and the update branches then save the whole jump set back to
                    ' its file.
                    If .Jump Is Nothing Then
                        ' Jump was deleted

                        ' Delete jump
                        e.JumpSet.Items.Remove(e.JumpVm)

                    Else
                        ' Retrieve updated jump values.
                        e.JumpVm.JumpItem.Caption = .Jump.JumpItem.Caption
                        ' Only Caption, MediaId and ImageKey are copied back to the existing item.
                        ' Any other field edited in the window is dropped unless it is added here
                        ' too.
                        e.JumpVm.JumpItem.MediaId = .Jump.JumpItem.MediaId
                        e.JumpVm.JumpItem.ImageKey = .Jump.JumpItem.ImageKey

                    End If

                    ' Update the XML file
                    e.JumpSet.SaveToFile(e.JumpSet.Filename)

                End If

            End With
        End With
    End Sub

    ' <summary> Insert a new item into a jump set. </summary>
    ' <remarks>
    ' Inserts a new item just before the jump item that has been selected for editing.
    ' If the items value comes from any MediaId or Media Engine test value as well as allowing the user to pick any media item
    ' that happens to be selected in the main Jump-Set media grid.
    ' </remarks>
    Private Sub JumpSetView_InsertJumpEvent(sender As Object, e As JumpSetView.JumpEventArgs)
        If e Is Nothing Then Return
        With e

            ' Must have a database object
            If (.JumpVm?.JumpItem Is Nothing) Or (.JumpSet Is Nothing) Then Return

            ' Display the edit window
            Dim editJumpWindow As New EditMediaItemJumpWindow
            ' This starting item uses the last grid-selected id with a placeholder caption and an
            ' empty image key. The current selection overrides the id and caption when there is
            ' one.
            Dim editJumpItem As New MediaJumpItemViewModel(New MediaItemJump(_LastSelectedMediaId, "New Jump button", ""))
            If _AllViewModelItems.SelectedItem IsNot Nothing Then
                ' Insert a new jump based on the current item 
                With _AllViewModelItems.SelectedItem
                    editJumpItem.JumpItem.MediaId = .MediaId
                    editJumpItem.JumpItem.Caption = .ItemTitle
                End With
            End If

            With editJumpWindow

                ' Pass context into edit window
                .Database = _MyriadDatabase
                .CurrentUser = CurrentUser

                ' Display current jump details
                .Jump = editJumpItem

                ' Display the window
                If .ShowDialog() Then

                    ' Here a Nothing Jump means nothing is inserted and nothing is saved. In the
                    ' edit handler the same result deletes the item, so the two handlers read this
                    ' value differently.
                    If .Jump Is Nothing Then
                        ' No change

                    Else
                        ' Create and load a new jump object to insert into the jump set 
                        editJumpItem.JumpItem.Caption = .Jump.JumpItem.Caption
                        ' The values go into the same editJumpItem that was handed to the window.
                        ' That instance, not .Jump, is inserted into the set.
                        editJumpItem.JumpItem.MediaId = .Jump.JumpItem.MediaId
                        editJumpItem.JumpItem.ImageKey = .Jump.JumpItem.ImageKey

                        ' Insert a new jump object into the jump set, 
                        ' just before the selected item, or at the start 
                        Dim selectedItem As Integer = e.JumpSet.Items.IndexOf(e.JumpVm)
                        ' IndexOf returns -1 when JumpVm is not in this set, so the new item goes
                        ' at the start instead. For example, if the selected item is at index 3,
                        ' the new item takes index 3 and the selected one moves to 4.
                        If selectedItem < 0 Then selectedItem = 0
                        e.JumpSet.Items.Insert(selectedItem, editJumpItem)

                        ' Update the XML file
                        e.JumpSet.SaveToFile(e.JumpSet.Filename)

                    End If

                End If

            End With
        End With
    End Sub

    ' <summary> Delete a Jump from a Jump Set. </summary>
    Private Sub JumpSetView_DeleteJumpEvent(sender As Object, e As JumpSetView.JumpEventArgs)
        If e Is Nothing Then Return
        With e

            ' Must have a database object
            If (.JumpVm Is Nothing) Or (.JumpSet Is Nothing) Then Return

            ' Display the edit window
            If MessageBox.Show(String.Format("Are you sure you want to remove the Jump button '{0}'", .JumpVm?.JumpItem?.Caption),
                               GetApplicationTitle(),
                               MessageBoxButton.YesNo, MessageBoxImage.Question,
                               MessageBoxResult.No) _
                    <> MessageBoxResult.No Then

                'Delete the jump view model
                ' Retrieve updated jump values.
                ' The actual jump data object knows when it's values change
                ' the view models don't.
                If .JumpSet.Items.Remove(.JumpVm) Then

                    ' Update the XML file
                    .JumpSet.SaveToFile(.JumpSet.Filename)

                End If
            End If
        End With
    End Sub

#End Region

#End Region

#End Region

#Region "Delete/Move/Copy Media"

    ' <summary> Delete one of the MediaItem table's records. </summary>
    Public Property DeleteMediaCommand As Prism.Commands.DelegateCommand
        Get
            Return _DeleteMediaCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand)
            _DeleteMediaCommand = value
        End Set
    End Property

    ' <summary> Delete the selected record. </summary>
    Private Sub ExecuteDeleteItem()
        ' The delete runs without being awaited, so the command returns before the delete
        ' finishes.
        ExecuteDeleteItemAsync()
    End Sub

    ' <summary> Move one of the MediaItem table's records. </summary>
    ' <remarks> Just moving the single selected record. Could be extended to move them all in in the current view. </remarks>
    Public Property MoveMediaCommand As Prism.Commands.DelegateCommand
        Get
            Return _MoveMediaCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand)
            _MoveMediaCommand = value
        End Set
    End Property

    ' <summary> Move the selected record. </summary>
    Private Sub MoveMedia()

        ' Track
        Dim callerType = GetDelegateCommandCallerType(New System.Diagnostics.StackTrace)
        ' The event is tracked before the move starts, so it is recorded even when the move is
        ' later cancelled or fails. The copy command follows the same order.
        MetricsWatcher.TrackEvent("MoveItem", New Dictionary(Of String, String) _
                              From {{"callerType", callerType.ToString}}, Nothing)

        ' Move
        MoveMediaAsync(Nothing, Nothing)

    End Sub

    ' <summary> Determines if the selected record can be moved. </summary>
    Private Function CanExecuteMoveMedia() As Boolean
        ' Moving uses the same rule as every other edit of an existing media item.
        Return CanExecuteEditExistingMedia()
    End Function

    ' <summary> Copy one of the MediaItem table's records. </summary>
    ' <remarks> Just copying the single selected record. Could be extended to move them all in in the current view. </remarks>
    Public Property CopyMediaCommand As Prism.Commands.DelegateCommand
        Get
            Return _CopyMediaCommand
        End Get
        Set(value As Prism.Commands.DelegateCommand)
            _CopyMediaCommand = value
        End Set
    End Property

    ' <summary> Copy the selected record. </summary>
    Private Sub CopyMedia()

        ' Track
        Dim callerType = GetDelegateCommandCallerType(New System.Diagnostics.StackTrace)
        MetricsWatcher.TrackEvent("CopyItem", New Dictionary(Of String, String) _
                              From {{"callerType", callerType.ToString}}, Nothing)

        ' Copy
        CopyMediaAsync(Nothing, Nothing)

    End Sub

#End Region

#Region "Play Media"

    ' <summary> Play one of the  MediaItem table's records in the current view. </summary>
    Public ReadOnly Property PlayMediaCommand As Prism.Commands.DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTilePlayout.PlayItemCommand
        Get
            Return _PlayMediaCommand
        End Get
    End Property

#Region "CanPlayCommand"

    ' <summary> Determines if the selected record can be played or not. </summary>
    Private Function CanExecutePlayMedia(playMode As QuickPlayMediaModeEnum?) As Boolean

        ' Must have a selected view-model media item
        Dim mediaVm = _AllViewModelItems.SelectedItem
        ' With no selection, or a selection without a MediaItem, every play mode is disabled.
        If mediaVm?.MediaItem Is Nothing Then Return False

        ' Set the default play mode.
        If playMode Is Nothing Then playMode = QuickPlayMediaModeEnum.Play

        ' Must have selected a playable media item
        Select Case playMode

            ' A Nothing mode is treated as Play. Any mode not listed falls back to the same
            ' HasPlayableContent test as Play.
            Case QuickPlayMediaModeEnum.Play
                Return mediaVm.MediaItem.HasPlayableContent

            Case QuickPlayMediaModeEnum.Hook
                Return mediaVm.HasHook

            Case QuickPlayMediaModeEnum.Extro
                Return mediaVm.HasExtro

            Case Else
                Return mediaVm.MediaItem.HasPlayableContent

        End Select
    End Function

    ''' <summary>
    ''' CanExecuteRoutedEventArgs.CanExecute starts as False. Exiting early, or skipping the
    ''' assignment when MediaItem is Nothing, leaves the routed command disabled.
    ''' </summary>
    Private Sub CanPlayMedia(sender As Object, e As Windows.Input.CanExecuteRoutedEventArgs)
        Dim mediaVm = _AllViewModelItems.SelectedItem
        If mediaVm Is Nothing Then Exit Sub

        If mediaVm?.MediaItem IsNot Nothing Then
            e.CanExecute = mediaVm.MediaItem.HasPlayableContent
        End If

    End Sub

    Private Sub CanPlayMediaHook(sender As Object, e As Windows.Input.CanExecuteRoutedEventArgs)
        Dim mediaVm = _AllViewModelItems.SelectedItem
        If mediaVm Is Nothing Then Exit Sub

        If mediaVm?.MediaItem IsNot Nothing Then
            e.CanExecute = mediaVm.HasHook
        End If

    End Sub

    Private Sub CanPlayMediaExtro(sender As Object, e As Windows.Input.CanExecuteRoutedEventArgs)
        Dim mediaVm = _AllViewModelItems.SelectedItem
        If mediaVm Is Nothing Then Exit Sub

        ' Unlike the play and hook handlers, this one checks only the view model and does not test
        ' MediaItem before reading HasExtro.
        e.CanExecute = mediaVm.HasExtro

    End Sub


#End Region

    ' <summary> Play the selected record. </summary>
    ' <param name="playMode">Play mode for the selected record.</param>
    Private Sub PlayMedia(playMode As QuickPlayMediaModeEnum?)

        ' Set the default play mode.
        If playMode Is Nothing Then playMode = QuickPlayMediaModeEnum.Play

        ' Track
        Dim callerType As DelegateCommandCallerTypeEnum = GetDelegateCommandCallerType(New System.Diagnostics.StackTrace)
        ' The play mode is logged after Nothing has been replaced by Play. The call below reads
        ' SelectedItem.MediaItem without a check, so it depends on CanExecutePlayMedia having
        ' required a selection with a MediaItem.
        MetricsWatcher.TrackEvent("PlayMedia", New Dictionary(Of String, String) _
                              From {{"callerType", callerType.ToString},
                                     {"playMode", playMode.ToString}})
        ' Play
        AppCallback.QuickPlayMediaItemAsync(Me, _
                                            New QuickPlayParams(_AllViewModelItems.SelectedItem.MediaItem.DeepCopy, playMode.Value, PlayMediaSourceEnum.MediaLibraryGrid, PlayerOrderSettings.ItemTypesEnum.MediaWallItem), _
                                            False)

    End Sub

    ' <summary> Cue one of the Media Library's MediaItem records in the current view. </summary>
    Public ReadOnly Property CueMediaCommand As Prism.Commands.DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTileQae.CueItemCommand
        Get
            Return _CueMediaCommand
        End Get
    End Property

#End Region

#Region "Preview"

#Region "Preview Media"

    ' <summary> Preview one of the Media Library's MediaItem records in the current view. </summary>
    Public ReadOnly Property PreviewMediaCommand As Prism.Commands.DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTileQae.PreviewItemCommand
        Get
            Return _PreviewMediaCommand
        End Get
    End Property

    ''' <summary>
    ''' This has the same precondition as PlayMedia: a selected item with a MediaItem must exist.
    ''' The player receives the result of DeepCopy, not the grid's own item.
    ''' </summary>
    Private Sub PreviewMedia(playMode As QuickPlayMediaModeEnum?)

        ' Set the default play mode.
        If playMode Is Nothing Then playMode = QuickPlayMediaModeEnum.FullItem

        ' Track
        Dim callerType As DelegateCommandCallerTypeEnum = GetDelegateCommandCallerType(New System.Diagnostics.StackTrace)
        MetricsWatcher.TrackEvent("PreviewMedia", New Dictionary(Of String, String) _
                              From {{"callerType", callerType.ToString},
                                     {"playMode", playMode.ToString}})
        ' Preview
        If CurrentUser?.Preferences?.Players?.AutoStartPreviewedItems = True Then
            ' Play preview file if auto playing enabled
            AppCallback.QuickPlayMediaItemAsync(Me, _
                                                New QuickPlayParams(_AllViewModelItems.SelectedItem.MediaItem.DeepCopy, playMode.Value, PlayMediaSourceEnum.MediaLibraryGrid, PlayerOrderSettings.ItemTypesEnum.PreviewItem), _
                                                False)


        Else
            AppCallback.QuickCueMediaItemAsync(Me, _
                                               New QuickPlayParams(_AllViewModelItems.SelectedItem.MediaItem.DeepCopy, playMode.Value, PlayMediaSourceEnum.MediaLibraryGrid, PlayerOrderSettings.ItemTypesEnum.PreviewItem), _
                                               False)

        End If

    End Sub

    ' <summary> Cue and immediately preview one of the Media Library's MediaItem records in the current view. </summary>
    Public ReadOnly Property CueMediaPreviewCommand As Prism.Commands.DelegateCommand(Of QuickPlayMediaModeEnum?)
        Get
            Return _CueMediaPreviewCommand
        End Get
    End Property

#End Region

#End Region

#Region "Edit Item"

    ' <summary> Edit the selected MediaItem record. </summary>
    Public Event EditItem As IViewTileEditable.EditItemEventHandler Implements IViewTileEditable.EditItem

#End Region

End Class
