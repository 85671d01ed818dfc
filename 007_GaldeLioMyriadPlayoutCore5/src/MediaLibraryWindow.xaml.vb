' Hosts a MediaLibraryControl in a window where the user browses and picks a library item, either
' modelessly through Show or as a modal picker through ShowDialog. The constructor hands the
' database, user, media engine and callbacks to the control; the Show and ShowDialog overloads
' with parameters copy BrowseForLibraryItemParams into the control and its view model's search
' parameters, then start an asynchronous search. A pick, from the command or a double click, goes
' through ReturnSelectedItem, which records DialogResultMediaId and, when modal, ends the dialog.
' Closing a modeless window only hides it, keeping the view model alive, while closing a modal one
' shuts the view model down.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Common5.Metrics
Imports Prism.Commands
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared

Public Class MediaLibraryWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Tied to this window; used here to send TrackEvent telemetry.
    ''' </summary>
    Private _WindowWatcher As New WindowWatcher(Me)

#Region "INotifyPropertyChanged implementation"

    ' Declare the event  
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Create the NotifyPropertyChanged method to raise the event  
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "Is Modal Window"
    ''' <summary>
    ''' Decides both how Closing behaves and whether ReturnSelectedItem sets DialogResult.
    ''' </summary>
    Private _IsModal As Boolean

    Public Property IsModal As Boolean
        Get
            Return _IsModal
        End Get
        Set(value As Boolean)
            If Not _IsModal.Equals(value) Then
                _IsModal = value
                NotifyPropertyChanged("IsModal")
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Private, so code outside the class can only build the window through the constructor that
    ''' supplies its dependencies.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(databaseBasic As MyriadDatabaseBase, currentUser As MyriadUser, mediaEngine As MediaEngine, qae As QaeBase, appCallback As IAppCallback, stationId As Integer, stationRecentInfo As GaldeLio.MyriadDatabaseCore5.Stations.StationRecentInformation)
        InitializeComponent()
        With MediaLibraryControl
            .MyriadDatabaseBasic = databaseBasic
            .StationId = stationId
            ' Without a database the station id doubles as the attributes station id; otherwise
            ' the database maps the station to its attributes station.
            .AttributesStationId = If(databaseBasic Is Nothing, stationId, databaseBasic.GetStationAttributesId(stationId))
            .MediaEngine = mediaEngine
            .CurrentUser = currentUser
            .Qae = qae
            .AppCallback = appCallback
            .StationRecentInfo = stationRecentInfo
        End With
    End Sub

#Region "Accessors"
    ''' <summary>
    ''' A null command parameter is allowed: ReturnSelectedItem then falls back to the current
    ''' selection.
    ''' </summary>
    ReadOnly Property ReturnSelectedItemCommand As DelegateCommand(Of GaldeLio.MyriadDatabaseCore5.MediaItemViewModel) = New DelegateCommand(Of MediaItemViewModel)(AddressOf ReturnSelectedItem)


#End Region

#Region "Main"

    ''' <summary>
    ''' Leaves IsModal untouched, so a modeless window keeps its hide-on-close behaviour.
    ''' </summary>
    Overloads Sub Show()
        MyBase.Show()
    End Sub

    Overloads Sub Show(ByVal [params] As PlayoutCoreShared.BrowseForLibraryItemParams)
        ' The window is shown first and configured after; when the control has no view model the
        ' parameters are ignored and no search starts.
        MyBase.Show()
        If MediaLibraryControl.ViewModel IsNot Nothing Then
            With MediaLibraryControl
                If [params] IsNot Nothing Then
                    .WarningsIgnoreLogReference = [params].IgnoreLogReference
                    .WarningsLogDateTimeLocal = [params].LogItemDateTimeLocal
                End If
                With .ViewModel
                    If [params] IsNot Nothing Then
                        With .SearchMediaParams
                            .BasicSearchText = [params].SearchText
                            ' Exactly one of the four item type flags ends up True; any type other
                            ' than song, link or advert selects Others. Without a value the flags
                            ' keep their previous settings.
                            If [params].MyriadItemType.HasValue Then
                                Select Case [params].MyriadItemType.Value
                                    Case MyriadItemTypes.Song
                                        .SearchItemTypeSongs = True
                                        .SearchItemTypeLinks = False
                                        .SearchItemTypeAdverts = False
                                        .SearchItemTypeOthers = False
                                    Case MyriadItemTypes.Link
                                        .SearchItemTypeLinks = True
                                        .SearchItemTypeSongs = False
                                        .SearchItemTypeAdverts = False
                                        .SearchItemTypeOthers = False
                                    Case MyriadItemTypes.Advert
                                        .SearchItemTypeAdverts = True
                                        .SearchItemTypeLinks = False
                                        .SearchItemTypeSongs = False
                                        .SearchItemTypeOthers = False
                                    Case Else
                                        .SearchItemTypeOthers = True
                                        .SearchItemTypeAdverts = False
                                        .SearchItemTypeLinks = False
                                        .SearchItemTypeSongs = False
                                End Select
                            End If
                        End With
                    End If
                    ' Runs even when no parameters were given, searching with whatever parameters
                    ' the view model already holds.
                    .SearchMediaAsync()
                End With
            End With
        End If
    End Sub

    Overloads Function ShowDialog() As Boolean?
        ' Set before showing so that Closing and ReturnSelectedItem see the window as modal.
        IsModal = True
        Return MyBase.ShowDialog()
    End Function

    Overloads Function ShowDialog(ByVal [params] As PlayoutCoreShared.BrowseForLibraryItemParams) As Boolean?
        IsModal = True
        If MediaLibraryControl.ViewModel IsNot Nothing Then
            With MediaLibraryControl
                If [params] IsNot Nothing Then
                    .WarningsIgnoreLogReference = [params].IgnoreLogReference
                    .WarningsLogDateTimeLocal = [params].LogItemDateTimeLocal
                    ' Caller preferences replace the control's only when supplied.
                    If [params].LibraryTilePreferences IsNot Nothing Then .TilePreferences = [params].LibraryTilePreferences
                End If
                With .ViewModel
                    If [params] IsNot Nothing Then
                        With .SearchMediaParams
                            .BasicSearchText = [params].SearchText
                            ' Searches apply date/hour restrictions against the log item's time,
                            ' converted to UTC.
                            .DateHourRestrictionsDateUtc = [params].LogItemDateTimeLocal.ToUniversalTime
                            ' Most-rested ordering is measured from the log item time for the
                            ' given station; when not requested, existing ordering settings stay
                            ' as they were.
                            If [params].UseOrderByMostRested Then
                                .UseOrderByMostRested = True
                                .OrderByMostRestedFromDateTimeUtc = [params].LogItemDateTimeLocal.ToUniversalTime
                                .OrderByMostRestedStationID = [params].StationId
                            End If
                            If [params].MyriadItemType.HasValue Then
                                Select Case [params].MyriadItemType.Value
                                    Case MyriadItemTypes.Song
                                        .SearchItemTypeSongs = True
                                        .SearchItemTypeLinks = False
                                        .SearchItemTypeAdverts = False
                                        .SearchItemTypeOthers = False
                                    Case MyriadItemTypes.Link
                                        .SearchItemTypeLinks = True
                                        .SearchItemTypeSongs = False
                                        .SearchItemTypeAdverts = False
                                        .SearchItemTypeOthers = False
                                    Case MyriadItemTypes.Advert
                                        .SearchItemTypeAdverts = True
                                        .SearchItemTypeLinks = False
                                        .SearchItemTypeSongs = False
                                        .SearchItemTypeOthers = False
                                    Case Else
                                        .SearchItemTypeOthers = True
                                        .SearchItemTypeAdverts = False
                                        .SearchItemTypeLinks = False
                                        .SearchItemTypeSongs = False
                                End Select
                            End If
                            If [params].RequiredContentType IsNot Nothing Then
                                .UseSearchContentType = True
                                .SearchContentType = [params].RequiredContentType.Value
                            End If
                            ' AddRange appends, so these attributes are added to any already in
                            ' the list rather than replacing them.
                            If [params].RequiredAttributes.Count > 0 Then
                                .RequiredAttributes.AddRange([params].RequiredAttributes.ToList)
                            End If
                        End With
                        If [params].DefaultSelectedAttribute IsNot Nothing Then
                            .DefaultSelectedStationAttribute = [params].DefaultSelectedAttribute
                        End If
                    End If
                    .SearchMediaAsync()
                End With
            End With
        End If
        ' ShowDialog blocks until the window closes; StorePreferences then runs only when the
        ' caller supplied its own preferences object.
        Dim showResult = MyBase.ShowDialog()
        If [params] IsNot Nothing AndAlso [params].LibraryTilePreferences IsNot Nothing Then MediaLibraryControl.StorePreferences()
        Return showResult
    End Function

    Private Sub ReturnSelectedItem(item As GaldeLio.MyriadDatabaseCore5.MediaItemViewModel)

        ' Fallback order: the passed item, then the list's selected item, then only the selected
        ' media id.
        If item Is Nothing Then item = MediaLibraryControl.ViewModel.FilteredDisplayItems.SelectedItem

        If item Is Nothing Then
            ' With no item object only the id is recorded and no telemetry is sent.
            DialogResultMediaId = MediaLibraryControl.ViewModel.FilteredDisplayItems.SelectedMediaId
        Else
            DialogResultMediaId = item.MediaId
            ' Records item and content type, plus the item length in milliseconds.
            _WindowWatcher.TrackEvent("ReturnSelectedItem", New Dictionary(Of String, String) From {
                                      {"itemType", item.ItemType.ToString},
                                      {"contentType", item.ContentType.ToString}},
                                      New Dictionary(Of String, Double) From {{"itemLength",
                                                  item.TotalLength.TotalMilliseconds}})
        End If

        ' only attempt to set the dialogue result if it is a modal window
        If IsModal Then
            ' In WPF, setting DialogResult on a modal window also closes it, which runs the
            ' Closing handler.
            Try
                'only okay for modal windows, ignore exception if not modal
                DialogResult = True
            Catch ex As Exception
            End Try
        End If

    End Sub

    Property DialogResultMediaId As Integer
        Get
            Return _DialogResultMediaId
        End Get
        Private Set(value As Integer)
            ' Picking the same media id again raises no second notification.
            If Not _DialogResultMediaId.Equals(value) Then
                _DialogResultMediaId = value
                NotifyPropertyChanged("DialogResultMediaId")
            End If
        End Set
    End Property
    Private _DialogResultMediaId As Integer

    Private Sub MediaLibraryWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Runs on every close, including the modeless case where the close is then cancelled.
        MediaLibraryControl.StopTile(True)
        If Not IsModal Then
            ' hide rather than close to avoid having to continually re-initialise the view model and associated thread
            e.Cancel = True
            Visibility = Visibility.Collapsed
        Else
            ' Null-conditional calls skip shutdown if the control or its view model is missing.
            MediaLibraryControl?.ViewModel?.Shutdown()
        End If
    End Sub

    Private Sub MediaLibraryWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' WPF elements default to en-US for formatting, so the window takes the current thread
        ' culture to format bound values for the user.
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    Private Sub MediaLibraryControl_MediaItemLeftDoubleClicked(sender As Object, e As MediaLibraryView.MediaItemLeftDoubleClickedArgs) Handles MediaLibraryControl.MediaItemLeftDoubleClicked
        ' A double click takes the same path as the command, passing the clicked item.
        ReturnSelectedItem(e.MediaItemViewModel)
    End Sub

    Private Sub MediaLibraryControl_DisplayItemInfo(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplayInfoItemEventArgs) Handles MediaLibraryControl.DisplayItemInfo
        If e.Item IsNot Nothing Then
            Dim displayItem As MediaItemViewModel = Nothing
            ' Items that are already MediaItemViewModel are shown as they are; others are wrapped
            ' and filled in from the database for this station.
            If TypeOf e.Item Is MediaItemViewModel Then
                displayItem = e.Item
            Else
                displayItem = New MediaItemViewModel(e.Item, False)
                SetMediaItemViewModelFromDatabase(displayItem, MediaLibraryControl.MyriadDatabase, MediaLibraryControl.StationId, MediaLibraryControl.ViewModel.AttributesStationId)
            End If
            _WindowWatcher.TrackEvent("OpenMediaItemInformationWindow", GetPropertiesFromPairsArray("reason", NameOf(MediaLibraryControl)), Nothing)
            ' Owned by the window that contains the sender and centred over the sender.
            Dim miw As New MediaItemInformationWindow(MediaLibraryControl.MyriadDatabase, MediaLibraryControl.StationId, MediaLibraryControl.MediaEngine, MediaLibraryControl.Qae, MediaLibraryControl.StationRecentInfo, MediaLibraryControl.AppCallback) With {.Owner = Window.GetWindow(sender)}
            CenterOverElement(miw, sender)
            ' History warnings are tested against the scheduled log position time passed in when
            ' browsing.
            miw.InfoViewControl.WarningsView.ScheduledHistoryTestDateLocal = MediaLibraryControl.WarningsLogDateTimeLocal
            miw.InfoViewControl.WarningsView.HistoryDateType = MediaItemInfoHistoryDateTypeEnum.ScheduledLogPosition
            miw.DisplayItemAsync(displayItem, MediaLibraryControl.WarningsIgnoreLogReference)
            ' Modal, so this handler blocks until the information window closes.
            miw.ShowDialog()
        End If
    End Sub
#End Region

End Class
