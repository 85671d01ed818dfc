' Runs a grid of quick-play buttons, rows by columns, each holding a media id that plays when
' clicked. SetXml reads the layout and fills the default ids, and the TilePreferences setter may
' replace them with the user's own list when alterations are allowed; the result lives in
' _CurrentAssignmentIds. UpdateAssignmentsAsync resizes the Assignments collection, loads every
' assigned item from the database in one call and then registers a SQL notification on those rows,
' whose trigger reloads the grid after a short debounce. A drag-drop writes a new id into the
' current and preference lists, and a click rereads the item and either hands it to the host
' callback or cues and plays it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GongSolutions.Wpf.DragDrop

Public Class QuickPlayView
    Implements IViewTile, IViewTilePreferences, IViewTileStation, IViewTileDatabase, IViewTileEngine, INotifyPropertyChanged, IDropTarget

#Region "Properties"
    Public event PropertyChanged as PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setters below compare against the stored field before calling this, so an unchanged value
    ''' normally raises nothing.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    
    Public ReadOnly Property TileTitle as String = "Quick Play" Implements IViewTile.TileTitle
    Public ReadOnly Property HasRibbon as Boolean = False Implements IViewTile.HasRibbon
    Public Property IsRibbonMinimised As Boolean = False Implements IViewTile.IsRibbonMinimised
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set
            ' While the stored user is Nothing, any assignment raises the event, even assigning
            ' Nothing again.
            If (_CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(Value)) Then
                _CurrentUser = Value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Replaces the preference list with the current ids, so the preferences object ends up holding
    ''' whatever the buttons were last set to, including drops made in this session.
    ''' </summary>
    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        If _TilePreferences IsNot Nothing Then
            _TilePreferences.Assignments.Clear()
            _TilePreferences.Assignments.AddRange(_CurrentAssignmentIds)
        End If
    End Sub
    ''' <summary>
    ''' Receives the PlayItem and CueItem events tracked by the play and cue methods.
    ''' </summary>
    Public ReadOnly Property MetricsWatcher As New ViewWatcher(Me) Implements IViewTile.MetricsWatcher
    Public Sub StartTile() Implements IViewTile.StartTile
        ' Fire-and-forget: UpdateAssignmentsAsync is an Async Sub, so StartTile returns before the
        ' database read completes.
        UpdateAssignmentsAsync()
    End Sub
    Public Sub RestartTile() Implements IViewTile.RestartTile
        StartTile()
    End Sub
    Public Sub StopTile(ByVal unloading As Boolean) Implements IViewTile.StopTile
    End Sub
    ''' <summary>
    ''' Always returns True. With no XML the grid becomes 5×1 with ids 1 to 5 and the current ids
    ''' are left alone; ShowImages and ShowItemTypeColors are not touched in that case.
    ''' </summary>
    Public Function SetXml(ByVal x As XElement, ByVal layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        'Get preferences from XElement
        If x Is Nothing Then
            NumberColumns = 5
            NumberRows = 1
            UserCanAlterAssignments = True
            _DefaultAssignmentIds.Clear()
            _DefaultAssignmentIds.AddRange({1, 2, 3, 4, 5})
        Else
            NumberColumns = XmlFn.ReadXmlValue(x, "numberColumns", 5)
            NumberRows = XmlFn.ReadXmlValue(x, "numberRows", 1)
            UserCanAlterAssignments = XmlFn.ReadXmlValue(x, "userCanAlterAssignments", True)
            ShowImages = XmlFn.ReadXmlValue(x, "showImages", True)
            ShowItemTypeColors = XmlFn.ReadXmlValue(x, "showItemTypeColors", True)

            ' Sizes the default list to rows × columns, all zero (empty). For example, numberRows
            ' 2 and numberColumns 3 give six zero slots, and <assignment index="4">17</assignment>
            ' then sets slot 3 to 17.
            _DefaultAssignmentIds.Clear()
            Dim numAssign = GetNumberAssignments()
            For i = 1 To numAssign
                _DefaultAssignmentIds.Add(0)
            Next

            ' Descendants searches at any depth. An empty LINQ to XML query yields an empty
            ' sequence rather than Nothing, so the copy into the current ids below runs whenever
            ' XML is given, even with no assignment entries.
            Dim aSettings = x.Descendants(XName.Get("defaultAssignments", "")).Elements(XName.Get("assignment", ""))
            If (aSettings IsNot Nothing) Then
                For Each pIds In aSettings
                    Try
                        ' A non-numeric index throws and the empty Catch skips just that entry.
                        ' Indices are 1-based to match FavouriteIndex.
                        Dim index = CInt(pIds.@index)
                        If (IsInRange(index, 1, _DefaultAssignmentIds.Count)) Then
                            ' Val reads only a leading number and returns 0 for text, so an
                            ' unreadable id fails the mId > 0 check and leaves the slot empty.
                            Dim mId = CInt(Val(pIds.Value))
                            If (mId > 0) Then
                                _DefaultAssignmentIds(index - 1) = mId
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next

                ' The current ids restart from the layout defaults. The TilePreferences setter may
                ' later replace them with the user's list.
                _CurrentAssignmentIds.Clear()
                _CurrentAssignmentIds.AddRange(_DefaultAssignmentIds)
            End If
        End If
        
        Return True
        
    End Function

    ''' <summary>
    ''' Mirrors SetXml: writes the same five settings plus one assignment per default slot, with a
    ''' 1-based index. Only the default ids are written; dropped ids live in the preferences and the
    ''' current list.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim dIds = New XElement("defaultAssignments")
        For i = 1 To _DefaultAssignmentIds.Count()
            dIds.Add(
                New XElement(XName.Get("assignment", ""),
                New XAttribute(XName.Get("index", ""), ToInvariantString(i)),
                ToInvariantString(_DefaultAssignmentIds(i - 1))
                )
            )
        Next

        Dim result = New XElement(
            XName.Get("quickPlayViewSettings", ""),
            XmlFn.ToXElement(_NumberColumns, "numberColumns"),
            XmlFn.ToXElement(_NumberRows, "numberRows"),
            XmlFn.ToXElement(_UserCanAlterAssignments, "userCanAlterAssignments"),
            XmlFn.ToXElement(_ShowImages, "showImages"),
            XmlFn.ToXElement(_ShowItemTypeColors, "showItemTypeColors"),
            dIds)

        Return result
    End Function
    Public Property TilePreferences As PreferencesBase
        Get
            Return _TilePreferences
        End Get
        Set
            ' CType throws if a PreferencesBase of another type is assigned.
            If (_TilePreferences Is Nothing OrElse Not _TilePreferences.Equals(Value)) Then
                _TilePreferences = CType(Value, QuickPlayTilePreferences)
                If (_TilePreferences IsNot Nothing) Then
                    With _TilePreferences
                        ' An empty preference list is seeded from the defaults. If preferences
                        ' arrive before SetXml, that seed is the initial 1 to 5.
                        If (.Assignments.Count = 0) Then
                            .Assignments.AddRange(_DefaultAssignmentIds)
                        End If
                        If UserCanAlterAssignments = True Then
                            ' always use default if user cannot alter assignments
                            _CurrentAssignmentIds.Clear()
                            _CurrentAssignmentIds.AddRange(.Assignments)
                        End If
                    End With
                End If
                NotifyPropertyChanged("TilePreferences")
                ' Also raised for the typed alias so bindings on QuickPlayTilePreferences refresh.
                NotifyPropertyChanged("QuickPlayTilePreferences")
                ' Any accepted preferences object reloads the grid, because the current ids may
                ' just have changed.
                UpdateAssignmentsAsync()
            End If
        End Set
    End Property
    
    Public ReadOnly Property QuickPlayTilePreferences as QuickPlayTilePreferences
        Get
            return _TilePreferences
        End Get
    End Property
    
    Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
        ' Goes through the setter. If the fresh object's Assignments is empty, it is seeded from
        ' the defaults and, when alterations are allowed, the buttons revert to them.
        TilePreferences = New QuickPlayTilePreferences
    End Sub
    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(ByVal value As MyriadDatabase)
            ' Each new database gets its own SqlNotification. Because the field is WithEvents, the
            ' NotificationTriggered handler moves to the new instance. Changing the database does
            ' not reload the grid by itself.
            If (_MyriadDatabase Is Nothing OrElse (Not _MyriadDatabase.Equals(value))) Then
                _MyriadDatabase = value
                If _MyriadDatabase IsNot Nothing Then
                    _DatabaseNotification = New SqlNotification(
                        "QuickPlay", 
                        _MyriadDatabase.GetDatabaseConnectionString(),
                        300,
                        False)
                Else
                    _DatabaseNotification = Nothing
                End If
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
    ''' <summary>
    ''' -1 (the field default) means unlocked. Any value of 0 or more is pushed into StationId and
    ''' then overrides it.
    ''' </summary>
    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(ByVal value As Integer)
            If ((Not _LockToStationId.Equals(value))) Then
                _LockToStationId = value
                If (_LockToStationId >= 0) Then
                    StationId = _LockToStationId
                End If
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property
    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            ' Example: lock 3 with stored 7 returns 3, and lock -1 returns 7. The setter can store
            ' a value that the getter hides while the lock is set.
            Return If(_LockToStationId < 0, _StationId, _LockToStationId)
        End Get
        Set(ByVal value As Integer)
            ' The lock is forced into the stored value only once a database is assigned. Before
            ' that, the stored value may differ, but the getter still reports the lock.
            If (Not MyriadDatabase Is Nothing AndAlso _LockToStationId >= 0) Then
                value = _LockToStationId
            End If

            If ((Not _StationId.Equals(value))) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Used as the station argument when reading media items, while StationId is used when filling
    ''' the view models.
    ''' </summary>
    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
        Set(ByVal value As Integer)
            If ((Not _AttributesStationId.Equals(value))) Then
                _AttributesStationId = value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    ''' <summary>
    ''' Gates DragOver and Drop, and decides whether preference assignments override the layout
    ''' defaults.
    ''' </summary>
    Public Property UserCanAlterAssignments As Boolean
        Get
            Return _UserCanAlterAssignments
        End Get
        Set
            If ((Not _UserCanAlterAssignments.Equals(value))) Then
                _UserCanAlterAssignments = value
                NotifyPropertyChanged("UserCanAlterAssignments")
            End If
        End Set
    End Property

    Public Property NumberRows As Integer
        Get
            Return _NumberRows
        End Get
        Set
            ' Negative values clamp to 0, which gives an empty grid. A change does not resize the
            ' buttons until UpdateAssignmentsAsync runs.
            value = Max(value, 0)
            If ((Not _NumberRows.Equals(value))) Then
                _NumberRows = value
                NotifyPropertyChanged("NumberRows")
            End If
        End Set
    End Property

    Public Property NumberColumns As Integer
        Get
            Return _NumberColumns
        End Get
        Set
            ' Same clamp as NumberRows. The button count is the product of the two values.
            value = Max(value, 0)
            If ((Not _NumberColumns.Equals(value))) Then
                _NumberColumns = value
                NotifyPropertyChanged("NumberColumns")
            End If
        End Set
    End Property

    Private Function GetNumberAssignments() As Integer
        ' Example: 2 rows × 4 columns gives 8 buttons. Either value at 0 gives none.
        Return _NumberRows * _NumberColumns
    End Function

    Public Property ShowItemTypeColors As Boolean
        Get
            Return _ShowItemTypeColors
        End Get
        Set
            If ((Not _ShowItemTypeColors.Equals(value))) Then
                _ShowItemTypeColors = value
                NotifyPropertyChanged("ShowItemTypeColors")
            End If
        End Set
    End Property

    Public Property ShowImages As Boolean
        Get
            Return _ShowImages
        End Get
        Set
            If (_ShowImages <> value) Then
                _ShowImages = value
                NotifyPropertyChanged("ShowImages")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Layout defaults, written back out by GetXml. The initial 1 to 5 matches the initial 5×1
    ''' grid.
    ''' </summary>
    Private ReadOnly _DefaultAssignmentIds As New List(Of Integer)({1, 2, 3, 4, 5})
    ''' <summary>
    ''' Ids actually shown, position i-1 for button i. They may diverge from the defaults through
    ''' preferences or drops.
    ''' </summary>
    Private ReadOnly _CurrentAssignmentIds As New List(Of Integer)({1, 2, 3, 4, 5})
    ''' <summary>
    ''' Bound button view models. Each one's FavouriteIndex is its 1-based position.
    ''' </summary>
    Public ReadOnly Property Assignments As New ObservableCollection(Of FavouriteItemViewModel)

    ''' <summary>
    ''' Grows or trims in place, so existing buttons keep their media. Going from 5 to 8 adds
    ''' buttons 6, 7 and 8. Going from 8 to 3 removes the last five.
    ''' </summary>
    Private Sub CreateAssignments()
        Dim cmdLists = Assignments
        If cmdLists Is Nothing Then
            cmdLists = New ObservableCollection(Of FavouriteItemViewModel)
        End If
        For index = cmdLists.Count + 1 To GetNumberAssignments()
            cmdLists.Add(New FavouriteItemViewModel(index, DbCoreShared.FavouritesTypeEnum.DirectToIndex) With {.AttachToMediaItemEvents = False})
        Next
        While (cmdLists.Count > GetNumberAssignments())
            cmdLists.RemoveAt(cmdLists.Count - 1)
        End While
    End Sub

    ''' <summary>
    ''' Shows the copy cursor only when alterations are allowed, the target is a button and the
    ''' payload resolves to a media item. Otherwise the drop is refused or left to other handlers.
    ''' </summary>
    Public Sub DragOver(ByVal dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If UserCanAlterAssignments = False Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If

        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Return
        End If

        Dim favItem = TryCast(dropInfo.TargetItem, FavouriteItemViewModel)
        If (favItem Is Nothing) Then
            dropInfo.NotHandled = True
            Return
        End If

        Dim mItem As MediaItem = DbCoreShared.GetMediaItemFromObject(dropInfo.Data)
        If mItem Is Nothing Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If
        
        dropInfo.Effects = DragDropEffects.Copy
    End Sub

    ''' <summary>
    ''' Repeats the DragOver checks, because Drop can be called regardless of the effect shown.
    ''' </summary>
    Public Sub Drop(ByVal dropInfo As IDropInfo) Implements IDropTarget.Drop
        If UserCanAlterAssignments = False Then
            dropInfo.Effects = DragDropEffects.None
            Return
        End If

        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Return
        End If

        Dim favItem = TryCast(dropInfo.TargetItem, FavouriteItemViewModel)
        If (favItem Is Nothing) Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        
        Dim mItem As MediaItem = DbCoreShared.GetMediaItemFromObject(dropInfo.Data)
        If (mItem Is Nothing) Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If
        Dim mId As Integer = mItem.MediaId

        ' A negative total length turns the drop into clearing the slot: id 0 and no media item.
        If (mItem.TotalLength < TimeSpan.Zero) Then
            mItem = Nothing
            mId = 0
        End If
        
        dropInfo.Effects = DragDropEffects.Copy
        favItem.MediaItem = If(mItem Is Nothing, Nothing, mItem.DeepCopy())
        ' Example: dropping id 42 on button 3 sets _CurrentAssignmentIds(2) = 42. The range checks
        ' skip the write when the grid is larger than the list.
        If IsInRange(favItem.FavouriteIndex, 1, _CurrentAssignmentIds.Count) Then
            _CurrentAssignmentIds(favItem.FavouriteIndex - 1) = mId
        End If
        
        ' Keeps the preferences in step, so a later logout or preference reload keeps the drop.
        If (_TilePreferences IsNot Nothing AndAlso IsInRange(favItem.FavouriteIndex, 1, _TilePreferences.Assignments.Count)) Then
            _TilePreferences.Assignments(favItem.FavouriteIndex - 1) = mId
        End If

        DbCoreShared.SetMediaItemViewModelFromDatabase(favItem, _MyriadDatabase, StationId)
        ' Rebuilds the notification query so the new id is watched.
        SetupDatabaseNotification()
    End Sub
#End Region

#Region "Constructor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        Dim checker As New PlayoutCoreLicenseChecker()
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' WPF elements format bindings with en-US unless Language is set, so this applies the
        ' thread's culture to dates and numbers in the tile.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    Private Sub View_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseDown
        Try
            ' Takes keyboard focus on any click. Failures are ignored.
            Focus()
        Catch ex As Exception
        End Try
    End Sub

#End Region

    Private Sub ItemClick(sender As Object, e As RoutedEventArgs)
        ' A click is handled as a mouse-up. The sender must be a FavouriteItemView, or nothing
        ' happens.
        ItemMouseUp(sender, Nothing)
    End Sub

    Private Sub ItemMouseDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub SetupDatabaseNotification()
        If _DatabaseNotification IsNot Nothing Then
            With _DatabaseNotification
                Dim tmp = _CurrentAssignmentIds.Distinct().Where(Function(id) id > 0).ToList()
                If tmp.Count > 0 Then
                    Dim nParams As New List(Of SqlNotification.NotificationParameter)()
                    Dim nQuery = "SELECT [Media].[LastModifiedDateUtc] FROM dbo.Media WHERE ("
                    Dim count = tmp.Count
                    For i = 1 To count
                        If (i > 1) Then
                            nQuery += " OR "
                        End If
                        Dim nMediaItemParamString = String.Format("@MediaItem{0}", ToInvariantString(i))
                        nQuery += String.Format(" MediaId={0}", nMediaItemParamString)
                        nParams.Add(New SqlNotification.NotificationParameter(nMediaItemParamString, tmp(i - 1)))
                    Next

                    nQuery += ")"

                    .SetupNotification(
                        New SqlNotification.NotificationParams(
                            nQuery,
                            nParams),
                            False
                            )
                    .StartNotificationDelayed(1250)
                End If
            End With
        End If
    End Sub

    Private WithEvents _DatabaseNotification As SqlNotification

    ''' <summary>
    ''' Debounce: each trigger cancels the pending wait, so a burst causes a single reload 1250 ms
    ''' after its last trigger. Triggers at 0 and 500 ms give one reload near 1750 ms. The cancelled
    ''' Task.Delay throws and is swallowed.
    ''' </summary>
    Private Async Sub _DatabaseNotification_NotificationTriggered(sender As SqlNotification, e As SqlNotificationEventArgs) Handles _DatabaseNotification.NotificationTriggered
        If Not _NotificationCts Is Nothing Then
            _NotificationCts.Cancel()
        End If
        _NotificationCts = New CancellationTokenSource()
        Try
            Await Task.Delay(1250, _NotificationCts.Token())
            ' The reload re-registers the notification through SetupDatabaseNotification.
            UpdateAssignmentsAsync()
        Catch ex As Exception
        End Try
    End Sub

    Private _NotificationCts As CancellationTokenSource

#Region "Play/Cue Commands"
    Private Async Sub ItemMouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim fItem = TryCast(sender, FavouriteItemView)
        If fItem Is Nothing Then
            Exit Sub
        End If

        Await PlayItemAsync(fItem.ViewModel, False)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the button has no item, no database is set, the re-read fails or cueing
    ''' fails. It also returns Nothing for media lists, which are handed to the host instead of a
    ''' player.
    ''' </summary>
    Public Overridable Async Function PlayItemAsync(ByVal item As FavouriteItemViewModel, ByVal silentMode As Boolean) As Task(Of MediaPlayerBase)
        Dim _method = New DebugMethodMessage("PlayItemAsync", DebugMode.Maximum)
        If item?.MediaItem Is Nothing Then
            _method.ExitMethod("no item/mediaItem")
            Return Nothing
        End If

        Dim player As MediaPlayerBase

        ' Metrics are taken from the item as it was before the re-read below.
        Dim metrics = New Dictionary(Of String, String)()
        metrics.Add("contentType", item.MediaItem.ContentType.ToString())
        Dim values = New Dictionary(Of String, Double)() From {
                {"index", item.FavouriteIndex},
                {"length", item.MediaItem.MediaLength.Length.TotalSeconds}}

        Const additionalInfo = MediaItem.AdditionalInfoEnum.Markers Or MediaItem.AdditionalInfoEnum.FileLocations
        ' Rereads the item with markers and file locations, so playback uses current database data
        ' instead of what the grid loaded earlier.
        Dim mItem = _MyriadDatabase?.Media.ReadItem(item.MediaId, _AttributesStationId, additionalInfo, True, silentMode)
        If mItem Is Nothing Then
            Return Nothing
        End If

        item.MediaItem = mItem.DeepCopy()
        DbCoreShared.SetMediaItemViewModelFromDatabase(item, _MyriadDatabase, StationId)

        ' Tested after the view model is refreshed, so it reflects the freshly read item.
        If item.ContentType = MediaItem.ContentTypesEnum.MediaListAll Then
            Dim dataObject As Object = Nothing
            ' Media lists go through the host callback, with no data object and no player to
            ' return. The PlayItem metric is still tracked.
            Await AppCallback.QuickPlayMediaItemAsync(
                dataObject,
                New QuickPlayParams(
                    item.MediaItem,
                    QuickPlayMediaModeEnum.Play,
                    MediaEngCoreShared.PlayMediaSourceEnum.OnScreen,
                    PlayerOrderSettings.ItemTypesEnum.FavouriteItem),
                silentMode)
            player = Nothing
        Else
            player = Await CueItemInternalAsync(item, True, silentMode)
            If player Is Nothing Then
                _method.ExitMethod("not cued")
                Return Nothing
            End If

            ' Cueing happens first so the player exists. Here it is started with Automation as the
            ' action source.
            Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Automation)
        End If

        MetricsWatcher.TrackEvent("PlayItem", metrics, values)


        _method.ExitMethod("Success")
        Return player
    End Function

    ''' <summary>
    ''' In this file it is called only from PlayItemAsync with aboutToPlay True, so a play records
    ''' one PlayItem event and not CueItem as well.
    ''' </summary>
    Private Async Function CueItemInternalAsync(ByVal item As FavouriteItemViewModel, ByVal aboutToPlay As Boolean, ByVal silentMode As Boolean) As Task(Of MediaPlayerBase)
        Dim _method = New DebugMethodMessage("CueItemInternalAsync", DebugMode.Maximum)
        If item Is Nothing OrElse item.MediaItem Is Nothing Then
            _method.ExitMethod("No mediaItem assigned")
            Return Nothing
        End If

        Dim result = Await PlayoutCoreShared.QuickCueMediaItemAsync(
            item.MediaItem, QuickPlayMediaModeEnum.Play,
            MediaEngCoreShared.PlayMediaSourceEnum.OnScreen,
            PlayerOrderSettings.ItemTypesEnum.FavouriteItem,
            _MediaEngine,
            _MyriadDatabase,
            silentMode)
        If Not aboutToPlay Then
            MetricsWatcher.TrackEvent("CueItem")
        End If

        _method.ExitMethod("result: " & CStr(result IsNot Nothing))
        If result IsNot Nothing Then
            ' A failed cue leaves the item's existing player untouched.
            item.MediaPlayer = result
        End If

        Return result
    End Function
#End Region

    ''' <summary>
    ''' Resizes first so every button exists, then loads all distinct positive ids in one batch and
    ''' matches them back by position. Example: current ids {12, 0, 12} with four buttons reads
    ''' {12}; buttons 1 and 3 get item 12, and buttons 2 and 4 get Nothing. Without a database, only
    ''' the resize happens.
    ''' </summary>
    Private Async Sub UpdateAssignmentsAsync()
        If (Assignments.Count <> GetNumberAssignments()) Then
            CreateAssignments()
        End If
        If _MyriadDatabase IsNot Nothing Then
            Dim mIds = _CurrentAssignmentIds.Distinct().Where(Function(id) id > 0).ToList()
            Dim additionalInfo = MediaItem.AdditionalInfoEnum.Markers Or MediaItem.AdditionalInfoEnum.FileLocations
            Dim mItems As ObjectResult(Of MediaItems) =
                    Await _MyriadDatabase.Media.ReadItemsAsync(mIds, _AttributesStationId, True, additionalInfo)
            ' When the read yields no result, the buttons keep their previous items, but the
            ' notification is still set up below.
            If mItems?.Result IsNot Nothing Then
                Dim count = Assignments.Count
                For i = 1 To count
                    With Assignments(i - 1)
                        If (i <= _CurrentAssignmentIds.Count) Then
                            Dim mId = _CurrentAssignmentIds(i - 1)
                            ' Ids missing from the result, including 0, give Nothing, so the
                            ' button shows empty.
                            .MediaItem = mItems.Result.Where(Function(m) m.MediaId.Equals(mId)).FirstOrDefault()
                        Else
                            .MediaItem = Nothing
                        End If
                        DbCoreShared.SetMediaItemViewModelFromDatabase(Assignments(i - 1), _MyriadDatabase, StationId, _AttributesStationId)
                    End With
                Next
            End If
            SetupDatabaseNotification()
        End If
    End Sub 
    
#Region "Private Fields"
    Private _CurrentUser As MyriadUser
    ''' <summary>
    ''' Starts as a fresh object so Drop and logout have a list to write into before any preferences
    ''' are assigned.
    ''' </summary>
    Private _TilePreferences As New QuickPlayTilePreferences
    Private _MyriadDatabase As MyriadDatabase
    ''' <summary>
    ''' -1 means no station lock. See LockToStationId.
    ''' </summary>
    Private _LockToStationId As Integer = -1
    Private _StationId As Integer = -1
    Private _AttributesStationId As Integer
    Private _UserCanAlterAssignments As Boolean = True
    Private _NumberRows As Integer = 1
    Private _NumberColumns As Integer = 5
    Private _ShowItemTypeColors As Boolean = True
    Private _ShowImages As Boolean = True
#End Region

End Class
