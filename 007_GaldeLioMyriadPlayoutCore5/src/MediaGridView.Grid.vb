Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5
Imports Prism.Commands

''' <summary>
''' The media grid's page: NumberColumns x NumberRows slots showing the media ids from the base id
''' on, column by column; the database it reads them from and watches for changes; its commands
''' and its part as a tile.
''' </summary>
Partial Public Class MediaGridView

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Which slot UpdateMediaDisplayAsync selects once a page is read: one of these, or any value
    ''' of 0 or more as a slot index.
    ''' </summary>
    Public Enum MediaItemSelection
        PreserveIndex = -1
        PreserveMediaId = -2
        ResetToFirst = -3
        DontSelect = -4
    End Enum

    ''' <summary>The page's slots; slot i shows media id _BaseMediaId + i.</summary>
    Private ReadOnly _AllViewModelItems As New MediaItemsViewModel
    Private _BaseMediaId As Long = 1
    Private _NumberColumns As Integer
    Private _NumberRows As Integer
    Private _MyriadMedia As MyriadMedia
    Private WithEvents _DatabaseNotification As SqlNotification
    Private _RefreshDisplayTask As Task
    Private _RefreshDisplayCancelSource As CancellationTokenSource
    Private _MediaItemWidth As Double = 120
    Private _MediaItemHeight As Double = 60

    ''' <summary>
    ''' Builds the page and the commands once the XAML is loaded: three columns of four rows until
    ''' the tile's preferences say otherwise.
    ''' </summary>
    Private Sub CreateGrid(sender As Object, e As EventArgs) Handles Me.Initialized
        AddHandler _AllViewModelItems.SelectedMediaItemChangedEvent, AddressOf _AllViewModelItems_SelectedMediaItemChanged
        NumberColumns = _TilePreferences.NumberColumns
        NumberRows = _TilePreferences.NumberRows
        Dim column As New FrameworkElementFactory(GetType(WrapPanel))
        column.SetValue(WrapPanel.OrientationProperty, Orientation.Vertical)
        column.SetBinding(WrapPanel.ItemWidthProperty, New Binding(NameOf(MediaItemWidth)) With {.Source = Me})
        column.SetBinding(WrapPanel.ItemHeightProperty, New Binding(NameOf(MediaItemHeight)) With {.Source = Me})
        MediaGridItemsControl.ItemsPanel = New ItemsPanelTemplate(column)
        MediaGridItemsControl.ItemsSource = _AllViewModelItems
        SearchResultsGrid.SetBinding(ItemsControl.ItemsSourceProperty, New Binding(NameOf(SearchResultsMediaItemsViewModel)) With {.Source = Me})
        RibbonControl.DataContext = Me

        _SearchMediaCommand = New DelegateCommand(AddressOf SearchMediaAsync, AddressOf CanSearchMedia)
        _SearchSimilarCommand = New DelegateCommand(Of MediaGridViewSearchTypeEnum?)(AddressOf SearchSimilarMedia, AddressOf CanSearchSimilarMedia)
        SearchMediaParams = New GaldeLio.MyriadDatabaseCore5.SearchMediaParams
        _JumpHomeCommand = New DelegateCommand(AddressOf JumpHome)
        _SetHomeIdCommand = New DelegateCommand(Of Integer?)(AddressOf SetHomeId)
        _ShowJumpToIdCommand = New DelegateCommand(AddressOf ShowJumpToIdAsync)
        _JumpToMediaIdCommand = New DelegateCommand(Of Integer?)(AddressOf JumpToMediaId)
        _JumpToMostRecentNewMedia = New DelegateCommand(AddressOf JumpToMostRecent)
        _NavigationBackCommand = New DelegateCommand(AddressOf ExecuteNavigationBackAsync, AddressOf CanExecuteNavigationBack)
        _DisplayJumpSetCommand = New DelegateCommand(Of MediaItemJumpSetTypeEnum?)(AddressOf DisplayJumpSet)
        _DeleteMediaCommand = New DelegateCommand(AddressOf ExecuteDeleteItem, AddressOf CanExecuteEditExistingMedia)
        _MoveMediaCommand = New DelegateCommand(AddressOf MoveMedia, AddressOf CanExecuteMoveMedia)
        _CopyMediaCommand = New DelegateCommand(AddressOf CopyMedia, AddressOf CanExecuteMoveMedia)
        _PlayMediaCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(AddressOf PlayMedia, AddressOf CanExecutePlayMedia)
        _CueMediaCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(AddressOf CueMedia, AddressOf CanExecutePlayMedia)
        _PreviewMediaCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(AddressOf PreviewMedia, AddressOf CanExecutePlayMedia)
        _CueMediaPreviewCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(AddressOf CueMediaPreview, AddressOf CanExecutePlayMedia)
        _EditMediaCommand = New DelegateCommand(Of EditMediaTypeEnum?)(AddressOf EditMedia, AddressOf CanExecuteEditMediaByEditType)
        _PublishMediaCommand = New DelegateCommand(AddressOf PublishMedia, AddressOf CanExecutePublishMedia)
        _RecordItemCommand = New DelegateCommand(AddressOf ExecuteRecordItem, AddressOf CanExecuteRecordItem)
        _DisplayItemInfoCommand = New DelegateCommand(AddressOf ExecuteDisplayItemInfo, AddressOf CanExecuteDisplayItemInfo)
        _FixOrphanedItemCommand = New DelegateCommand(AddressOf FixOrphanedItemAsync, AddressOf CanExecuteEditMedia)
        _AddMediaToPadCommand = New DelegateCommand(AddressOf ExecuteAddToPad, AddressOf CanExecuteAddToPad)
        _ImportPadMixdownCommand = New DelegateCommand(AddressOf ExecuteImportPadMixdown, AddressOf CanExecuteImportPadMixdown)
        _AddMediaToLogCommand = New DelegateCommand(AddressOf ExecuteAddToLog, AddressOf CanExecuteAddToLogFull)
        _AddMediaToFavouritesCommand = New DelegateCommand(AddressOf ExecuteAddToFavourites, AddressOf CanExecuteAddToFavourites)
        _ImportFileCommand = New DelegateCommand(AddressOf ImportFile, AddressOf CanExecuteImportFile)
    End Sub

    ''' <summary>Pages back (by jumpBy ids, else a page), while the page is not the first.</summary>
    Public ReadOnly Property ScrollPageLeftCommand As New DelegateCommand(Of Object)(AddressOf ScrollPageLeft, Function(jumpBy) _BaseMediaId > 1)

    ''' <summary>Pages on, while the database has an id after the page.</summary>
    Public ReadOnly Property ScrollPageRightCommand As New DelegateCommand(Of Object)(AddressOf ScrollPageRight, Function(jumpBy) _MyriadDatabase IsNot Nothing AndAlso _MyriadDatabase.Media.IsMediaIdValid(CInt(_BaseMediaId + _AllViewModelItems.Count)))

#Region "Page"

    ''' <summary>Columns of the page (at least 1); the slots follow.</summary>
    Public Property NumberColumns As Integer
        Get
            Return _NumberColumns
        End Get
        Set(value As Integer)
            value = Math.Max(value, 1)
            If _NumberColumns <> value Then
                _NumberColumns = value
                UpdateSlotCount()
                NotifyPropertyChanged("NumberColumns")
            End If
        End Set
    End Property

    ''' <summary>Rows of the page (at least 1); the slots follow.</summary>
    Public Property NumberRows As Integer
        Get
            Return _NumberRows
        End Get
        Set(value As Integer)
            value = Math.Max(value, 1)
            If _NumberRows <> value Then
                _NumberRows = value
                UpdateSlotCount()
                NotifyPropertyChanged("NumberRows")
            End If
        End Set
    End Property

    ''' <summary>Adds or removes empty slots at the end so there is one for each cell of the page.</summary>
    Private Sub UpdateSlotCount()
        Dim slots = _NumberColumns * _NumberRows
        While _AllViewModelItems.Count < slots
            _AllViewModelItems.Add(New MediaItemViewModel)
        End While
        While _AllViewModelItems.Count > slots
            _AllViewModelItems.RemoveAt(_AllViewModelItems.Count - 1)
        End While
        UpdateMediaItemViewItemsSizes()
    End Sub

    ''' <summary>
    ''' Moves the page to start at mediaId (never below 1). With rememberForBack the page left is
    ''' kept for the Back command.
    ''' </summary>
    Private Sub SetBaseMediaId(mediaId As Long, rememberForBack As Boolean)
        mediaId = Math.Max(mediaId, 1)
        If rememberForBack AndAlso mediaId <> _BaseMediaId Then _LastBaseMediaId = _BaseMediaId
        _BaseMediaId = mediaId
        If _TilePreferences IsNot Nothing Then _TilePreferences.LastBaseMediaId = CInt(mediaId)
        NavigationBackCommand?.RaiseCanExecuteChanged()
        ScrollPageLeftCommand?.RaiseCanExecuteChanged()
        ScrollPageRightCommand?.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>Width of a slot: the visible width shared by the columns.</summary>
    Public Property MediaItemWidth As Double
        Get
            Return _MediaItemWidth
        End Get
        Private Set(value As Double)
            If _MediaItemWidth <> value Then
                _MediaItemWidth = value
                NotifyPropertyChanged("MediaItemWidth")
            End If
        End Set
    End Property

    ''' <summary>Height of a slot: the visible height shared by the rows.</summary>
    Public Property MediaItemHeight As Double
        Get
            Return _MediaItemHeight
        End Get
        Private Set(value As Double)
            If _MediaItemHeight <> value Then
                _MediaItemHeight = value
                NotifyPropertyChanged("MediaItemHeight")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fits the slots to the space the grid has, and shows them in the view style of the tile's
    ''' preferences.
    ''' </summary>
    Private Sub UpdateMediaItemViewItemsSizes()
        If MediaGridScrollView Is Nothing OrElse _NumberColumns = 0 OrElse _NumberRows = 0 Then Return
        If MediaGridScrollView.ActualWidth > 0 Then MediaItemWidth = Math.Floor(MediaGridScrollView.ActualWidth / _NumberColumns)
        If MediaGridScrollView.ActualHeight > 0 Then MediaItemHeight = Math.Floor(MediaGridScrollView.ActualHeight / _NumberRows)
        Dim templateKey As String
        Select Case _TilePreferences?.ViewStyle
            Case ViewStyle.SimpleSingleRow
                templateKey = "MediaItemSimpleRowTemplate"
            Case ViewStyle.EnhancedSingleRow
                templateKey = "MediaItemRowTemplate"
            Case Else
                templateKey = "MediaItemStandardTemplate"
        End Select
        MediaGridItemsControl.ItemTemplate = CType(MediaGridItemsControl.Resources(templateKey), DataTemplate)
    End Sub

    ''' <summary>
    ''' False while the preferences rebuild the page, so changes the database reports meanwhile
    ''' do not re-read it.
    ''' </summary>
    Public Property AutoUpdateDisplay As Boolean = True

    ''' <summary>Whether the Record command may record into the selected slot.</summary>
    Public Property ShowRecordItem As Boolean = True

    ''' <summary>Shows the search tab and its results in place of the page.</summary>
    Private Sub ShowSearchMedia()
        SearchMediaTab.IsSelected = True
        SearchResultsGrid.Visibility = Visibility.Visible
    End Sub

    ''' <summary>Enter in the quick search box searches for its text and shows what it finds.</summary>
    Private Sub SearchTextCombo_KeyDown(sender As Object, e As KeyEventArgs) Handles SearchTextCombo.KeyDown
        If e.Key <> Key.Enter OrElse Not SearchMediaCommand.CanExecute() Then Return
        e.Handled = True
        ShowSearchMedia()
        SearchMediaCommand.Execute()
    End Sub

    ''' <summary>The ribbon's play group works while there is an engine to play on.</summary>
    Public ReadOnly Property PlaybackControlsEnabled As Boolean
        Get
            Return _MediaEngine IsNot Nothing
        End Get
    End Property

    ''' <summary>The ribbon's search tab and edit group work while there is a database to search.</summary>
    Public ReadOnly Property SearchControlsEnabled As Boolean
        Get
            Return _MyriadDatabase IsNot Nothing
        End Get
    End Property

    ''' <summary>The search results cover the page only while the search tab is open.</summary>
    Private Sub RibbonControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles RibbonControl.SelectionChanged
        If e.OriginalSource Is RibbonControl Then SearchResultsGrid.Visibility = If(SearchMediaTab.IsSelected, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>The jump window's preview: the grid follows the id typed, without touching Back.</summary>
    Private Sub JumpToMedia_SelectionChanged(currentMediaId As Integer)
        PreviewJumpToMediaId(currentMediaId)
    End Sub

#End Region

#Region "Database"

    ''' <summary>
    ''' The database the page is read from. Its media changes reach the slots, and changes to the
    ''' page's rows re-read it while the tile is loaded.
    ''' </summary>
    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            If _MyriadDatabase Is value Then Return
            If _MyriadMedia IsNot Nothing Then RemoveHandler _MyriadMedia.ActionEvent, AddressOf _MyriadMedia_ActionEvent
            StopDatabaseNotification()
            _MyriadDatabase = value
            _MyriadMedia = value?.Media
            If _MyriadMedia IsNot Nothing Then AddHandler _MyriadMedia.ActionEvent, AddressOf _MyriadMedia_ActionEvent
            StationSettings = value?.GetStationSettings(StationId, True)
            NotifyPropertyChanged("MyriadDatabase")
            NotifyPropertyChanged(NameOf(SearchControlsEnabled))
            If value IsNot Nothing Then
                If IsLoaded Then StartDatabaseNotification()
                ' The preferences are applied again now that there is a database to read the
                ' page from.
                Dim preferences = _TilePreferences
                _TilePreferences = Nothing
                TilePreferences = preferences
            End If
        End Set
    End Property

    Private Sub StartDatabaseNotification()
        If _MyriadDatabase Is Nothing OrElse _DatabaseNotification IsNot Nothing Then Return
        _DatabaseNotification = New SqlNotification("MediaGridView", _MyriadDatabase.GetDatabaseConnectionString(), True)
        UpdateMediaDisplayAsync(MediaItemSelection.PreserveIndex, True)
    End Sub

    Private Sub StopDatabaseNotification()
        _DatabaseNotification?.StopNotification()
        _DatabaseNotification = Nothing
    End Sub

    Private Sub MediaGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        StartDatabaseNotification()
    End Sub

    Private Sub MediaGridView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        StopDatabaseNotification()
    End Sub

    ''' <summary>
    ''' A row of the page changed in the database: the page is read again on the UI thread, unless a
    ''' page change cancels the refresh first.
    ''' </summary>
    Private Sub _DatabaseNotification_NotificationTriggered(sender As SqlNotification, e As SqlClient.SqlNotificationEventArgs) Handles _DatabaseNotification.NotificationTriggered
        If Not AutoUpdateDisplay Then Return
        Dim cancelSource As New CancellationTokenSource
        _RefreshDisplayCancelSource = cancelSource
        _RefreshDisplayTask = Dispatcher.InvokeAsync(Sub()
                                                         If Not cancelSource.IsCancellationRequested Then RefreshDisplayAsync()
                                                     End Sub).Task
    End Sub

#End Region

#Region "Export"

    ''' <summary>
    ''' Exports the selected audio item to a file the user names, in the format its extension
    ''' gives (chosen in the format chooser), offering to show it in Explorer afterwards.
    ''' </summary>
    Private Async Sub ExportMediaFileAsync()
        Dim mediaItem = _AllViewModelItems.SelectedItem?.MediaItem
        If _MyriadDatabase Is Nothing OrElse mediaItem Is Nothing Then Return
        If mediaItem.TotalLength <= TimeSpan.Zero OrElse mediaItem.ContentType <> MediaItem.ContentTypesEnum.AudioFile Then
            MessageBox.Show("Only audio items with media can be exported.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        If mediaItem.AudioFormat Is Nothing Then mediaItem.AudioFormat = AudioFormat.ReadFromAudioFile(mediaItem.MediaLocation)
        If mediaItem.AudioFormat Is Nothing Then
            MessageBox.Show("The audio format could not be read from the file!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        Dim saveDialog As New Microsoft.Win32.SaveFileDialog With {
            .Filter = MultimediaApi.GetFormatFilter(AudioFormat.FormatTypeEnum.Wav Or AudioFormat.FormatTypeEnum.Mp3, "|").TrimEnd("|"c),
            .FileName = _MyriadDatabase.DatabaseSettings.Media.GetExportFiletitle(mediaItem, "") & IO.Path.GetExtension(mediaItem.MediaLocation),
            .Title = "Export media File", .OverwritePrompt = True, .CheckPathExists = True}
        If saveDialog.ShowDialog(Window.GetWindow(Me)) <> True Then Return
        Dim exportFilename = saveDialog.FileName
        Dim formatType = AudioFormat.GetAudioFormatTypeFromFileExtension(exportFilename)
        If formatType = AudioFormat.FormatTypeEnum.None Then Return
        Dim exportFormat = mediaItem.AudioFormat.GetCopy
        exportFormat.FormatType = formatType
        If Not exportFormat.ShowFormatChooser(Window.GetWindow(Me), formatType, AudioFormat.FormatChooserSectionEnum.FF_ALL) Then Return
        If Not GeneralEx.DFSDelete(exportFilename) Then Return

        Dim progress As ProgressClass = AppCallback?.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
        If progress IsNot Nothing Then AppCallback.DisplayDockedProgressBar(Me, progress)
        Dim exportParams As New MyriadMedia.ExportFileParams With {.AudioFormat = exportFormat, .Progress = progress}
        Dim success = Await Task.Run(Function() _MyriadDatabase.Media.ExportMediaFile(mediaItem.MediaId, exportFilename, exportParams))
        MetricsWatcher.TrackEvent("ExportMediaFile", New Dictionary(Of String, String) From {{"exportFormat", exportFormat.ToString()}}, Nothing)
        If progress IsNot Nothing Then AppCallback.ReleaseDockedProgressBar(Me, progress)

        If success AndAlso _CurrentUser?.Preferences?.MediaItems?.PromptShowInExplorerAfterExport AndAlso
            MessageBox.Show($"Your item has been exported to '{exportFilename}',{vbCrLf}{vbCrLf}Do you want to see it in Explorer?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            Process.Start("explorer.exe", "/select,""" & exportFilename & """")
        End If
    End Sub

#End Region

#Region "IViewTilePlayout, IJogable"

    ''' <summary>The station's log, for the tiles that add to it.</summary>
    Public Property Log As ILog Implements IViewTilePlayout.Log

    Public Property StationInfo As StationInfo Implements IViewTilePlayout.StationInfo

    ''' <summary>The grid has no shuttle: like its start and finish, a shuttle change does nothing.</summary>
    Public Sub DoShuttleChanged(shuttleAmount As Integer) Implements IJogable.DoShuttleChanged
    End Sub

#End Region

#Region "IViewTile"

    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return "Media Grid"
        End Get
    End Property

    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return True
        End Get
    End Property

    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Get
            Return RibbonControl.Visibility <> Visibility.Visible
        End Get
        Set(value As Boolean)
            RibbonControl.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
            NotifyPropertyChanged("IsRibbonMinimised")
        End Set
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive

    Public Sub StartTile() Implements IViewTile.StartTile
        StartDatabaseNotification()
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        StopDatabaseNotification()
        StartDatabaseNotification()
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        StopDatabaseNotification()
        If unloading AndAlso PersonalJumpSet IsNot Nothing Then PersonalJumpSet.IsWatchingFile = False
    End Sub

    ''' <summary>The layout keeps the station lock and the SmartInfo engine the tile reports to.</summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        LockToStationId = If(x Is Nothing, -1, XmlFn.ReadSettingFromXml(x, "lockToStationId", -1))
        SmartInfoEngineId = If(x Is Nothing, 0, XmlFn.ReadSettingFromXml(x, "smartInfoEngineId", 0))
        Return True
    End Function

    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim x As New XElement(XName.Get("mediaGridViewSettings", ""))
        x.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))
        x.Add(XmlFn.ToXElement(SmartInfoEngineId, "smartInfoEngineId"))
        Return x
    End Function

#End Region

#Region "Grid, search and results events"

    ''' <summary>Pressing a slot (either button) selects it, so its menu and the commands act on it.</summary>
    Private Sub MediaItemMouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim slot = TryCast(TryCast(sender, FrameworkElement)?.DataContext, MediaItemViewModel)
        If slot IsNot Nothing Then _AllViewModelItems.SelectedItem = slot
    End Sub

    ''' <summary>Releasing the left button over a slot gives the grid the keyboard (arrows, jog, Ctrl+Insert).</summary>
    Private Sub MediaItemMouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then Focus()
    End Sub

    ''' <summary>A double click previews the slot's item or plays it, as the user prefers.</summary>
    Private Sub MediaItemMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If TryCast(TryCast(sender, FrameworkElement)?.DataContext, MediaItemViewModel)?.HasPlayableContent <> True Then Return
        If _CurrentUser?.Preferences?.MediaItems?.PreviewItemsOnDoubleClick = True Then
            PreviewMediaCommand.Execute(Nothing)
        Else
            PlayMediaCommand.Execute(Nothing)
        End If
    End Sub

    ''' <summary>A slot's menu only opens over a selected slot.</summary>
    Private Sub MediaGridItemsControl_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        If _AllViewModelItems.SelectedItem Is Nothing Then e.Handled = True
    End Sub

    ''' <summary>The slots are sized to the room the scroller has whenever that changes.</summary>
    Private Sub MediaGridScrollView_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        If e.ViewportWidthChange <> 0 OrElse e.ViewportHeightChange <> 0 Then UpdateMediaItemViewItemsSizes()
    End Sub

    ''' <summary>The library's advanced search, starting from the quick search text; the item picked is shown in the grid.</summary>
    Private Async Sub AdvancedSearchButton_Click(sender As Object, e As RoutedEventArgs)
        If _MyriadDatabase Is Nothing Then Return
        Dim params As New PlayoutCoreShared.BrowseForLibraryItemParams With {.StationId = StationId, .SearchText = If(SearchTextCombo.Text, "")}
        Dim picked = Await PlayoutCoreShared.BrowseForLibraryItemAsync(Me, _MyriadDatabase, _CurrentUser, MediaEngine, Qae, AppCallback, StationRecentInfo, params)
        If picked IsNot Nothing Then JumpToMediaId(picked.MediaId)
    End Sub

    ''' <summary>A copied result cell holds its text.</summary>
    Private Sub SearchResultsGrid_CopyingCellClipboardContent(sender As Object, e As DataGridCellClipboardEventArgs)
        e.Content = If(e.Content?.ToString, "")
    End Sub

    ''' <summary>Only the results' text, number, date and time properties become columns.</summary>
    Private Sub SearchResultsGrid_AutoCreatingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
        Dim type = If(Nullable.GetUnderlyingType(e.PropertyType), e.PropertyType)
        e.Cancel = Not (type.IsPrimitive OrElse type Is GetType(String) OrElse type Is GetType(Date) OrElse type Is GetType(TimeSpan) OrElse type.IsEnum)
    End Sub

    ''' <summary>A right click selects the result row under it, so its menu acts on that row.</summary>
    Private Sub SearchResultsGrid_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row = HelperWpf.FindParent(Of Xceed.Wpf.DataGrid.DataRow)(e.OriginalSource)
        Dim result = TryCast(row?.DataContext, MediaItemViewModel)
        If result IsNot Nothing Then SearchResultsMediaItemsViewModel.SelectedItem = result
    End Sub

#End Region

#Region "IDropTarget"

    ''' <summary>A media item dragged from the results, the library or another grid may be dropped on a slot the user may edit.</summary>
    Public Sub DragOver(dropInfo As GongSolutions.Wpf.DragDrop.IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.DragOver
        Dim slot = TryCast(TryCast(dropInfo.VisualTarget, FrameworkElement)?.DataContext, MediaItemViewModel)
        dropInfo.Effects = If(TypeOf dropInfo.Data Is MediaItemViewModel AndAlso slot IsNot Nothing AndAlso DbCoreShared.CanEditMediaItem(slot.MediaId, _CurrentUser),
                              DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    ''' <summary>The dropped item is copied to the slot's media id (after the copy's own checks and questions).</summary>
    Public Sub Drop(dropInfo As GongSolutions.Wpf.DragDrop.IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.Drop
        Dim slot = TryCast(TryCast(dropInfo.VisualTarget, FrameworkElement)?.DataContext, MediaItemViewModel)
        Dim dropped = TryCast(dropInfo.Data, MediaItemViewModel)
        If slot IsNot Nothing AndAlso dropped IsNot Nothing Then CopyMediaAsync(dropped.MediaId, slot.MediaId)
    End Sub

#End Region

End Class
