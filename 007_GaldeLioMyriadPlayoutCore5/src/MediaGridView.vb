' Keeps a WPF media grid control's shown rows in step with outside changes, and takes its engine,
' database, user, station and hardware context through the tile interfaces it implements. Media
' action events delete, expire or reload the matching rows in _AllViewModelItems. The station
' properties apply a station lock before loading station settings. Setting the current user loads
' that user's personal jump set from disk. Property setters raise change notifications and
' re-check the pad and favourites commands, and jump-to-media requests are passed to the
' dispatcher.
#Region "Using directives"
Imports DevComponents.Wpf.Ribbon
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports System.IO
Imports System.Xml
Imports System.ComponentModel
Imports System.Timers
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared

#End Region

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

    Private _MyriadDatabase As MyriadDatabase
    Private _MediaEngine As MediaEngine
    Private WithEvents _PadMediaList As MediaList
    Private _CurrentUser As MyriadUser
    ''' <summary>
    ''' A negative value means the station is not locked; zero or more pins StationId to this value.
    ''' </summary>
    Private _LockToStationId As Integer
    Private _StationId As Integer
    Private _StationSettings As StationSettings
    ''' <summary>
    ''' Only stored and announced through change notification in this part of the class.
    ''' </summary>
    Private _AttributesStationId As Integer


    ''' <summary>
    ''' Each branch matches rows by media id, builds the match list with ToList and only then acts
    ''' on it. Removing rows while the query is still being enumerated would change the collection
    ''' under the enumeration.
    ''' </summary>
    Private Sub _MyriadMedia_ActionEvent(sender As MyriadMedia, e As MyriadMedia.MyriadMediaActionEventArgs)
        If e IsNot Nothing Then
            Select Case e.Action
                Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.ItemDeleted
                    ' Deletion carries the deleted MediaItem in ParamObject; any other payload is
                    ' ignored.
                    If TypeOf e.ParamObject Is MediaItem Then
                        If _AllViewModelItems IsNot Nothing Then
                            Dim records = (From m In _AllViewModelItems Where m.MediaId = DirectCast(e.ParamObject, MediaItem).MediaId Select m).ToList
                            ' Every row with the deleted id is removed, so duplicate rows for one
                            ' media item all go.
                            If records.Count > 0 Then records.ForEach(Sub(m) _AllViewModelItems.Remove(m))
                        End If
                    End If
                Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.ItemCopied
                    If _AllViewModelItems IsNot Nothing AndAlso e.ParamValue = 0 Then
                        Dim records = (From m In _AllViewModelItems Where m.MediaId = e.ParamValue Select m).ToList
                        If records.Count > 0 Then records.ForEach(Sub(m)
                                                                  End Sub)
                    End If
                Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.ItemMoved
                    If _AllViewModelItems IsNot Nothing Then
                        ' For a move the id arrives in ParamValue and the rows' MediaItem objects
                        ' are selected, not the rows themselves.
                        Dim records = (From m In _AllViewModelItems Where m.MediaId = e.ParamValue Select m.MediaItem).ToList
                        If records.Count > 0 Then
                            ' Each matching item is expired rather than removed, so the row stays
                            ' in the grid.
                            records.ForEach(Sub(m) m.ExpireItem)
                        End If
                    End If
                Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.WriteMediaItem
                    ' A zero media id identifies no item, so the reload is skipped.
                    If e.MediaId <> 0 Then
                        If _AllViewModelItems IsNot Nothing Then
                            Dim records = (From x In _AllViewModelItems Where x.MediaId = e.MediaId Select x).ToList
                            If records.Count > 0 Then
                                records.ForEach(Sub(m)
                                                    ' Each row is given a fresh MediaItem built from its
                                                    ' own id. The cached type info and attribute values
                                                    ' below are then cleared so nothing derived from the
                                                    ' old item remains.
                                                    m.MediaItem = New MediaItem(m.MediaId)
                                                    m.HasOrphanedMedia = False
                                                    m.ItemTypeInfo = Nothing
                                                    m.CategoryAttribute = Nothing
                                                    m.SecondCategoryAttribute = Nothing
                                                    m.TypeAttribute = Nothing
                                                    m.GenderAttribute = Nothing
                                                    m.EraAttribute = Nothing
                                                    m.TagAttributes = Nothing
                                                End Sub)
                            End If
                        End If
                    End If
            End Select
        End If
    End Sub

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return _MediaEngine
        End Get
        Set(value As MediaEngine)
            ' Only a different engine raises notifications. PlaybackControlsEnabled is announced
            ' too, so bindings re-read it when the engine changes.
            If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
                _MediaEngine = value
                NotifyPropertyChanged("MediaEngine")
                NotifyPropertyChanged(NameOf(PlaybackControlsEnabled))
            End If
        End Set
    End Property

    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList
        Get
            Return _PadMediaList
        End Get
        Set(value As MediaList)
            If _PadMediaList Is Nothing OrElse Not _PadMediaList.Equals(value) Then
                ' _PadMediaList is declared WithEvents, so this assignment also moves the
                ' ListChangedEvent handler from the old list to the new one.
                _PadMediaList = value
                NotifyPropertyChanged("PadMediaList")
                ' Both pad commands depend on the pad list, so their CanExecute is re-evaluated on
                ' every swap.
                AddMediaToPadCommand.RaiseCanExecuteChanged()
                ImportPadMixdownCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private Sub _PadMediaList_ListChangedEvent(sender As MediaList, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _PadMediaList.ListChangedEvent
        ' Changes inside the pad list can also change whether the pad commands may run.
        AddMediaToPadCommand.RaiseCanExecuteChanged()
        ImportPadMixdownCommand.RaiseCanExecuteChanged()
    End Sub

    Public Property CurrentUser As MyriadUser Implements IViewTileEditable.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                ' The previous user's jump set stops watching its file and is emptied before a new
                ' one is built.
                If PersonalJumpSet IsNot Nothing Then
                    PersonalJumpSet.IsWatchingFile = False
                    PersonalJumpSet.Items.Clear()
                End If
                If _CurrentUser IsNot Nothing Then
                    Dim PersonalJumpSet As New Media.Jump.MediaItemJumpSet(MediaItemJumpSetTypeEnum.Personal)
                    ' The file is always JumpSets.xml in a MediaWall folder under the user's
                    ' media-items base directory.
                    Dim sFile As String = _CurrentUser.Preferences.MediaItems.BaseDirectory & "\MediaWall\" & "JumpSets.xml"
                    ' Loading is attempted only when the folder exists or could be created.
                    If SharedMethods.CreateDirectory(IO.Path.GetDirectoryName(sFile), False) Then
                        PersonalJumpSet.LoadFromFile(sFile)
                    End If
                    ' An empty set, from a missing or unreadable file, is seeded with a single
                    ' Home item and written back, so the user always has at least one jump item.
                    If PersonalJumpSet.Items.Count = 0 Then
                        PersonalJumpSet.Items.Add(New Media.Jump.MediaJumpItemViewModel(1, "Home", "Home32Image"))
                        PersonalJumpSet.SaveToFile(PersonalJumpSet.Filename)
                    End If
                    ' File watching starts only once loading and seeding are complete.
                    PersonalJumpSet.IsWatchingFile = True
                    Me.PersonalJumpSet = PersonalJumpSet
                Else
                    If PersonalJumpSet IsNot Nothing Then
                        PersonalJumpSet = Nothing
                    End If
                End If
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    Public Sub ProcessUserLoggingOut() Implements IViewTileEditable.ProcessUserLoggingOut
        If _TilePreferences IsNot Nothing Then
            ' Each grid column becomes a GridLayoutPreference, and the list is stored as JSON
            ' text. Without tile preferences nothing is saved.
            _TilePreferences.SearchResultsLayout =
                Newtonsoft.Json.JsonConvert.SerializeObject(
                    SearchResultsGrid.Columns.Select(Function(c) _
                                                         New GridLayoutPreference(c)).ToList)
        End If
    End Sub

    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(Value As Integer)
            If Not _LockToStationId.Equals(Value) Then
                _LockToStationId = Value
                ' Setting a lock of zero or more also drives StationId, which loads that station's
                ' settings.
                If _LockToStationId >= 0 Then
                    StationId = _LockToStationId
                End If
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property

    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            ' A lock overrides the stored id. For example, with _LockToStationId = 3 and
            ' _StationId = 5 the getter returns 3.
            Return If(_LockToStationId < 0, _StationId, _LockToStationId)
        End Get
        Set(Value As Integer)
            If MyriadDatabase IsNot Nothing Then
                ' When a database is present and a lock is set, any requested value is replaced by
                ' the locked id. Setting 7 while locked to 3 therefore stores 3.
                If _LockToStationId >= 0 Then
                    Value = _LockToStationId
                End If
            End If
            If Not _StationId.Equals(Value) Then
                _StationId = Value
                ' With no database the null-conditional yields Nothing, so StationSettings is
                ' cleared.
                StationSettings = _MyriadDatabase?.GetStationSettings(_StationId, True)
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    Public Property StationSettings As StationSettings
        Get
            Return _StationSettings
        End Get
        Set(Value As StationSettings)
            ' A null value leaves the stored settings unchanged when they are already null, and
            ' any different instance is announced.
            If _StationSettings Is Nothing OrElse Not _StationSettings.Equals(Value) Then
                _StationSettings = Value
                NotifyPropertyChanged("StationSettings")
            End If
        End Set
    End Property

    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
        Set(Value As Integer)
            If Not _AttributesStationId.Equals(Value) Then
                _AttributesStationId = Value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property

    Public Property SmartInfoEngineId As Integer Implements IViewTileSmartInfoSource.SmartInfoEngineId

    Public Event DisplaySmartInfo As IViewTileSmartInfoSource.DisplaySmartInfoEventHandler Implements IViewTileSmartInfoSource.DisplaySmartInfo
    Public Event DisplayItemInfo As IViewTileSmartInfoSource.DisplayItemInfoEventHandler Implements IViewTileSmartInfoSource.DisplayItemInfo

    Public Property FavouritesModel As FavouritesModel
        Get
            Return _FavouritesModel
        End Get
        Set(Value As FavouritesModel)
            If _FavouritesModel Is Nothing OrElse Not _FavouritesModel.Equals(Value) Then
                _FavouritesModel = Value
                NotifyPropertyChanged("FavouritesModel")
                ' Adding to favourites depends on the current favourites model.
                AddMediaToFavouritesCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private WithEvents _FavouritesModel As FavouritesModel

    ''' <summary>
    ''' The current favourite set changing can change whether items may be added to it.
    ''' </summary>
    Private Sub _FavouritesModel_CurrentSetFavouriteChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetKeyChangedEventArgs) Handles _FavouritesModel.CurrentSetFavouriteChanged
        AddMediaToFavouritesCommand.RaiseCanExecuteChanged()
    End Sub

    Public Property HardwareManager As Hardware.HardwareManager Implements IViewTileHardware.HardwareManager

    Public Property Qae As QnxtAudioEngine Implements IViewTileQae.Qae
        Get
            Return _Qae
        End Get
        Set(value As QnxtAudioEngine)
            ' Only a different engine instance raises a change notification.
            If _Qae Is Nothing OrElse Not _Qae.Equals(value) Then
                _Qae = value
                NotifyPropertyChanged("Qae")
            End If
        End Set
    End Property

    Private _Qae As QnxtAudioEngine

    Public Property StationRecentInfo As Stations.StationRecentInformation Implements IViewTilePlayout.StationRecentInfo

    Public Property AppCallback As IAppCallback Implements IViewTilePlayout.AppCallback

    ''' <summary>
    ''' Created once with this control as its view, when the control is constructed.
    ''' </summary>
    Public ReadOnly Property MetricsWatcher As Metrics.ViewWatcher = New Metrics.ViewWatcher(Me) Implements IViewTileHardware.MetricsWatcher

    Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification

    ''' <summary>
    ''' Declared WithEvents so OnNextEvent is handled without manual subscription.
    ''' </summary>
    Private WithEvents _EventSubscriber As New EventSubscriber

    Public ReadOnly Property EventSubscriber As EventSubscriber Implements IViewTileNotification.EventSubscriber
        Get
            Return _EventSubscriber
        End Get
    End Property

    ''' <summary>
    ''' The log view and the players ask for the media item they show to be found here; requests
    ''' for other stations are left to their own grids.
    ''' </summary>
    Private Sub _EventSubscriber_OnNextEvent(sender As EventSubscriber, e As EventSubscriber.OnNextEventEventArgs) Handles _EventSubscriber.OnNextEvent
        ' TryCast gives Nothing for other message types or a missing notification, and those are
        ' ignored.
        Dim request = TryCast(e.Notification?.Message, JumpToMediaIdRequestNotificationMessage)
        ' The jump runs on the control's dispatcher because it touches the grid. InvokeAsync
        ' queues it without blocking the subscriber's thread.
        If request IsNot Nothing AndAlso request.StationId = StationId Then Dispatcher.InvokeAsync(Sub() JumpToMediaId(request.MediaId))
    End Sub

End Class
