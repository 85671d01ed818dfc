Imports System.ComponentModel
Imports System.Windows.Controls
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json
Imports Prism.Commands

''' <summary>
''' The media library tile: its view model (the search and its results), its commands, the search
''' boxes that fill their lists from the database as they open, and its part as a tile (station,
''' database, engine, preferences, layout).
''' </summary>
Partial Public Class MediaLibraryView

    ''' <summary>
    ''' Connects a media library tile to its view model. The constructor subscribes to the view
    ''' model's selection and property changes and builds the commands, whose checks read the
    ''' selected result, the current user and the media engine. Properties the host sets (database,
    ''' user, engine) pass into the view model and make every command check itself again, so buttons
    ''' follow them. A station lock overrides the station: while LockToStationId is zero or more,
    ''' StationId reads and writes the lock. Settings persist two ways: SetXml and GetXml hold the
    ''' lock and the smart info engine, and tile preferences hold the search mode and the grid's
    ''' column layout as JSON.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Created with the tile and never replaced, so the handlers added in the constructor stay
    ''' attached for the tile's whole life.
    ''' </summary>
    Private ReadOnly _ViewModel As New MediaLibraryViewModel
    Private _MediaEngine As MediaEngine
    ''' <summary>
    ''' Minus one means no lock; any value of zero or more is the station id the tile is pinned to.
    ''' </summary>
    Private _LockToStationId As Integer = -1

    Public Sub New()
        InitializeComponent()
        ' A default preferences object is in place from the start, so StorePreferences has
        ' something to write into even if TilePreferences is never assigned.
        _TilePreferences = New MediaLibraryTilePreferences
        AddHandler _ViewModel.SelectedMediaItemChangedEvent, AddressOf _ViewModel_SelectedMediaItemChanged
        AddHandler _ViewModel.PropertyChanged, AddressOf _ViewModel_PropertyChanged
        ' Each command pairs its action with a check; the check runs again whenever the command's
        ' CanExecuteChanged is raised, which several setters below do for all commands at once.
        _DisplayItemInfoCommand = New DelegateCommand(AddressOf ExecuteDisplayItemInfo, AddressOf CanExecuteDisplayItemInfo)
        _ImportFileCommand = New DelegateCommand(Of MediaItemTypes?)(AddressOf ImportFile, AddressOf CanImportFile)
        _ImportWizardCommand = New DelegateCommand(AddressOf ImportWizard, AddressOf CanImportWizard)
        _ExportTransportFileCommand = New DelegateCommand(AddressOf ExportTransportFileAsync, AddressOf CanExecuteExportSingleFile)
        _ExportMediaFileCommand = New DelegateCommand(AddressOf ExportMediaFileAsync, AddressOf CanExecuteExportSingleFile)
        AddToFavouritesCommand = New DelegateCommand(AddressOf ExecuteAddToFavourites, AddressOf CanExecuteAddToFavourites)
        DeleteMediaCommand = New DelegateCommand(AddressOf ExecuteDeleteMediaAsync, AddressOf CanEditSelectedMedia)
        EditMediaCommand = New DelegateCommand(Of EditMediaTypeEnum?)(AddressOf EditMedia, Function(editType) CanEditSelectedMedia())
        ' The three playout commands differ in how they treat the mode. PlayItemCommand ignores
        ' the mode passed in and always plays with Play. CueItemCommand uses FullItem when the
        ' mode is null. PreviewItemCommand passes the mode on unchanged.
        PlayItemCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(Sub(mode) CueMediaPreview(QuickPlayMediaModeEnum.Play), AddressOf CanPlaySelectedMedia)
        CueItemCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(Sub(mode) CueMediaPreview(If(mode, QuickPlayMediaModeEnum.FullItem)), AddressOf CanPlaySelectedMedia)
        PreviewItemCommand = New DelegateCommand(Of QuickPlayMediaModeEnum?)(AddressOf CueMediaPreview, AddressOf CanPlaySelectedMedia)
    End Sub

    ''' <summary>The search and its results.</summary>
    Public ReadOnly Property ViewModel As MediaLibraryViewModel
        Get
            Return _ViewModel
        End Get
    End Property

#Region "Commands"

    Public ReadOnly Property EditMediaCommand As DelegateCommand(Of EditMediaTypeEnum?)
    Public ReadOnly Property DeleteMediaCommand As DelegateCommand
    Public ReadOnly Property AddToFavouritesCommand As DelegateCommand
    Public ReadOnly Property PlayItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTilePlayout.PlayItemCommand
    Public ReadOnly Property CueItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTileQae.CueItemCommand
    Public ReadOnly Property PreviewItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?) Implements IViewTileQae.PreviewItemCommand

    Private Function CanEditSelectedMedia() As Boolean
        ' When FilteredDisplayItems is Nothing the null-conditional yields Nothing, so there is
        ' nothing to edit and the command is disabled.
        Dim selected = _ViewModel.FilteredDisplayItems?.SelectedItem
        Return selected IsNot Nothing AndAlso DbCoreShared.CanEditMediaItem(selected.MediaId, CurrentUser)
    End Function

    Private Function CanPlaySelectedMedia(mode As QuickPlayMediaModeEnum?) As Boolean
        ' If there is no selection, HasPlayableContent is read as Nothing, and a null Boolean
        ' returns False. So a missing engine or a missing selection both disable the playout
        ' commands.
        Return _MediaEngine IsNot Nothing AndAlso _ViewModel.FilteredDisplayItems?.SelectedItem?.HasPlayableContent
    End Function

    ''' <summary>Asks the host to open the selected item in its editor (the full editor when no type is given).</summary>
    Private Sub EditMedia(editType As EditMediaTypeEnum?)
        Dim selected = _ViewModel.FilteredDisplayItems?.SelectedItem
        If selected Is Nothing Then Return
        ' Records which kind of caller ran the command, found from the stack trace, and the edit
        ' type; a null edit type is logged as FullEdit.
        MetricsWatcher.TrackEvent("EditMedia", New Dictionary(Of String, String) From {
            {"callerType", PlayoutCoreShared.GetDelegateCommandCallerType(New StackTrace).ToString}, {"editType", If(editType, EditMediaTypeEnum.FullEdit).ToString}})
        ' The tile does no editing itself; whoever handles EditItem opens the editor for the
        ' selected item.
        RaiseEvent EditItem(Me, New IViewTileEditable.EditItemEventArgs(selected))
    End Sub

    ''' <summary>Plays the selected item on a free player.</summary>
    Private Sub PlayMedia()
        ' FullItem is passed here, but PlayItemCommand's action discards its argument and plays
        ' with Play.
        PlayItemCommand.Execute(QuickPlayMediaModeEnum.FullItem)
    End Sub

    ''' <summary>Cues the selected item on a free player for previewing.</summary>
    Private Sub PreviewMedia()
        PreviewItemCommand.Execute(QuickPlayMediaModeEnum.FullItem)
    End Sub

#End Region

#Region "Filter on fly"

    ''' <summary>A search box whose list is read from the database, for the text typed, as it opens.</summary>
    Private Class ComboStateInfo
        ''' <summary>
        ''' Takes the text typed in the box and returns the entries read from the database for it.
        ''' </summary>
        Public FillTask As Func(Of String, Task(Of List(Of String)))
        ''' <summary>The text the list was last read for (Nothing before the first read).</summary>
        Public LastFilter As String
    End Class

    ''' <summary>A copyright search box: the same, for one copyright field.</summary>
    Private Class CopyrightComboStateInfo
        Public FillTask As Func(Of String, String, Task(Of List(Of String)))
        Public LastFilter As String
    End Class

    ''' <summary>
    ''' Runs only when the box's Tag holds a ComboStateInfo with a FillTask and the text has changed
    ''' since the last read. For example, opening the box with "ab" reads the list; opening it again
    ''' with "ab" reads nothing; changing the text to "abc" reads again.
    ''' </summary>
    Private Async Sub AutoCompleteComboBoxdropDownOpened(combo As ComboBox)
        Dim state = TryCast(combo?.Tag, ComboStateInfo)
        If state?.FillTask Is Nothing OrElse combo.Text = state.LastFilter Then Return
        ' LastFilter is updated before the await, so opening the box again with the same text
        ' while the read is still running does not start a second read.
        state.LastFilter = combo.Text
        SetComboEntries(combo, Await state.FillTask(combo.Text))
    End Sub

    Private Async Sub AutoCompleteCopyrightComboBoxdropDownOpened(combo As ComboBox, fieldName As String)
        Dim state = TryCast(combo?.Tag, CopyrightComboStateInfo)
        If state?.FillTask Is Nothing OrElse combo.Text = state.LastFilter Then Return
        state.LastFilter = combo.Text
        SetComboEntries(combo, Await state.FillTask(fieldName, combo.Text))
    End Sub

    ''' <summary>Shows the entries read, keeping what the user typed.</summary>
    Private Shared Sub SetComboEntries(combo As ComboBox, entries As List(Of String))
        ' Setting ItemsSource on an editable ComboBox can change its Text, so the typed text is
        ' saved first and put back afterwards.
        Dim typed = combo.Text
        combo.ItemsSource = entries
        combo.Text = typed
    End Sub

#End Region

#Region "Results grid"

    ''' <summary>The result columns of the station attribute kinds that SchedulePlus brings.</summary>
    Private Shared ReadOnly SchedulePlusFieldNames As String() = {"TypeAttribute", "GenderAttribute", "EraAttribute", "TagAttributes"}

    Private Sub UpdateSchedulePlusColumnsVisibility()
        ' Only the columns whose FieldName is in the SchedulePlus list are touched; all other
        ' columns keep their visibility.
        For Each column In SearchResultsGrid.Columns.Where(Function(c) SchedulePlusFieldNames.Contains(c.FieldName))
            column.Visible = _ViewModel.IsSchedulePlusEnabled
        Next
    End Sub

#End Region

#Region "IViewTileDatabase, IViewTileStation"

    Public Property MyriadDatabaseBasic As MyriadDatabaseBase Implements IViewTileDatabaseBasic.MyriadDatabaseBasic
        Get
            Return _ViewModel.MyriadDatabaseBasic
        End Get
        Set(value As MyriadDatabaseBase)
            ' Uses a reference check, so assigning the same database again raises no
            ' notifications.
            If _ViewModel.MyriadDatabaseBasic Is value Then Return
            _ViewModel.MyriadDatabaseBasic = value
            NotifyPropertyChanged(NameOf(MyriadDatabaseBasic))
            ' Both names are raised because MyriadDatabase is read from the same value, cast to
            ' the full type.
            NotifyPropertyChanged(NameOf(MyriadDatabase))
            ' Every command's check runs again, so buttons follow the new database.
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        End Set
    End Property

    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            ' Returns Nothing when the assigned database is only a basic one.
            Return TryCast(_ViewModel.MyriadDatabaseBasic, MyriadDatabase)
        End Get
        Set(value As MyriadDatabase)
            ' Goes through MyriadDatabaseBasic, so the same notifications and command checks
            ' happen as for a basic database.
            MyriadDatabaseBasic = value
        End Set
    End Property

    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback, IViewTileDatabaseBasic.AppCallback

    ''' <summary>-1 leaves the station free; a station id keeps the tile on that station.</summary>
    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(value As Integer)
            If _LockToStationId = value Then Return
            _LockToStationId = value
            ' Setting a lock also moves the tile to that station. Clearing the lock to -1 leaves
            ' the view model on its last station: lock 3 gives StationId 3, and a later -1 keeps
            ' StationId at 3.
            If value >= 0 Then StationId = value
            NotifyPropertyChanged(NameOf(LockToStationId))
        End Set
    End Property

    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            ' While the tile is locked, the lock wins over whatever station the view model holds.
            Return If(_LockToStationId >= 0, _LockToStationId, _ViewModel.StationId)
        End Get
        Set(value As Integer)
            ' A write while locked is replaced by the lock. With a lock of 3, setting StationId to
            ' 5 leaves the view model on 3.
            If _LockToStationId >= 0 Then value = _LockToStationId
            If _ViewModel.StationId = value Then Return
            _ViewModel.StationId = value
            NotifyPropertyChanged(NameOf(StationId))
        End Set
    End Property

    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return _ViewModel.AttributesStationId
        End Get
        Set(value As Integer)
            ' There is no equality check here; the view model's setter skips unchanged values and
            ' reloads attributes when the value changes.
            _ViewModel.AttributesStationId = value
        End Set
    End Property

#End Region

#Region "IViewTilePlayout, IViewTileQae, IViewTileEngine, IViewTileHardware"

    Public Property Log As ILog Implements IViewTilePlayout.Log
    Public Property StationInfo As StationInfo Implements IViewTilePlayout.StationInfo
    Public Property StationRecentInfo As Stations.StationRecentInformation Implements IViewTilePlayout.StationRecentInfo
    Public Property Qae As QnxtAudioEngine Implements IViewTileQae.Qae
    Public Property HardwareManager As Hardware.HardwareManager Implements IViewTileHardware.HardwareManager
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return _MediaEngine
        End Get
        Set(value As MediaEngine)
            If _MediaEngine Is value Then Return
            _MediaEngine = value
            NotifyPropertyChanged(NameOf(MediaEngine))
            ' The play, cue and preview commands depend on the engine, so all checks run again.
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        End Set
    End Property

    ''' <summary>The favourites the selected results are added to.</summary>
    Public Property FavouritesModel As FavouritesModel
        Get
            Return _FavouritesModel
        End Get
        Set(value As FavouritesModel)
            _FavouritesModel = value
            ' Only the favourites command depends on this model, so it is the only command asked
            ' to check itself again.
            AddToFavouritesCommand.RaiseCanExecuteChanged()
        End Set
    End Property
    Private _FavouritesModel As FavouritesModel

#End Region

#Region "IViewTileSmartInfoSource, IViewTileEditable, IViewTileNotification"

    Public Property SmartInfoEngineId As Integer Implements IViewTileSmartInfoSource.SmartInfoEngineId
    Public Event DisplaySmartInfo As IViewTileSmartInfoSource.DisplaySmartInfoEventHandler Implements IViewTileSmartInfoSource.DisplaySmartInfo
    Public Event DisplayItemInfo As IViewTileSmartInfoSource.DisplayItemInfoEventHandler Implements IViewTileSmartInfoSource.DisplayItemInfo

    Public Event RecordItem As IViewTileEditable.RecordItemEventHandler Implements IViewTileEditable.RecordItem
    Public Event EditItem As IViewTileEditable.EditItemEventHandler Implements IViewTileEditable.EditItem
    Public Event ImportFiles As IViewTileEditable.ImportFilesEventHandler Implements IViewTileEditable.ImportFiles
    Public Event PublishItem As IViewTileEditable.PublishItemEventHandler Implements IViewTileEditable.PublishItem

    Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification
    Public ReadOnly Property EventSubscriber As New EventSubscriber Implements IViewTileNotification.EventSubscriber

    ''' <summary>The library picks an item for a dialog: a double click hands it back instead of playing it.</summary>
    Public Property DialogMode As Boolean
    ''' <summary>The engine is remote, so items are not read whole for the information window.</summary>
    Public Property RemoteMode As Boolean
    ''' <summary>The selected item is checked for problems as it is selected.</summary>
    Public Property ShowWarnings As Boolean

#End Region

#Region "IViewTile, IViewTilePreferences"

    ''' <summary>
    ''' The watcher is built with the tile itself, once, when the tile is created.
    ''' </summary>
    Public ReadOnly Property MetricsWatcher As Metrics.ViewWatcher = New Metrics.ViewWatcher(Me) Implements IViewTile.MetricsWatcher

    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return "Media Library"
        End Get
    End Property

    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return True
        End Get
    End Property

    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Get
            ' Any state other than Visible, so Hidden as well as Collapsed, counts as minimised.
            Return RibbonControl.Visibility <> Visibility.Visible
        End Get
        Set(value As Boolean)
            RibbonControl.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
            NotifyPropertyChanged(NameOf(IsRibbonMinimised))
        End Set
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _ViewModel.CurrentUser
        End Get
        Set(value As MyriadUser)
            If _ViewModel.CurrentUser Is value Then Return
            _ViewModel.CurrentUser = value
            NotifyPropertyChanged(NameOf(CurrentUser))
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        End Set
    End Property

    ''' <summary>The user's layout of the results is kept in the tile's preferences.</summary>
    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        ' Captures the search mode and the column layout into the preferences object before the
        ' user leaves.
        StorePreferences()
    End Sub

    Public Sub StartTile() Implements IViewTile.StartTile
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
    End Sub

    ''' <summary>A search still reading the database is stopped.</summary>
    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        ' The view model is shut down only when the tile is unloading; a stop without unloading
        ' leaves a running search alone.
        If unloading Then _ViewModel.Shutdown()
    End Sub

    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        ' A missing element resets the lock to -1 and the engine id to 0; missing settings use the
        ' defaults passed here. Because it goes through the LockToStationId setter, a lock also
        ' moves the station.
        LockToStationId = If(x Is Nothing, -1, XmlFn.ReadSettingFromXml(x, "lockToStationId", -1))
        SmartInfoEngineId = If(x Is Nothing, 0, XmlFn.ReadSettingFromXml(x, "smartInfoEngineId", 0))
        Return True
    End Function

    Public Function GetXml() As XElement Implements IViewTile.GetXml
        ' The element names match the ones SetXml reads, so GetXml output fed back to SetXml gives
        ' the same lock and engine id.
        Dim x As New XElement(XName.Get("mediaLibraryViewSettings", ""))
        x.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))
        x.Add(XmlFn.ToXElement(SmartInfoEngineId, "smartInfoEngineId"))
        Return x
    End Function

    ''' <summary>
    ''' The tile's preferences: applying them sets the search's advanced mode and date restrictions
    ''' and the results' column layout.
    ''' </summary>
    Public Property TilePreferences As PreferencesBase
        Get
            Return _TilePreferences
        End Get
        Set(value As PreferencesBase)
            ' The value must be a MediaLibraryTilePreferences or Nothing; Nothing becomes new
            ' default preferences, and any other type makes DirectCast throw.
            _TilePreferences = If(DirectCast(value, MediaLibraryTilePreferences), New MediaLibraryTilePreferences)
            _ViewModel.SearchMediaParams.AdvancedMode = _TilePreferences.AdvancedMode
            _ViewModel.SearchMediaParams.BypassDateHourRestrictions = _TilePreferences.BypassDateHourRestrictions
            ' An empty layout means automatic column widths, and the grid's columns are left as
            ' they are.
            _AutomaticColumnWidth = String.IsNullOrEmpty(_TilePreferences.SearchResultsLayout)
            If Not _AutomaticColumnWidth Then
                Try
                    ' The layout is a JSON list of column entries. Entries naming a column the
                    ' grid lacks are skipped. If reading the list throws, the exception is
                    ' swallowed and the columns already set keep their new values.
                    For Each layout In JsonConvert.DeserializeObject(Of List(Of GridLayoutPreference))(_TilePreferences.SearchResultsLayout)
                        Dim column = SearchResultsGrid.Columns.FirstOrDefault(Function(c) c.FieldName = layout.FieldName)
                        If column Is Nothing Then Continue For
                        column.Width = layout.Width
                        column.VisiblePosition = layout.VisiblePosition
                        column.Visible = layout.Visible
                    Next
                Catch ex As Exception
                End Try
            End If
            ' Raised only after the search mode and the columns have been applied.
            NotifyPropertyChanged(NameOf(TilePreferences))
        End Set
    End Property

    Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
        ' Goes through the setter, so the search mode and automatic widths come from fresh
        ' preferences.
        TilePreferences = New MediaLibraryTilePreferences
    End Sub

    ''' <summary>Writes the search mode and the results' column layout back into the tile's preferences.</summary>
    Public Sub StorePreferences()
        With _TilePreferences
            .AdvancedMode = _ViewModel.SearchMediaParams.AdvancedMode
            .BypassDateHourRestrictions = _ViewModel.SearchMediaParams.BypassDateHourRestrictions
            ' Writes every grid column, in the grid's order, to JSON in the same form the
            ' TilePreferences setter reads back.
            .SearchResultsLayout = JsonConvert.SerializeObject(SearchResultsGrid.Columns.Select(Function(c) New GridLayoutPreference(c)).ToList)
        End With
    End Sub

#End Region

End Class
