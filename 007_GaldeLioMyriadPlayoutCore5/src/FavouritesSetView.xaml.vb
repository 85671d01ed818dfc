Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports DevComponents.WpfRibbon
Imports GongSolutions.Wpf.DragDrop

''' <summary>
''' A tile control that shows the current favourites set as a grid of NumberColumns by NumberRows
''' items. Sets are switched through the nav pane; a click fires an item, or clears it in clear-key
''' mode; and media can be dragged onto item slots. It also stores a station lock and grid
''' preferences for its layout.
''' </summary>
Public Class FavouritesSetView : Inherits UserControl : Implements INotifyPropertyChanged, IDropTarget, IViewTileDatabase, IViewTilePreferences, IViewTileStation


#Region "IViewTileMain"

    Public ReadOnly Property TileTitle As String Implements IViewTileDatabase.TileTitle
        Get
            Return "Favourites"
        End Get
    End Property

    Public ReadOnly Property HasRibbon As Boolean Implements IViewTileDatabase.HasRibbon
        Get
            Return True
        End Get
    End Property

    Private _IsRibbonMinimised As Boolean
    Public Property IsRibbonMinimised As Boolean Implements IViewTileDatabase.IsRibbonMinimised
        Get
            Return Me._IsRibbonMinimised
        End Get
        Set(ByVal Value As Boolean)
            If Not (Me._IsRibbonMinimised.Equals(Value)) Then
                Me._IsRibbonMinimised = Value
                Me.NotifyPropertyChanged("IsRibbonMinimised")
            End If
        End Set
    End Property

    Private _LayoutEditingActive As Boolean
    Public Property LayoutEditingActive As Boolean Implements IViewTileDatabase.LayoutEditingActive
        Get
            Return Me._LayoutEditingActive
        End Get
        Set(ByVal Value As Boolean)
            If Not (Me._LayoutEditingActive.Equals(Value)) Then
                Me._LayoutEditingActive = Value
                Me.NotifyPropertyChanged("LayoutEditingActive")
            End If
        End Set
    End Property

    Public Property SharedSettings() As SharedSettings Implements IViewTileDatabase.SharedSettings

    Public Property MyriadDatabase() As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase

    ''' <summary>
    ''' A value of -1 means unlocked; any value of zero or more pins StationId to it.
    ''' </summary>
    Private _LockToStationId As Integer = -1
    ''' <summary>
    ''' Locking copies the value into StationId. Unlocking to -1 leaves StationId's own stored value
    ''' at the old lock. For example, lock 3 and then unlock, and StationId reads 3 until it is set
    ''' again.
    ''' </summary>
    Public Property LockToStationId() As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set
            If Not _LockToStationId.Equals(Value) Then
                _LockToStationId = Value
                If _LockToStationId >= 0 Then
                    StationId = _LockToStationId
                End If
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property

    Private _StationId As Integer = -1
    ''' <summary>
    ''' While locked, the getter returns the lock value whatever is stored. The setter replaces the
    ''' incoming value with the lock only when MyriadDatabase is set. For example, with no database
    ''' and a lock of 2, setting 5 stores 5, but reads still return 2 until the lock is removed.
    ''' </summary>
    Public Property StationId() As Integer Implements IViewTileStation.StationId
        Get
            If _LockToStationId < 0 Then
                Return _StationId
            Else
                Return _LockToStationId
            End If
        End Get
        Set
            If MyriadDatabase IsNot Nothing Then
                If _LockToStationId >= 0 Then
                    Value = _LockToStationId
                End If
            End If
            If Not _StationId.Equals(Value) Then
                _StationId = Value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    Private _AttributesStationId As Integer
    Public Property AttributesStationId() As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return Me._AttributesStationId
        End Get
        Set(ByVal value As Integer)
            If Not _AttributesStationId.Equals(value) Then
                _AttributesStationId = value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property

    Public Property AppCallback() As IAppCallback Implements IViewTileDatabase.AppCallback

    Private _CurrentUser As MyriadUser
    ''' <summary>
    ''' When the stored user is Nothing, any assignment is taken and notified. Drop and clear-key
    ''' clicks read its permissions to decide whether to save, so it must be set before those run.
    ''' </summary>
    Public Property CurrentUser() As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return Me._CurrentUser
        End Get
        Set(ByVal value As MyriadUser)
            If Me._CurrentUser Is Nothing OrElse Not Me._CurrentUser.Equals(value) Then
                Me._CurrentUser = value
                Me.NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
    End Sub

    ''' <summary>
    ''' Created with this control at construction time and never replaced.
    ''' </summary>
    Private _MetricsWatcher As New GaldeLio.Common5.Metrics.ViewWatcher(Me)
    Public ReadOnly Property MetricsWatcher As GaldeLio.Common5.Metrics.ViewWatcher Implements IViewTileDatabase.MetricsWatcher
        Get
            Return Me._MetricsWatcher
        End Get
    End Property

    ''' <summary>
    ''' StartTile, RestartTile and StopTile do no work in this control.
    ''' </summary>
    Public Sub StartTile() Implements IViewTileDatabase.StartTile

    End Sub

    Public Sub RestartTile() Implements IViewTileDatabase.RestartTile

    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTileDatabase.StopTile

    End Sub

#End Region

#Region "IPersistable"
    ''' <summary>
    ''' A missing element resets the lock to unlocked, and a missing attribute also falls back to
    ''' -1. The function returns True in every case.
    ''' </summary>
    Public Function SetXml(ByVal x As XElement, ByVal layoutBasePath As String) As Boolean Implements IViewTileDatabase.SetXml
        If x Is Nothing Then
            Me.LockToStationId = -1
        Else
            Me.LockToStationId = XmlFn.ReadSettingFromXml(x, "lockToStationId", -1)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes only the station lock, under the element name that SetXml's counterpart reads.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTileDatabase.GetXml
        Dim x As New XElement(XName.Get("favouriteSetViewSettings", ""))
        x.Add(XmlFn.ToXElement(Me.LockToStationId, "lockToStationId"))
        Return x
    End Function
#End Region '--- SERIALISATION ---

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As [String])
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    ''' <summary>
    ''' Defaults to False. When True, DragOver and Drop refuse every drag before looking at its
    ''' data.
    ''' </summary>
    Public Shared ReadOnly ReadOnlyModeProperty As DependencyProperty = DependencyProperty.Register("ReadOnlyMode", GetType(Boolean), GetType(FavouritesSetView), New PropertyMetadata(False))
    Public Property ReadOnlyMode() As Boolean
        Get
            Return CBool(GetValue(ReadOnlyModeProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ReadOnlyModeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so that the CurrentSetChanged handler follows whichever model is
    ''' assigned.
    ''' </summary>
    WithEvents _ViewModel As FavouritesModel
    Public Property ViewModel As FavouritesModel
        Get
            Return _ViewModel
        End Get
        Set(value As FavouritesModel)
            ' Uses Equals rather than a reference check; assigning Nothing while the field is
            ' already Nothing still runs the body. The nav pane is switched to the pane matching
            ' the current set's type, with any exception from that step swallowed. The grid
            ' rebuild is started without being awaited.
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                If _ViewModel?.CurrentSet IsNot Nothing Then
                    Try
                        DispatchService.Invoke(Sub()
                                                   Select Case _ViewModel.CurrentSet.SetType
                                                       Case DbCoreShared.FavouritesTypeEnum.Personal
                                                           Me.NavPane.SelectedItem = PersonalSetsPane
                                                       Case DbCoreShared.FavouritesTypeEnum.Shared
                                                           Me.NavPane.SelectedItem = SharedSetsPane
                                                       Case DbCoreShared.FavouritesTypeEnum.Network
                                                           Me.NavPane.SelectedItem = NetworkSetsPane
                                                   End Select
                                               End Sub)
                    Catch ex As Exception
                    End Try
                End If
                UpdateFavouritesAsync()
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the grid whenever the model's selected set changes, whether by selection, creation,
    ''' deletion or a change of set type.
    ''' </summary>
    Private Async Sub _ViewModel_CurrentSetChanged(sender As FavouritesModel, e As FavouritesModel.CurrentSetChangedEventArgs) Handles _ViewModel.CurrentSetChanged
        Await UpdateFavouritesAsync()
    End Sub

#Region "Favourites Controller"

    ''' <summary>
    ''' A count of one lets only one grid rebuild run at a time; later calls wait for the earlier
    ''' one to release.
    ''' </summary>
    Private _UpdateSlim As New SemaphoreSlim(1)

    Private _NumberColumns As Integer = 4
    ''' <summary>
    ''' A change is written back to the tile preferences, then the grid is rebuilt and the item
    ''' sizes are recalculated. With 4 columns and 5 rows, 20 slots are shown.
    ''' </summary>
    Public Property NumberColumns() As Integer
        Get
            Return _NumberColumns
        End Get
        Set(ByVal value As Integer)
            If value <> _NumberColumns Then
                _NumberColumns = value
                NotifyPropertyChanged("NumberColumns")
                If _TilePreferences IsNot Nothing Then _TilePreferences.NumberColumns = value
                UpdateFavouritesAsync()
                UpdateFavouriteItemSizes()
            End If
        End Set
    End Property
    Private _NumberRows As Integer = 5
    ''' <summary>
    ''' Behaves like NumberColumns, for the row count.
    ''' </summary>
    Public Property NumberRows() As Integer
        Get
            Return _NumberRows
        End Get
        Set(ByVal value As Integer)
            If value <> _NumberRows Then
                _NumberRows = value
                NotifyPropertyChanged("NumberRows")
                If _TilePreferences IsNot Nothing Then _TilePreferences.NumberRows = value
                UpdateFavouritesAsync()
                UpdateFavouriteItemSizes()
            End If
        End Set
    End Property
    Private _FavouritesList As ObservableCollection(Of FavouriteItemViewModel)
    Public Property FavouritesList As ObservableCollection(Of FavouriteItemViewModel)
        Get
            Return Me._FavouritesList
        End Get
        Set(ByVal value As ObservableCollection(Of FavouriteItemViewModel))
            If Me._FavouritesList Is Nothing OrElse Not Me._FavouritesList.Equals(value) Then
                Me._FavouritesList = value
                NotifyPropertyChanged("FavouritesList")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exceptions from the rebuild are swallowed. The release sits in Finally, so a failed rebuild
    ''' never leaves later callers waiting on the semaphore.
    ''' </summary>
    Private Async Function UpdateFavouritesAsync() As Task
        Await _UpdateSlim.WaitAsync()
        Try
            Try
                Await DispatchService.InvokeAsyncFn(AddressOf UpdateFavouritesList)
            Catch ex As Exception
            End Try
        Finally
            _UpdateSlim.Release()
        End Try
    End Function

    ''' <summary>
    ''' The old collection is emptied before being replaced, so anything still bound to that
    ''' instance sees no stale items. Without a model or current set the grid becomes empty.
    ''' Otherwise only the first columns times rows entries are taken; for example, 4 by 5 takes the
    ''' first 20, or every entry if the set holds fewer.
    ''' </summary>
    Private Sub UpdateFavouritesList()
        FavouritesList?.Clear()
        If _ViewModel Is Nothing OrElse _ViewModel.CurrentSet Is Nothing Then
            FavouritesList = New ObservableCollection(Of FavouriteItemViewModel)
            Return
        End If
        Try
            ' If building the collection throws, FavouritesList keeps the old collection, already
            ' cleared above.
            FavouritesList = New ObservableCollection(Of FavouriteItemViewModel)(_ViewModel.CurrentSet.FavouritesList.Take(_NumberColumns * _NumberRows))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each slot gets an equal share of the items control minus one unit. For example, an
    ''' ActualHeight of 500 with 5 rows gives 500 / 5 - 1 = 99. Before layout, ActualHeight is 0, so
    ''' 0 / 5 - 1 = -1, which Math.Max raises to 0.
    ''' </summary>
    Private Sub UpdateFavouriteItemSizes()
        Dim v As Size
        v.Height = Math.Max(0.0, Me.FavouritesItemsControl.ActualHeight / Me._NumberRows - 1)
        v.Width = Math.Max(0.0, Me.FavouritesItemsControl.ActualWidth / Me._NumberColumns - 1)
        Me.FavouriteItemSize = v
    End Sub

    Private _FavouriteItemSize As Size
    Public Property FavouriteItemSize() As Size
        Get
            Return Me._FavouriteItemSize
        End Get
        Private Set(ByVal value As Size)
            If Not Me._FavouriteItemSize.Equals(value) Then
                Me._FavouriteItemSize = value
                NotifyPropertyChanged("FavouriteItemSize")
            End If
        End Set
    End Property

    Private Sub View_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        UpdateFavouriteItemSizes()
    End Sub

    Private _InClearKeyMode As Boolean = False
    ''' <summary>
    ''' While True, the next item click clears that slot instead of firing it, and the mode then
    ''' switches itself off (except on network sets, see FavouriteItemMouseUp).
    ''' </summary>
    Public Property InClearKeyMode As Boolean
        Get
            Return _InClearKeyMode
        End Get
        Set(ByVal value As Boolean)
            If Not _InClearKeyMode.Equals(value) Then
                _InClearKeyMode = value
                NotifyPropertyChanged("InClearKeyMode")
            End If
        End Set
    End Property

#End Region

#Region "Favourite Sets"

    ''' <summary>
    ''' Marks the routed event handled so parent elements do not process this click too. Deleting
    ''' the last personal or shared set is refused with a warning; network sets have no such check.
    ''' The confirmation defaults to No. The model is asked to refresh from disk, and a warning is
    ''' shown only when the result carries a non-empty failure message.
    ''' </summary>
    Private Sub DeleteSet(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim SetButton As Button = TryCast(sender, Button)
        If SetButton IsNot Nothing AndAlso SetButton.DataContext IsNot Nothing Then
            Dim Item As FavouritesSetListItem = TryCast(SetButton.DataContext, FavouritesSetListItem)
            If Item IsNot Nothing Then
                Select Case Item.SetType
                    Case DbCoreShared.FavouritesTypeEnum.Personal
                        If ViewModel.PersonalSets.Items.Count <= 1 Then
                            MessageBox.Show("You cannot remove the last set, you must create a new set first then you can delete this one", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                            Exit Sub
                        End If
                    Case DbCoreShared.FavouritesTypeEnum.Shared
                        If ViewModel.SharedSets.Items.Count <= 1 Then
                            MessageBox.Show("You cannot remove the last set, you must create a new set first then you can delete this one", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                            Exit Sub
                        End If
                End Select
                If MessageBox.Show(String.Format("Are you sure you want to delete the Favourite Set '{0}'?", Item.Title), "Delete Favourite Set", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    Dim Result As BooleanResult = _ViewModel.DeleteSet(Item.SetType, Item.Filename, True)
                    If Result?.FailOrExceptionMessage > "" Then
                        MessageBox.Show(String.Format("{0}", Result.FailOrExceptionMessage), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only ButtonDropDown senders are handled. A data context that is not a FavouritesSetListItem
    ''' becomes Nothing, which SelectSet ignores.
    ''' </summary>
    Private Sub SelectSet_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf (sender) Is ButtonDropDown Then
            Dim ctrlButton As ButtonDropDown = CType(sender, ButtonDropDown)
            Dim ctrlItem As FavouritesSetListItem = TryCast(ctrlButton.DataContext, FavouritesSetListItem)
            _ViewModel.SelectSet(ctrlItem)
        End If
    End Sub

#End Region

#Region "Favourite Item Drag and Drop"

    ''' <summary>
    ''' Decides the cursor effect without changing anything. A favourite item dropped on the same
    ''' FavouriteIndex shows None; otherwise Ctrl shows Copy and no Ctrl shows Move. Any other data
    ''' shows Copy if it converts to a MediaItem, else None. A target that is not a favourite item
    ''' slot leaves the drop unhandled.
    ''' </summary>
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If ReadOnlyMode Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        Dim TargetItemViewModel As FavouriteItemViewModel = TryCast(dropInfo.TargetItem, FavouriteItemViewModel)
        If TargetItemViewModel Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        Dim DraggedItemViewModel As FavouriteItemViewModel = TryCast(dropInfo.Data, FavouriteItemViewModel)
        If DraggedItemViewModel IsNot Nothing Then
            'Our Metadata Item is being dragged (either from Favourites or elsewhere)
            If TargetItemViewModel.FavouriteIndex = DraggedItemViewModel.FavouriteIndex Then
                dropInfo.Effects = DragDropEffects.None
            Else
                If (dropInfo.KeyStates And DragDropKeyStates.ControlKey) = DragDropKeyStates.ControlKey Then
                    dropInfo.Effects = DragDropEffects.Copy
                Else
                    dropInfo.Effects = DragDropEffects.Move
                End If
            End If
        Else
            Dim MediaItem As MediaItem = DbCoreShared.GetMediaItemFromObject(dropInfo.Data)
            If MediaItem Is Nothing Then
                dropInfo.Effects = DragDropEffects.None
            Else
                'Something is being dragged for Favourites insertion. We can drop it.
                dropInfo.Effects = DragDropEffects.Copy
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the drop to the current set in memory first and saves it to file only afterwards.
    ''' For example, dragging slot 2 onto slot 7 without Ctrl puts the media in slot 7 and empties
    ''' slot 2; with Ctrl, slot 2 keeps its media. Network sets are left untouched.
    ''' </summary>
    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        If ReadOnlyMode Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If
        Dim TargetItemViewModel As FavouriteItemViewModel = TryCast(dropInfo.TargetItem, FavouriteItemViewModel)
        If TargetItemViewModel Is Nothing Then
            dropInfo.NotHandled = True
            Exit Sub
        End If

        Dim DraggedItemViewModel As FavouriteItemViewModel = TryCast(dropInfo.Data, FavouriteItemViewModel)
        If DraggedItemViewModel IsNot Nothing Then
            'A Favourite Item is being dragged 
            If TargetItemViewModel.FavouriteIndex = DraggedItemViewModel.FavouriteIndex Then
                dropInfo.Effects = DragDropEffects.None
            Else
                Dim CurrentSet As FavouritesSet = _ViewModel.CurrentSet
                If CurrentSet.SetType = DbCoreShared.FavouritesTypeEnum.Network Then Exit Sub
                If (dropInfo.KeyStates And DragDropKeyStates.ControlKey) = DragDropKeyStates.ControlKey Then
                    'COPY
                    dropInfo.Effects = DragDropEffects.Copy
                    CurrentSet.SetFavourite(TargetItemViewModel.FavouriteIndex, DraggedItemViewModel.MediaItem)
                Else
                    'MOVE
                    dropInfo.Effects = DragDropEffects.Move
                    CurrentSet.SetFavourite(TargetItemViewModel.FavouriteIndex, DraggedItemViewModel.MediaItem)
                    CurrentSet.SetFavourite(DraggedItemViewModel.FavouriteIndex, Nothing)
                End If
                ' The in-memory change above stays even when the user lacks edit permission for
                ' this set type; only the save to file is skipped. Types other than personal and
                ' shared are not checked here.
                Select Case CurrentSet.SetType
                    Case DbCoreShared.FavouritesTypeEnum.Personal
                        If Not CurrentUser.MyriadPermissions.Favourites.CanEditPersonal Then Exit Sub
                    Case DbCoreShared.FavouritesTypeEnum.Shared
                        If Not CurrentUser.MyriadPermissions.Favourites.CanEditShared Then Exit Sub
                End Select
                CurrentSet.SaveToFile()
            End If
        Else
            'Something is being dragged for Metadata insertion
            Dim MediaItem As MediaItem = DbCoreShared.GetMediaItemFromObject(dropInfo.Data)
            If MediaItem Is Nothing Then
                dropInfo.Effects = DragDropEffects.None
            Else
                Dim CurrentSet As FavouritesSet = _ViewModel.CurrentSet
                If CurrentSet.SetType = DbCoreShared.FavouritesTypeEnum.Network Then Exit Sub
                'COPY
                dropInfo.Effects = DragDropEffects.Copy
                ' Stores a deep copy of the dropped media item rather than the object that was
                ' dragged in.
                CurrentSet.SetFavourite(TargetItemViewModel.FavouriteIndex, MediaItem.DeepCopy)
                Select Case CurrentSet.SetType
                    Case DbCoreShared.FavouritesTypeEnum.Personal
                        If Not CurrentUser.MyriadPermissions.Favourites.CanEditPersonal Then Exit Sub
                    Case DbCoreShared.FavouritesTypeEnum.Shared
                        If Not CurrentUser.MyriadPermissions.Favourites.CanEditShared Then Exit Sub
                End Select
                CurrentSet.SaveToFile()
            End If
        End If
    End Sub

#End Region

#Region "Preferences"

    ''' <summary>
    ''' The value must be a FavouritesTilePreferences or Nothing, because DirectCast throws for any
    ''' other type. Columns, rows and the expanded state are copied into the view in that order. The
    ''' columns and rows setters each rebuild and resize the grid, and they write the same values
    ''' back into these preferences.
    ''' </summary>
    Public Property TilePreferences As PreferencesBase
        Get
            Return Me._TilePreferences
        End Get
        Set(value As PreferencesBase)
            If Me._TilePreferences Is Nothing OrElse Not Me._TilePreferences.Equals(value) Then
                Me._TilePreferences = DirectCast(value, FavouritesTilePreferences)
                If Me._TilePreferences IsNot Nothing Then
                    With Me._TilePreferences
                        Me.NumberColumns = .NumberColumns
                        Me.NumberRows = .NumberRows
                        Me.SetListIsExpanded = .SetListIsExpanded
                    End With
                End If

                NotifyPropertyChanged("TilePreferences")
                NotifyPropertyChanged("FavouritesTilePreferences")
            End If
        End Set
    End Property
    Public ReadOnly Property FavouritesTilePreferences As FavouritesTilePreferences
        Get
            Return Me._TilePreferences
        End Get
    End Property
    ''' <summary>
    ''' Pushes a fresh default preferences object through the setter, so the grid takes the default
    ''' column and row counts.
    ''' </summary>
    Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
        Me.TilePreferences = New FavouritesTilePreferences
    End Sub
    ''' <summary>
    ''' Created up front so the column, row and expanded setters can write into preferences before
    ''' any are assigned.
    ''' </summary>
    Private _TilePreferences As New FavouritesTilePreferences


#End Region

#Region "Ribbon Actions"

#Region "General"
    ''' <summary>
    ''' The control's language is set from the current thread culture so that bound values are
    ''' formatted in that culture.
    ''' </summary>
    Private Sub Ribbon_Loaded(sender As Object, e As RoutedEventArgs)
        Me.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        DevCompRibbon.SetupRibbon(CType(sender, DevComponents.WpfRibbon.Ribbon), True)
    End Sub

    ''' <summary>
    ''' Marks a right-button release on the ribbon as handled so it goes no further.
    ''' </summary>
    Private Sub Ribbon_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Right And e.ButtonState = MouseButtonState.Released Then
            e.Handled = True
        End If
    End Sub

    Private Sub View_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        'Force focus onto this control so that command bindings always work when the control has focus.
        Try
            Me.Focus()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Routes a click through the mouse-up logic; passing Nothing is safe because that handler
    ''' never reads its event arguments.
    ''' </summary>
    Private Sub FavouriteItemClick(sender As Object, e As RoutedEventArgs)
        FavouriteItemMouseUp(sender, Nothing)
    End Sub

    Private Sub FavouriteItemMouseDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    ''' <summary>
    ''' In clear-key mode a click empties the slot instead of firing it. On a network set the
    ''' handler returns before anything is changed, and the mode stays on. Otherwise the mode is
    ''' switched off before the permission check, so it ends even when the save is skipped. Outside
    ''' clear-key mode the item is fired with play set to False.
    ''' </summary>
    Private Async Sub FavouriteItemMouseUp(sender As Object, e As MouseButtonEventArgs)
        If _ViewModel Is Nothing Then Exit Sub
        Dim ItemView As FavouriteItemView = TryCast(sender, FavouriteItemView)
        If ItemView?.ViewModel Is Nothing Then Exit Sub
        If _InClearKeyMode Then
            If _ViewModel?.CurrentSet Is Nothing Then Exit Sub
            Dim CurrentSet As FavouritesSet = _ViewModel.CurrentSet
            If CurrentSet.SetType = DbCoreShared.FavouritesTypeEnum.Network Then Exit Sub
            Dim ItemViewModel As FavouriteItemViewModel = ItemView.ViewModel
            If ItemViewModel Is Nothing Then Exit Sub
            CurrentSet.SetFavourite(ItemViewModel.FavouriteIndex, Nothing)
            InClearKeyMode = False
            Select Case CurrentSet.SetType
                Case DbCoreShared.FavouritesTypeEnum.Personal
                    If Not CurrentUser.MyriadPermissions.Favourites.CanEditPersonal Then Exit Sub
                Case DbCoreShared.FavouritesTypeEnum.Shared
                    If Not CurrentUser.MyriadPermissions.Favourites.CanEditShared Then Exit Sub
            End Select
            CurrentSet.SaveToFile()
            Exit Sub
        End If
        Await _ViewModel.FireFavouriteAsync(ItemView.ViewModel, False)
    End Sub

#End Region

#Region "Nav Pane"

    ''' <summary>
    ''' Uses the generated container when there is one, otherwise the added item itself if it is a
    ''' PaneItem. Its header becomes the text shown while the pane is collapsed.
    ''' </summary>
    Private Sub NavPane_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles NavPane.SelectionChanged
        If e.AddedItems.Count > 0 Then
            Dim item As PaneItem = NavPane.ItemContainerGenerator.ContainerFromItem(e.AddedItems(0))
            If item Is Nothing Then
                item = TryCast(e.AddedItems(0), PaneItem)
            End If
            If item IsNot Nothing AndAlso item.Header IsNot Nothing Then
                NavPane.SystemText.CollapsedPaneText = item.Header.ToString
            End If
        End If
    End Sub

    ''' <summary>
    ''' UpdateLayout runs first so that ActualWidth and ActualHeight already reflect the new pane
    ''' size when item sizes are recalculated.
    ''' </summary>
    Private Sub NavPane_Expanded(sender As Object, e As RoutedEventArgs) Handles NavPane.Expanded
        Me.UpdateLayout()
        UpdateFavouriteItemSizes()
    End Sub

    Private Sub NavPane_Collapsed(sender As Object, e As RoutedEventArgs) Handles NavPane.Collapsed
        Me.UpdateLayout()
        UpdateFavouriteItemSizes()
    End Sub
    Private _SetListIsExpanded As Boolean = True
    ''' <summary>
    ''' Changes are written into the tile preferences so the expanded state is kept with them.
    ''' </summary>
    Public Property SetListIsExpanded() As Boolean
        Get
            Return Me._SetListIsExpanded
        End Get
        Set(ByVal value As Boolean)
            If Not Me._SetListIsExpanded.Equals(value) Then
                Me._SetListIsExpanded = value
                If Me._TilePreferences IsNot Nothing Then Me._TilePreferences.SetListIsExpanded = value
                Me.NotifyPropertyChanged("SetListIsExpanded")
            End If
        End Set
    End Property

#End Region

#End Region

End Class
