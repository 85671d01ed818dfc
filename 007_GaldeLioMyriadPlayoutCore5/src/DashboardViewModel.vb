' Presents a playout engine's active items as a fixed-size list of row view models for a
' dashboard, along with station details and user color preferences. Assigning Qae builds the rows
' through PopulateWithQaeItems, choosing the row count from station settings, the engine's own
' item count or MaxNumberDisplayItems. After that, list-change events from the engine re-bind
' existing rows on the UI dispatcher, with a one-permit semaphore so only one update runs at a
' time. Changes to the user, preferences or settings either restyle the rows or rebuild them, and
' FirstActiveItem and AdditionalActiveItems are re-announced after each rebuild.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows

Public Class DashboardViewModel
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Used both by property setters and by code that changes the rows, so bindings to the computed
    ''' FirstActiveItem and AdditionalActiveItems are refreshed explicitly.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    'constructor
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Assigning through the Qae property, not the field, builds the rows immediately.
    ''' </summary>
    Public Sub New(ByVal qae As QaeBase)
        Me.Qae = qae
    End Sub
    Public Sub New(ByVal qae As QaeBase, ByVal maxNumberItemsToDisplay As Integer?)
        ' The maximum must be stored before Qae is assigned, because the Qae setter reads it to
        ' size the first set of rows.
        Me.MaxNumberDisplayItems = maxNumberItemsToDisplay
        Me.Qae = qae
    End Sub

    '
    'Current User
    '
    Private _CurrentUser As MyriadUser
    Public Property CurrentUser() As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' When no user is set yet, any assignment, including Nothing, goes through and raises
            ' the notifications.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                'If the user has changed, update the dashboard preferences (for log item colors)
                Me.LogItemPreferences = _CurrentUser?.Preferences?.LogItems
                ' Assigning LogItemPreferences moves the WithEvents subscription to the new
                ' preference object, and UpdateDashboardColors then applies its flags to rows that
                ' already exist.
                Me.UpdateDashboardColors()
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    '
    'LogItemPreferences
    '
    Private WithEvents _LogItemPreferences As LogItemPreferences
    Public Property LogItemPreferences() As LogItemPreferences
        Get
            Return _LogItemPreferences
        End Get
        Private Set(value As LogItemPreferences)
            If _LogItemPreferences Is Nothing OrElse Not _LogItemPreferences.Equals(value) Then
                _LogItemPreferences = value
                NotifyPropertyChanged("LogItemPreferences")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the three dashboard color flags restyle the rows; other preference changes leave them
    ''' as they are.
    ''' </summary>
    Private Sub _LogItemPreferences_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _LogItemPreferences.PropertyChanged
        Select Case e.PropertyName
            Case NameOf(GaldeLio.MyriadDatabaseCore5.LogItemPreferences.DashboardShowItemTypeColors), NameOf(GaldeLio.MyriadDatabaseCore5.LogItemPreferences.DashboardShowCustomColors), NameOf(GaldeLio.MyriadDatabaseCore5.LogItemPreferences.DashboardShowCategoryColors)
                UpdateDashboardColors()
            Case Else
                'Ignore
        End Select
    End Sub

    ''' <summary>
    ''' Copies the color flags onto the existing rows without rebuilding them; does nothing when no
    ''' preferences are set.
    ''' </summary>
    Private Sub UpdateDashboardColors()
        If _LogItemPreferences IsNot Nothing Then
            With _LogItemPreferences
                For Each liVm As QaeLogItemViewModel In _ActiveItemsViewModels
                    liVm.UseItemTypeColors = .DashboardShowItemTypeColors
                    liVm.UseCustomColors = .DashboardShowCustomColors
                    liVm.UseCategoryColors = .DashboardShowCategoryColors
                Next
            End With
        End If
    End Sub


    'QAE
    Private WithEvents _Qae As QaeBase
    ''' <summary>
    ''' Held WithEvents so a change to MaxNumberCuedActiveItems can rebuild the rows; set to Nothing
    ''' when there is no database, which turns that handling off.
    ''' </summary>
    Private WithEvents _QaeSettings As StationSettings.QaeSettings
    Public Property Qae As QaeBase
        Get
            Return _Qae
        End Get
        Set(ByVal value As QaeBase)
            If _Qae Is Nothing OrElse Not _Qae.Equals(value) Then
                _Qae = value
                ' Clearing the engine drops both event sources and the rows, so no stale rows
                ' remain bound.
                If _Qae Is Nothing Then
                    Me._QaeActiveItems = Nothing
                    Me._QaeSettings = Nothing
                    _ActiveItemsViewModels.Clear()
                Else
                    With _Qae
                        If .MyriadDatabase IsNot Nothing Then
                            'Using database
                            Me._QaeSettings = .Log.StationSettings.Qae
                            Me.MyriadItemTypeDetailsDictionary = .Log.MyriadItemTypeDetailsDictionary
                            ' One row for each cued item plus one, e.g. MaxNumberCuedActiveItems =
                            ' 2 gives 3 rows, unless MaxNumberDisplayItems overrides it.
                            Dim numberItemsToDisplay As Integer = .Log.StationSettings.Qae.MaxNumberCuedActiveItems + 1
                            If _MaxNumberDisplayItems.HasValue Then
                                numberItemsToDisplay = _MaxNumberDisplayItems.Value
                            End If

                            'StationInfoViewModel
                            Try
                                Dim stationInfoViewModel As New StationInfoViewModel(.Log.StationInfo)
                                stationInfoViewModel.StationLogoFilename = .MyriadDatabase.GetStationLogoFilename(.StationId)
                                Me.StationInfoViewModel = stationInfoViewModel
                            Catch ex As Exception
                                Me.StationInfoViewModel = Nothing
                            End Try
                            Me.PopulateWithQaeItems(.ActiveItems, numberItemsToDisplay)
                        Else
                            'Not using database
                            Me._QaeSettings = Nothing
                            ' PopulateWithQaeItems sets _QaeActiveItems again when ActiveItems
                            ' exists, so list-change events are received in this mode too.
                            Me._QaeActiveItems = Nothing
                            Me.StationInfoViewModel = Nothing
                            If .ActiveItems IsNot Nothing Then
                                ' Without a database the row count is the current number of items,
                                ' e.g. 5 active items gives 5 rows unless a maximum is set.
                                Dim numberItemsToDisplay As Integer = .ActiveItems.ItemsCount
                                If _MaxNumberDisplayItems.HasValue Then
                                    numberItemsToDisplay = _MaxNumberDisplayItems.Value
                                End If
                                Me.PopulateWithQaeItems(.ActiveItems, numberItemsToDisplay)
                            End If
                        End If
                    End With
                End If
                NotifyPropertyChanged("Qae")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds every row: items within the list become bound rows and any remaining slots are
    ''' filled with empty rows, so the row count stays fixed until the next rebuild. Later list
    ''' changes only re-bind these rows.
    ''' </summary>
    Public Sub PopulateWithQaeItems(items As QaeItems, numberItemsToDisplay As Integer)
        ' A null list leaves the dashboard with no rows and no list-change source.
        If items Is Nothing Then
            'No QAE Items (do we need to do anything?)
            _QaeActiveItems = Nothing
            ActiveItemsViewModels.Clear()
            NotifyPropertyChanged(NameOf(FirstActiveItem))
            NotifyPropertyChanged(NameOf(AdditionalActiveItems))
            Return
        End If

        'Populate the number of items that we want to show on the dashboard
        ActiveItemsViewModels.Clear()
        ' Assigning the WithEvents field moves the ListChanged subscription to this list.
        _QaeActiveItems = items

        ' The maximum can only lower the requested count, e.g. 3 requested with a maximum of 2
        ' gives 2 rows, while 2 requested with a maximum of 5 stays at 2.
        If _MaxNumberDisplayItems.HasValue AndAlso _MaxNumberDisplayItems < numberItemsToDisplay Then
            numberItemsToDisplay = _MaxNumberDisplayItems.Value
        End If

        ' Station id 0 is used when no station info is loaded.
        Dim stationId As Integer = If(StationInfoViewModel?.Model Is Nothing, 0, StationInfoViewModel.Model.FamilyStationId)

        'The user preferences specify which log item colors should be used
        Dim userPrefsLogItems As LogItemPreferences = _CurrentUser?.Preferences?.LogItems

        For i As Integer = 0 To numberItemsToDisplay - 1
            Dim liVm As QaeLogItemViewModel = Nothing
            ' Pads with empty rows: 2 items and 4 slots give 2 bound rows followed by 2 empty
            ' ones.
            If i < items.ItemsCount Then
                liVm = PlayoutCoreShared.GetNewViewItem(_Qae.MyriadDatabase, Me.MyriadItemTypeDetailsDictionary, items.GetItem(i), stationId)
            Else
                liVm = PlayoutCoreShared.GetNewEmptyViewItem(Me.MyriadItemTypeDetailsDictionary)
            End If

            ' Preferences are applied as each row is created, because UpdateDashboardColors only
            ' reaches rows already in the collection.
            If userPrefsLogItems IsNot Nothing Then
                liVm.UseItemTypeColors = userPrefsLogItems.DashboardShowItemTypeColors
                liVm.UseCustomColors = userPrefsLogItems.DashboardShowCustomColors
                liVm.UseCategoryColors = userPrefsLogItems.DashboardShowCategoryColors
            End If

            ActiveItemsViewModels.Add(liVm)
        Next
        NotifyPropertyChanged(NameOf(FirstActiveItem))
        NotifyPropertyChanged(NameOf(AdditionalActiveItems))
    End Sub

    Private WithEvents _QaeActiveItems As QaeItems
    ''' <summary>
    ''' Runs only when a WPF Application exists. The database and station id are captured now, and
    ''' the row updates are sent to the dispatcher, where the semaphore stops async updates from
    ''' overlapping.
    ''' </summary>
    Private Sub _QaeActiveItems_ListChanged(ByVal sender As QaeItems, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _QaeActiveItems.ListChanged
        If Application.Current IsNot Nothing Then
            Dim db As MyriadDatabaseBase = _Qae?.MyriadDatabase
            Dim stationId As Integer = If(StationInfoViewModel?.Model Is Nothing, 0, StationInfoViewModel.Model.FamilyStationId)

            DispatchService.InvokeAsync(
                Async Sub()
                    Await _QaeActiveItemSemaphore.WaitAsync()
                    Try
                        Select Case e.Action
                            Case System.Collections.Specialized.NotifyCollectionChangedAction.Reset
                                ' Reset keeps the same rows but clears each one and reloads it
                                ' with no database connection.
                                For Each liVm As QaeLogItemViewModel In _ActiveItemsViewModels
                                    'First, invalidate all existing view item by setting to nothing
                                    liVm.SetQaeAndLogItem(Nothing)
                                    'Then, re-populate all view items (for the case of only 3 empty items -- preload database and image files
                                    Call DbCoreShared.SetLogItemViewModelFromDatabase(liVm, Nothing, stationId)
                                Next
                            ' Rows never shift or grow here; each displayed row from the insertion
                            ' point onward is re-bound to the item now at its index. For example,
                            ' with 4 rows and an insert at 1, rows 1 to 3 are refreshed. An insert
                            ' beyond the displayed rows changes nothing.
                            Case System.Collections.Specialized.NotifyCollectionChangedAction.Add
                                Dim logItemsViewModels As ObservableCollection(Of QaeLogItemViewModel) = _ActiveItemsViewModels
                                'Only update the items that are displayed
                                If e.NewStartingIndex < logItemsViewModels.Count Then
                                    For i As Integer = e.NewStartingIndex To logItemsViewModels.Count - 1
                                        ' Indexes past the end of the engine's list become empty
                                        ' rows, which keeps the fixed row count.
                                        If i < _Qae.ActiveItems.ItemsCount Then
                                            logItemsViewModels(i).SetQaeAndLogItem(_Qae.ActiveItems.GetItem(i))
                                        Else
                                            logItemsViewModels(i).SetQaeAndLogItem(Nothing)
                                        End If
                                        'Since we are only populating one item at a time (as opposed to setting up a new playlist) with a single database connection
                                        'it should be fast and shouldn't lock other database connections
                                        Call DbCoreShared.SetLogItemViewModelFromDatabase(logItemsViewModels(i), db, stationId)
                                    Next
                                End If
                            Case System.Collections.Specialized.NotifyCollectionChangedAction.Move
                                Dim logItemsViewModels As ObservableCollection(Of QaeLogItemViewModel) = _ActiveItemsViewModels
                                ' Both positions must fall within the displayed rows; otherwise
                                ' the move is ignored and the row order is left unchanged.
                                If e.OldStartingIndex < logItemsViewModels.Count And e.NewStartingIndex < logItemsViewModels.Count Then
                                    'Occurs when an item is either cued or activated
                                    logItemsViewModels.Move(e.OldStartingIndex, e.NewStartingIndex)
                                End If
                            Case System.Collections.Specialized.NotifyCollectionChangedAction.Remove
                                Dim logItemsViewModels As ObservableCollection(Of QaeLogItemViewModel) = _ActiveItemsViewModels
                                ' Same re-binding as Add: the rows from the removed index onward
                                ' take the items that shifted up, and the freed trailing slots
                                ' become empty.
                                If e.OldStartingIndex < logItemsViewModels.Count Then 'Only update the items that are displayed
                                    For i As Integer = e.OldStartingIndex To logItemsViewModels.Count - 1
                                        If i < _Qae.ActiveItems.ItemsCount Then
                                            logItemsViewModels(i).SetQaeAndLogItem(_Qae.ActiveItems.GetItem(i))
                                        Else
                                            logItemsViewModels(i).SetQaeAndLogItem(Nothing)
                                        End If
                                        Call DbCoreShared.SetLogItemViewModelFromDatabase(logItemsViewModels(i), db, stationId)
                                    Next
                                End If
                            Case System.Collections.Specialized.NotifyCollectionChangedAction.Replace
                                'Occurs when last item is replaced, in this case, new item is primary item
                                Dim logItemsViewModels As ObservableCollection(Of QaeLogItemViewModel) = _ActiveItemsViewModels
                                ' Only the single replaced row is re-bound, and only if it is
                                ' displayed.
                                If e.NewStartingIndex < logItemsViewModels.Count Then
                                    logItemsViewModels(e.NewStartingIndex).SetQaeAndLogItem(_Qae.ActiveItems.GetItem(e.NewStartingIndex))
                                    Call DbCoreShared.SetLogItemViewModelFromDatabase(logItemsViewModels(e.NewStartingIndex), db, stationId)
                                End If
                        End Select
                        ' Raised after every action handled above, since each of them can change
                        ' the first row or the rows after it.
                        NotifyPropertyChanged(NameOf(FirstActiveItem))
                        NotifyPropertyChanged(NameOf(AdditionalActiveItems))
                    Catch ex As Exception
                    Finally
                        ' Released in Finally so an exception does not leave later queued updates
                        ' waiting.
                        _QaeActiveItemSemaphore.Release()
                    End Try
                End Sub)
        End If
    End Sub

    Private Sub _QaeSettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _QaeSettings.PropertyChanged
        Select Case e.PropertyName
            ' A new cued-item limit rebuilds all rows with the new count, e.g. a limit of 4 gives
            ' 5 rows, unless MaxNumberDisplayItems is set.
            Case NameOf(MyriadDatabaseCore5.StationSettings.QaeSettings.MaxNumberCuedActiveItems)
                With _Qae
                    Dim numberItemsToDisplay As Integer = .Log.StationSettings.Qae.MaxNumberCuedActiveItems + 1
                    If _MaxNumberDisplayItems.HasValue Then numberItemsToDisplay = _MaxNumberDisplayItems.Value
                    Me.PopulateWithQaeItems(.ActiveItems, numberItemsToDisplay)
                End With
        End Select
    End Sub

    ''' <summary>
    ''' One permit, so the dispatched list-change updates run one after another.
    ''' </summary>
    Private _QaeActiveItemSemaphore As New SemaphoreSlim(1)
    Private Sub _Qae_ActiveItemLogItemUpdatedEvent(sender As QnxtAudioEngine, e As QaeBase.QaeItemEventArgs) Handles _Qae.ActiveItemLogItemUpdatedEvent
        If e?.Item?.LogItem IsNot Nothing Then
            ' Matches by reference on the engine item, so only a row showing that exact item
            ' instance is refreshed; an item that is not displayed is ignored.
            Dim vm As QaeLogItemViewModel = _ActiveItemsViewModels.Where(Function(i) i.QaeItem Is e.Item).FirstOrDefault
            If vm IsNot Nothing Then
                vm.SetQaeAndLogItem(e.Item)
            End If
        End If
    End Sub

    Private Sub _Qae_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Qae.PropertyChanged
        Select Case e.PropertyName
            Case NameOf(QaeBase.IsStarting) 'Seems there is an initialization stage where logItem.SetTimes returns nulls so initialization causes a crash 
        End Select
    End Sub


    'QaeActiveItems
    Private ReadOnly _ActiveItemsViewModels As New ObservableCollection(Of QaeLogItemViewModel)
    ''' <summary>
    ''' The collection instance never changes, so bindings to it stay valid while rows are cleared
    ''' and added.
    ''' </summary>
    Public ReadOnly Property ActiveItemsViewModels As ObservableCollection(Of QaeLogItemViewModel)
        Get
            Return _ActiveItemsViewModels
        End Get
    End Property

    ''' <summary>
    ''' Nothing when there are no rows; refreshed by explicit notifications rather than collection
    ''' events.
    ''' </summary>
    Public ReadOnly Property FirstActiveItem As QaeLogItemViewModel
        Get
            Return _ActiveItemsViewModels.FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property AdditionalActiveItems As List(Of QaeLogItemViewModel)
        Get
            Try
                ' Builds a new list of every row after the first on each read, so bindings only
                ' see changes when AdditionalActiveItems is re-announced.
                Return New List(Of QaeLogItemViewModel)(ActiveItemsViewModels.ToList.Skip(1))
            Catch ex As Exception
                '21 Sept 2018 It's possible that the ActiveItemsViewModels became empty if the user hit "+" right away
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Replaced by the log's dictionary when a database-backed engine is assigned, and passed to
    ''' every new bound or empty row.
    ''' </summary>
    Public MyriadItemTypeDetailsDictionary As New ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)

    '
    'Max number of display items
    '
    Private _MaxNumberDisplayItems As Integer?
    ''' <summary>
    ''' Setting it does not rebuild the rows; it takes effect on the next population from Qae, the
    ''' settings change or PopulateWithQaeItems.
    ''' </summary>
    Public Property MaxNumberDisplayItems() As Integer?
        Get
            Return _MaxNumberDisplayItems
        End Get
        Set(ByVal value As Integer?)
            ' While no value is stored, every assignment is stored and announced, even Nothing.
            If Not _MaxNumberDisplayItems.HasValue OrElse Not _MaxNumberDisplayItems.Equals(value) Then
                _MaxNumberDisplayItems = value
                Me.NotifyPropertyChanged(NameOf(MaxNumberDisplayItems))
            End If
        End Set
    End Property

    Private _StationInfoViewModel As StationInfoViewModel
    ''' <summary>
    ''' Its Model's FamilyStationId supplies the station id used when rows are created and re-bound.
    ''' </summary>
    Public Property StationInfoViewModel() As StationInfoViewModel
        Get
            Return _StationInfoViewModel
        End Get
        Set(value As StationInfoViewModel)
            If _StationInfoViewModel Is Nothing OrElse Not _StationInfoViewModel.Equals(value) Then
                _StationInfoViewModel = value
                NotifyPropertyChanged(NameOf(StationInfoViewModel))
            End If
        End Set
    End Property

End Class
