Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.WPF
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.Licensing5.Wpf
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.SmoothStream5
Imports DevComponents.WpfRibbon
Imports Microsoft.Win32
Imports Prism.Commands
Imports Xceed.Wpf.DataGrid
Imports GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared


Partial Public Class MediaLibraryView
    Inherits UserControl


#Region "Properties and backing fields"


    Private _DisplayItemInfoCommand As DelegateCommand
    Private _ImportFileCommand As DelegateCommand(Of MediaItemTypes?)
    Private _ImportWizardCommand As DelegateCommand
    Private _ExportTransportFileCommand As DelegateCommand
    Private _ExportMediaFileCommand As DelegateCommand
    Private _ReadItemInformationCts As CancellationTokenSource

#End Region


#Region "Methods and Functions"


#Region " Input"


    Private _TilePreferences As MediaLibraryTilePreferences

#End Region


#Region "Add To Favourites"

#Region "Add to Favourites Methods"

    ''' <summary>
    ''' Enabled only when a favourites model exists, the selection has content, and the current set
    ''' has at least one empty slot.
    ''' </summary>
    Private Function CanExecuteAddToFavourites() As Boolean

        Dim ObjFavouritesSet As FavouritesSet

        If _FavouritesModel Is Nothing Then

            CanExecuteAddToFavourites = False
            Exit Function

        End If


        If _ViewModel.SelectedItemHasContent = False Then

            CanExecuteAddToFavourites = False
            Exit Function

        End If

        ' Check whether currently selected Favourite window is empty
        ObjFavouritesSet = _FavouritesModel.CurrentSet

        For Each ObjFavouriteViewModel In ObjFavouritesSet.FavouritesList
            If ObjFavouriteViewModel.MediaItem Is Nothing Then
                CanExecuteAddToFavourites = True
                Exit Function
            End If
        Next

        ObjFavouritesSet = Nothing
        CanExecuteAddToFavourites = False

    End Function

    Private Sub ExecuteAddToFavourites()

        ' This code is similar to the code in DoAddSelectionToFavourites(), but with the following important differences:-
        '   - This code will always add items to the first available locations (in order)
        '   - It will not ask the user how many times to add
        '   - It will save the FavouriteSet changes to the file
        '   - In order not to introduce a regression, I put this subroutine in a group by itself and wrote it from scratch

        Dim ObjCurrentFavouritesSet As FavouritesSet
        Dim IntAddedItems As Integer
        Dim DictionaryData As Dictionary(Of String, String)
        Dim CallerType As DelegateCommandCallerTypeEnum
        Dim BlnCanSave As Boolean = True

        If _FavouritesModel Is Nothing Then Exit Sub

        ' Track that user has requested to add to Favourites
        CallerType = GetDelegateCommandCallerType(New StackTrace())
        DictionaryData = New Dictionary(Of String, String) From {
            {"callerType", CallerType.ToString}
        }
        MetricsWatcher.TrackEvent("AddToFavourites", DictionaryData)


        ObjCurrentFavouritesSet = _FavouritesModel.CurrentSet
        If ObjCurrentFavouritesSet.SetType = FavouritesTypeEnum.Network Then Exit Sub
        IntAddedItems = 0

        ' Each selected item takes the first empty slot at that moment, so slots fill in list
        ' order. Non-MediaItemViewModel entries are skipped and not counted.
        For Each ObjListItem In SearchResultsGrid.SelectedItems

            ' Test if list item is a valid MediaItemViewModel item
            If TypeOf ObjListItem Is MediaItemViewModel Then
                Dim ObjMediaItemViewModel = DirectCast(ObjListItem, MediaItemViewModel)
                ' Find next available favourite location for this item
                Dim ObjFavouriteItem = ObjCurrentFavouritesSet.FavouritesList.FirstOrDefault(Function(p) p.MediaItem Is Nothing)
                ' Once the set is full, any remaining selected items are not added. Only the count
                ' reported below shows this.
                If ObjFavouriteItem IsNot Nothing Then
                    ' Add item to current Favourites Set
                    ObjCurrentFavouritesSet.SetFavourite(ObjFavouriteItem.FavouriteIndex, ObjMediaItemViewModel.MediaItem.DeepCopy())
                    IntAddedItems += 1
                Else
                    ' Current Favourite Set is full, so exit loop
                    Exit For
                End If

            End If

        Next

        ' If the Favourites have been modified, store the changes to the disk
        If CurrentUser IsNot Nothing Then

            Select Case ObjCurrentFavouritesSet.SetType

                Case FavouritesTypeEnum.Personal
                    ' Save the Personal Favourites (need "Personal" Write access)
                    If CurrentUser.MyriadPermissions.Favourites.CanEditPersonal = False Then BlnCanSave = False

                Case FavouritesTypeEnum.Shared
                    ' Save the Shared Favourites (need "Shared" Write access)
                    If CurrentUser.MyriadPermissions.Favourites.CanEditShared = False Then BlnCanSave = False

            End Select

            ' Write the modified favourites to disk
            If BlnCanSave Then ObjCurrentFavouritesSet.SaveToFile()

        End If

        ' The message reflects how many items were placed, not how many were selected.
        Select Case IntAddedItems

            Case 0
                MessageBox.Show("No items were added to the current Favourites Set", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)

            Case 1
                MessageBox.Show("1 item was added to the current Favourites Set", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)

            Case Else
                MessageBox.Show($"{IntAddedItems.ToString} items were were added to the current Favourite Set", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)

        End Select

        ObjCurrentFavouritesSet = Nothing

    End Sub


#End Region


#End Region

#Region "Display Item Info"

#Region "Display Item Info Properties"

    Public ReadOnly Property DisplayItemInfoCommand As DelegateCommand
        Get
            Return _DisplayItemInfoCommand
        End Get
    End Property

#End Region

#Region "Display Item Info methods"

    ''' <summary>
    ''' Disabled for empty slots and in RemoteMode. ExecuteDisplayItemInfo repeats these checks
    ''' because Execute can be called directly.
    ''' </summary>
    Private Function CanExecuteDisplayItemInfo() As Boolean

        If _ViewModel.SelectedItemHasContent = False Then

            ' Slot must have content
            CanExecuteDisplayItemInfo = False
            Exit Function

        End If

        If RemoteMode Then

            CanExecuteDisplayItemInfo = False

        Else

            CanExecuteDisplayItemInfo = True

        End If

    End Function

    Private Sub ExecuteDisplayItemInfo()

        If _ViewModel Is Nothing Then Exit Sub

        If _ViewModel.FilteredDisplayItems.SelectedItem Is Nothing Then Exit Sub

        If _ViewModel.SelectedItemHasContent = False Then
            MessageBox.Show($"Media Item {_ViewModel.FilteredDisplayItems.SelectedItem.MediaIdString} is Empty!", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        If RemoteMode Then Return


        ' The full item is read from the database. If it cannot be read, no info event is raised.
        Dim ObjMediaItem As MediaItem = ViewModel.MediaBase.ReadEntireItem(_ViewModel.FilteredDisplayItems.SelectedItem.MediaId, False)

        If ObjMediaItem Is Nothing Then Exit Sub

        RaiseEvent DisplayItemInfo(Me, New IViewTileSmartInfoSource.DisplayInfoItemEventArgs(StationId, ObjMediaItem, Qae, StationRecentInfo))


    End Sub


#End Region

#End Region


#Region "Import File"

#Region "Import File Properties"

    Public ReadOnly Property ImportFileCommand As DelegateCommand(Of MediaItemTypes?)
        Get
            Return _ImportFileCommand
        End Get
    End Property

#End Region

#Region "Import File Methods"

    ''' <summary>
    ''' A Nothing type means a Personal import, which is gated by AllowEditPersonalMedia. A typed
    ''' import only needs any write range. The permission for the exact target ID is checked in
    ''' ImportFile.
    ''' </summary>
    Private Function CanImportFile(ItemType As MediaItemTypes?) As Boolean

        If MyriadDatabase Is Nothing Then Return False
        If CurrentUser?.MyriadPermissions Is Nothing Then Return False

        With CurrentUser.MyriadPermissions

            If ItemType Is Nothing Then

                CanImportFile = .MediaItems.AllowEditPersonalMedia

            Else

                CanImportFile =
                    (.MediaItems.WriteRanges.Count > 0)

            End If

        End With

    End Function

    Private Sub ImportFile(itemType As MediaItemTypes?)

        Dim DictionaryData As Dictionary(Of String, String)
        Dim CallerType As DelegateCommandCallerTypeEnum

        ' Track that user has requested to import file
        CallerType = GetDelegateCommandCallerType(New StackTrace())
        DictionaryData = New Dictionary(Of String, String) From {
            {"callerType", CallerType.ToString},
            {"itemType", If(itemType Is Nothing, "Personal", itemType.ToString)}
        }
        MetricsWatcher.TrackEvent("ImportFile", DictionaryData)

        Dim ObjMyriadMedia As MyriadMedia
        Dim intNextMediaItemId As Integer

        If MyriadDatabase Is Nothing Then Exit Sub

        ObjMyriadMedia = MyriadDatabase.Media

        If itemType Is Nothing Then

            ' Next available item of "Personal" type (used for Personal MediaWall items)

            intNextMediaItemId = ObjMyriadMedia.FindFirstAvailablePersonalMediaId(CurrentUser, False)
            ' An ID of zero or less means there is no free slot, and the method exits without a
            ' message.
            If intNextMediaItemId <= 0 Then Exit Sub

        Else

            ' Next available item of Specific type
            intNextMediaItemId = ObjMyriadMedia.FindFirstAvailableIdByItemType(itemType.Value, False, False, False)

            ' Exit if there are no empty Media IDs of the appropriate type
            If intNextMediaItemId <= 0 Then Exit Sub

            ' If new item is a MediaWall "shared" item, then check if user have permission to import to the next available item
            If CanEditMediaItem(intNextMediaItemId, CurrentUser, True) = False Then

                MessageBox.Show(
                    $"You do not have the correct MediaWall Write permissions to be able to import into the next available Media ID for that type ({intNextMediaItemId})",
                    ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub

            End If

        End If

        Dim ObjOpenFileDialog As OpenFileDialog = New OpenFileDialog
        With ObjOpenFileDialog
            .Filter =
                "All importable files|*.ogg;*.mp2;*.mp3;*.wav;*.wma;*.3g*;*.aac;*.adts;*.m4a;*.mp4;*.zip|" &
                "All audio files|*.ogg;*.mp2;*.mp3;*.wav;*.wma;*.3g*;*.aac;*.adts;*.m4a;*.mp4|" &
                MultimediaApi.GetFormatFilter(AudioFormat.FormatTypeEnum.HiDefAF, "|") &
                "Transport files|*.zip|" &
                "All Files|*.*"
            .FilterIndex = 0
            .Title = $"Select a file to import into Media ID {intNextMediaItemId}:"
            .CheckFileExists = True
            .Multiselect = True
            .DefaultExt = ""
            .FileName = ""
        End With

        ' A cancelled dialog returns False, so nothing is imported.
        If Not ObjOpenFileDialog.ShowDialog Then Exit Sub

        Dim StrDiskFileArray As String()
        ' All chosen files are passed with this one starting Media ID. Only this ID was
        ' permission-checked above.
        Dim IntNextMediaItemId2 = intNextMediaItemId


        ' Blank file names are dropped. If none remain, nothing is imported.
        StrDiskFileArray = ObjOpenFileDialog.FileNames.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).ToArray

        If StrDiskFileArray.Length <= 0 Then Exit Sub


        ' Run asynchronously so that everything doesn't grind to a halt while the import is set up
        Task.Run(
            Sub()

                ' Task.Run raises this event on a thread-pool thread, so handlers run off the UI
                ' thread. This method returns before they finish.
                RaiseEvent ImportFiles(Me, New IViewTileEditable.ImportFilesEventArgs(IntNextMediaItemId2, StrDiskFileArray.ToList))

            End Sub)

        ObjMyriadMedia = Nothing

    End Sub


#End Region

#End Region


#Region "Import Wizard"

#Region "Import Wizard Properties"

    Public ReadOnly Property ImportWizardCommand As DelegateCommand
        Get
            Return _ImportWizardCommand
        End Get
    End Property

#End Region

#Region "Import Wizard Methods"

    Private Function CanImportWizard() As Boolean

        If MyriadDatabase Is Nothing Then Return False
        If CurrentUser?.MyriadPermissions Is Nothing Then Return False

        With CurrentUser.MyriadPermissions

            CanImportWizard = .MediaItems.WriteRanges.Count > 0

        End With

    End Function

    Private Sub ImportWizard()

        Dim DictionaryData As Dictionary(Of String, String)
        Dim CallerType As DelegateCommandCallerTypeEnum

        ' Track that user has requested to use Import Wizard
        CallerType = GetDelegateCommandCallerType(New StackTrace())
        DictionaryData = New Dictionary(Of String, String) From {
            {"callerType", CallerType.ToString}
        }
        MetricsWatcher.TrackEvent("ImportWizard", DictionaryData)

        Dim ArgImportWizard As IViewTileEditable.ImportFilesEventArgs

        ' ID 0 with no file list. UseImportWizard tells the handler to run the wizard instead of a
        ' direct import.
        ArgImportWizard =
                New IViewTileEditable.ImportFilesEventArgs(0, Nothing) With {
                .UseImportWizard = True
            }

        RaiseEvent ImportFiles(Me, ArgImportWizard)


    End Sub


#End Region


#End Region


#Region "Export File"

    Public Property ExportTransportFileCommand As DelegateCommand
        Get
            Return _ExportTransportFileCommand
        End Get
        Set(value As DelegateCommand)
            _ExportTransportFileCommand = value
        End Set
    End Property

    Public Property ExportMediaFileCommand As DelegateCommand
        Get
            Return _ExportMediaFileCommand
        End Get
        Set(value As DelegateCommand)
            _ExportMediaFileCommand = value
        End Set
    End Property

    ''' <summary>
    ''' The export permission only blocks when the permissions object is present and denies local
    ''' export. Exactly one selected row with playable audio or video content is required.
    ''' </summary>
    Private Function CanExecuteExportSingleFile() As Boolean
        If CurrentUser?.MyriadPermissions?.MediaItems IsNot Nothing AndAlso Not CurrentUser.MyriadPermissions.MediaItems.CanExportLocally Then Return False
        If _ViewModel?.FilteredDisplayItems Is Nothing OrElse _ViewModel.FilteredDisplayItems.Count = 0 Then Return False
        If SearchResultsGrid.SelectedItems.Count <> 1 Then Return False
        Dim selectedMediaItemViewModel = _ViewModel.FilteredDisplayItems.SelectedItem
        If selectedMediaItemViewModel Is Nothing Then Return False
        If selectedMediaItemViewModel.HasPlayableContent = False Then Return False
        Select Case selectedMediaItemViewModel.MediaItem.ContentType
            Case MediaItem.ContentTypesEnum.AudioFile, MediaItem.ContentTypesEnum.Video
                Return True
        End Select
        Return False
    End Function

#End Region


#End Region


#Region "Control's ViewModel Events"

    Private Sub _ViewModel_SelectedMediaItemChanged(sender As MediaLibraryViewModel, selectedItem As MediaItemViewModel)

        ' A failing handler on the notification must not stop the Smart Info display, the
        ' preference store and the command refresh below.
        Try
            Try
                RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.MediaView,
                            New MediaItemSelectedNotificationMessage(selectedItem, StationId)))
            Catch ex As Exception
                ' If event fails to fire (usually due to a third party program with a failing event handler method),
                ' then still continue with rest of program logic.
            End Try

        Catch ex As Exception
        End Try


        If _ViewModel.CurrentUser IsNot Nothing Then

            Try
                ' Display Smart Info window
                If _TilePreferences.AutoShowSmartInfo Then

                    RaiseEvent DisplaySmartInfo(Me, New IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs(SmartInfoEngineId, StationId, selectedItem))

                End If

                ' Store the last selected item's ID
                If selectedItem IsNot Nothing AndAlso _ViewModel IsNot Nothing AndAlso _ViewModel.CurrentUser IsNot Nothing Then
                    ' The preference key is spelt exactly as shown.
                    _ViewModel.CurrentUser.Preferences.MediaItems.CustomPreference("MediaListLastMediId") = selectedItem.MediaId
                End If

            Catch ex As Exception
            End Try

        End If

        ' Update all ribbon buttons
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)

        ' With warnings off, no item validation is started.
        If ShowWarnings = False Then Exit Sub

        ' Update Icon tooltips with any item errors
        If _ReadItemInformationCts IsNot Nothing Then
            _ReadItemInformationCts.Cancel()
            _ReadItemInformationCts = Nothing
        End If

        If selectedItem Is Nothing Then
            ' Clearing the information when nothing is selected keeps an earlier item's errors
            ' from showing.
            ItemInformation = Nothing
            Return
        End If

        _ReadItemInformationCts = New CancellationTokenSource
        Dim ObjCts = _ReadItemInformationCts
        Task.Run(
            Async Function()

                Return Await selectedItem.MediaItem.GetIsValidMediaItem(False)

            End Function, ObjCts.Token).ContinueWith(
            Sub(t)
                If ObjCts.IsCancellationRequested OrElse t.Status <> TaskStatus.RanToCompletion Then Return
                ItemInformation = New MediaItemInfoViewModel(selectedItem, 0)
            End Sub, TaskScheduler.FromCurrentSynchronizationContext())

    End Sub

#End Region

    ''' <summary>
    ''' Taking focus on click lets key handling such as Ctrl+Insert reach this view.
    ''' </summary>
    Private Sub Me_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Needs the following in XAML: -- Focusable="True" MouseDown="Me_MouseDown"

        Try
            Focus()
        Catch ex As Exception
        End Try

    End Sub


    Private Sub MediaLibraryView_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        ' Only Control alone matches, so Ctrl+Shift+Insert is ignored.
        If Keyboard.Modifiers = ModifierKeys.Control Then

            If e.Key = Key.Insert Then
                ' The key is marked handled so it does not route further after opening the editor.
                e.Handled = True
                EditMediaCommand.Execute(Nothing)
                Return
            End If

        End If


    End Sub


    ''' <summary>Enter in the quick search box searches the library for its text, as the window does when it opens.</summary>
    Private Async Sub SearchTextCombo_KeyDown(sender As Object, e As KeyEventArgs) Handles SearchTextCombo.KeyDown
        If e.Key <> Key.Enter Then Return
        e.Handled = True
        _ViewModel.SearchMediaParams.AdvancedMode = False
        Await _ViewModel.SearchMediaAsync()
    End Sub


    Private Sub Ribbon_Loaded(sender As Object, e As RoutedEventArgs)
        ' Ensure that the entire ribbon is set up correctly based on the WpfThemeOptions

        Dim ObjRibbon As Ribbon

        ObjRibbon = DirectCast(sender, Ribbon)
        DevCompRibbon.SetupRibbon(ObjRibbon, True)

    End Sub


#Region " Suppress mouse right-click in the Ribbon"

    Private Sub Ribbon_MouseUp(sender As Object, e As MouseButtonEventArgs)

        ' Right-click release is swallowed so the ribbon does not process it.
        If e.ChangedButton = MouseButton.Right And e.ButtonState = MouseButtonState.Released Then
            ' Suppress mouse right-click processing (would take too long to code them all)
            e.Handled = True
        End If

    End Sub

#End Region


#Region "Item Info Display"


    Private Sub SearchResultsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)


        ' Non grid (ListView) object handler -- NOTE: ItemTemplate ListView donesn't raise event
        Dim ObjSearchResulstList = TryCast(sender, ListView)
        If ObjSearchResulstList Is Nothing Then Exit Sub

        Dim ObjMediaItemViewModel = TryCast(ObjSearchResulstList.SelectedItem, MediaItemViewModel)
        If ObjMediaItemViewModel Is Nothing Then Exit Sub

        ' In dialog mode a double-click reports the item to the host instead of previewing or
        ' playing it.
        If DialogMode Then
            ' Dialog Mode enabled
            RaiseEvent MediaItemLeftDoubleClicked(Me, New MediaItemLeftDoubleClickedArgs() With {.MediaItemViewModel = ObjMediaItemViewModel})
            Exit Sub
        End If

        ' Preview or Play the selected item
        If CurrentUser?.Preferences?.MediaItems?.PreviewItemsOnDoubleClick = True Then
            PreviewMedia()
        Else
            PlayMedia()
        End If


    End Sub


    Private Sub SearchResultsGrid_RowDoubleClick(sender As Object, e As MouseButtonEventArgs)

        ' DataGrid object handler
        Dim ObjDataRow = TryCast(sender, Xceed.Wpf.DataGrid.DataRow)
        If ObjDataRow Is Nothing Then Exit Sub

        Dim objMediaItemViewModel = TryCast(ObjDataRow.DataContext, MediaItemViewModel)
        If objMediaItemViewModel Is Nothing Then Exit Sub

        If DialogMode Then
            ' Dialog Mode enabled
            RaiseEvent MediaItemLeftDoubleClicked(Me, New MediaItemLeftDoubleClickedArgs() With {.MediaItemViewModel = objMediaItemViewModel})
            Exit Sub
        End If

        ' Preview or Play the selected item
        If CurrentUser?.Preferences?.MediaItems?.PreviewItemsOnDoubleClick = True Then
            PreviewMedia()
        Else
            PlayMedia()
        End If

    End Sub

    ''' <summary>
    ''' Right-click selects the row under the pointer first, so commands that read the selected item
    ''' act on that row.
    ''' </summary>
    Private Sub SearchResultsGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        Dim objDataRow = TryCast(sender, Xceed.Wpf.DataGrid.DataRow)
        If objDataRow Is Nothing Then Exit Sub

        Dim objMediaItemViewModel = TryCast(objDataRow.DataContext, MediaItemViewModel)
        If objMediaItemViewModel Is Nothing Then Exit Sub

        Try
            _ViewModel.FilteredDisplayItems.SelectedItem = objMediaItemViewModel
        Catch ex As Exception
        End Try

        Exit Sub

    End Sub


#End Region

#Region "Drag Drop"


    Private _SearchStartDragPoint As Point

    Private Sub SearchResultsGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SearchResultsGrid.PreviewMouseLeftButtonDown
        _SearchStartDragPoint = e.GetPosition(Nothing)
    End Sub

    Private Sub SearchResultsGrid_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles SearchResultsGrid.PreviewMouseLeftButtonUp
        ' Releasing the button clears the pending press (back to the (0,0) marker).
        _SearchStartDragPoint = Nothing
    End Sub

    Private Sub SearchResultsGrid_MouseMove(sender As Object, e As MouseEventArgs) Handles SearchResultsGrid.MouseMove

        ' Heavily modified to allow multiple items to be dragged with no focus cursor shadow.
        ' - It also only dragged selected items.
        If e.LeftButton <> MouseButtonState.Pressed Then Return
        ' A start point of (0,0) means no press is pending. Assigning Nothing to this Point
        ' structure sets it to (0,0), so a press exactly at the window origin never starts a drag.
        If _SearchStartDragPoint.X = 0 AndAlso _SearchStartDragPoint.Y = 0 Then Return

        ' See if we have selected items to drag
        Dim objMediaSource As DataGridControl = TryCast(sender, DataGridControl)
        If objMediaSource Is Nothing OrElse objMediaSource.SelectedItems Is Nothing OrElse objMediaSource.SelectedItems.Count = 0 Then
            _SearchStartDragPoint = Nothing
            Return
        End If

        ' Check if this looks like a drag
        Dim currentPos As Point = e.GetPosition(Nothing)
        Dim diff = _SearchStartDragPoint - currentPos
        ' The drag starts only once the pointer moves beyond the system minimum drag distance on
        ' at least one axis.
        If (Math.Abs(diff.X) <= SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(diff.Y) <= SystemParameters.MinimumVerticalDragDistance) Then Return

        ' Check that the DataRow under the click can be found - eg. trap non-DataRow clicks, ie. empty table space or headers
        If HelperWpf.FindParent(Of Xceed.Wpf.DataGrid.DataRow)(e.OriginalSource) Is Nothing Then
            _SearchStartDragPoint = Nothing
            Return
        End If

        Dim dragData As DataObject = Nothing

        ' A single selection is dragged as one MediaItemViewModel, and a multiple selection as a
        ' List(Of MediaItemViewModel). Drop targets must accept both shapes.
        If objMediaSource.SelectedItems.Count = 1 Then
            ' Just dragging a single item

            Dim mevm As MediaItemViewModel = TryCast(objMediaSource.SelectedItem, MediaItemViewModel)
            If mevm Is Nothing Then Return
            dragData = New DataObject(GongSolutions.Wpf.DragDrop.DragDrop.DataFormat.Name, mevm)

        Else
            ' Dragging multiple items
            Dim mevmList As List(Of MediaItemViewModel) = New List(Of MediaItemViewModel)
            ' Selected items that are not MediaItemViewModel are skipped. If none remain, no drag
            ' starts.
            For Each objItem In objMediaSource.SelectedItems
                Dim mevm As MediaItemViewModel = TryCast(objItem, MediaItemViewModel)
                If mevm Is Nothing Then Continue For
                mevmList.Add(mevm)
            Next
            If mevmList.Any Then
                dragData = New DataObject(GongSolutions.Wpf.DragDrop.DragDrop.DataFormat.Name, mevmList)
            End If

        End If

        ' Check we have something to drag
        If dragData IsNot Nothing Then

            ' NOTE - Exception can occur here, and the try/catch may mitigate for now
            Try
                ' DoDragDrop blocks until the drop finishes, and only the Copy effect is offered.
                DragDrop.DoDragDrop(objMediaSource, dragData, DragDropEffects.Copy)
            Catch ex As Exception
                ' Suppress and ignore exception for now. Have to work out cause.
            End Try

        End If

        ' The pending press is cleared so later moves with the button still down do not start a
        ' second drag.
        _SearchStartDragPoint = Nothing
        Return

    End Sub

#End Region

#Region " Smooth column resizing "

    ''' <summary>
    ''' Any ActualWidth change switches automatic sizing off, so a column the user has sized is not
    ''' overridden.
    ''' </summary>
    Private Sub Column_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "ActualWidth" Then
            ' ActualWidth is overridden by user - a reasonable assumption
            ' only way to break Automatic resizing logic
            _AutomaticColumnWidth = False
        End If
    End Sub

    Private _AutomaticColumnWidth As Boolean

    ''' <summary>
    ''' Runs only while _AutomaticColumnWidth is True. The space shared out is the width of the
    ''' scroll content presenter, not the grid's own width.
    ''' </summary>
    Private Sub SearchResultsGrid_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles SearchResultsGrid.SizeChanged

        ' This does the smooth resizing of columns
        ' On every size change, it grows or shrinks (by applying a consistent, proportional width factor)
        ' all the different column widths

        If _AutomaticColumnWidth = False Then Return

        Dim ObjDataGrid = SearchResultsGrid
        Dim ScrollContentPresenters = HelperWpf.FindVisualChildren(Of ScrollContentPresenter)(SearchResultsGrid)

        ' Find the ScrollContentPresenter for the DataGrid
        If ScrollContentPresenters Is Nothing OrElse ScrollContentPresenters.Count = 0 Then Return

        Dim ScrollContentPresenter = ScrollContentPresenters.FirstOrDefault(Function(p) p.Name = "PART_ScrollContentPresenter")
        If ScrollContentPresenter Is Nothing Then Return

        ' Set up resizing variables

        Dim DblScrollContentPresenterWidth As Double = ScrollContentPresenter.ActualWidth
        If DblScrollContentPresenterWidth <= 0 Then Return

        ' Calculate unusable column width available (eg. scroll bar appearance/disappearance, user column adjustments)

        Dim DblTotalIgnoreWidth As Double = 0

        Dim StrIgnoreFieldNames As New List(Of String) From {"ItemTitle", "ItemSubTitle", "ItemDescription"}


        ' Factor out Fixed Columns before resizing flexible columns
        ' - Ignore the RowDetail's empty column (which is always Unbound)
        For Each ObjColumn In ObjDataGrid.Columns

            ' Columns with no positive width are not counted. This includes the RowDetail's empty
            ' column.
            If ObjColumn.Width.Value <= 0 Then Continue For
            ' The three flexible columns are excluded from the fixed total. These names must match
            ' the column keys used below.
            If StrIgnoreFieldNames.IndexOf(ObjColumn.FieldName) >= 0 Then Continue For

            DblTotalIgnoreWidth += ObjColumn.Width.Value

        Next

        ' With no fixed-width columns counted, nothing is resized.
        If DblTotalIgnoreWidth <= 0 Then Return

        ' Calculate the total free space available after removing any ignored columns
        Dim DblWidthFree As Double = DblScrollContentPresenterWidth - DblTotalIgnoreWidth
        ' The free width is split into 8 units: Title 3, SubTitle 3, Description 2. For example, a
        ' 1000 presenter with 200 of fixed columns leaves 800 free. That gives a unit of 100, so
        ' the widths are 300, 300 and 200.
        Dim DblFreeColumnUnits As Double = DblWidthFree / 8

        ' If the fixed columns fill or exceed the presenter, the flexible columns keep their
        ' current widths.
        If DblFreeColumnUnits <= 0 Then Return
        ' Set size of the Title, SubTitle and Description columns respectively
        ObjDataGrid.Columns("ItemTitle").Width = DblFreeColumnUnits * 3
        ObjDataGrid.Columns("ItemSubTitle").Width = DblFreeColumnUnits * 3
        ObjDataGrid.Columns("ItemDescription").Width = DblFreeColumnUnits * 2

        ObjDataGrid = Nothing
        ' Column_PropertyChanged clears this flag on any ActualWidth change, and the width
        ' assignments above may cause such changes. Setting it back keeps automatic sizing on
        ' after the grid's own resize.
        _AutomaticColumnWidth = True

    End Sub

#End Region


End Class
