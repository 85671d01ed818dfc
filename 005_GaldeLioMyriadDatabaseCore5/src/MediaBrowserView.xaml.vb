' A WPF tile control for browsing media items from a Myriad database, with the work done by a
' MediaBrowserViewModel that is rebuilt each time the database is assigned. Station choice goes
' through StationId, which pushes the value into the view model and reloads StationSettings.
' LockToStationId, saved and restored through GetXml and SetXml, pins that choice to one station.
' A database must be assigned before StationId can take effect, because the setter ignores values
' while no view model exists. The Enter key in the media id box either browses to the typed id or,
' in dialog mode, reports the selected item through MediaItemLeftDoubleClicked.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GaldeLio.Common5
Public Class MediaBrowserView
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IViewTileDatabaseBasic
    Implements IViewTileStation

#Region "Properties"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the name exactly as given, so bindings refresh only if it
    ''' matches the name they are bound to.
    ''' </summary>
    Private Overloads Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _CurrentUser As MyriadUser
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' An equal value raises nothing, but while the field is Nothing every assignment
            ' notifies, including assigning Nothing.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing in this class sets the field, so the tile always reports no ribbon.
    ''' </summary>
    Private _HasRibbon As Boolean = False
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return _HasRibbon
        End Get
    End Property

    Private _IsRibbonMinimised As Boolean
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Get
            Return _IsRibbonMinimised
        End Get
        Set(value As Boolean)
            ' Stored without a notification, so bindings are not told when it changes.
            _IsRibbonMinimised = value
        End Set
    End Property

    Private _LayoutEditingActive As Boolean
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
        Get
            Return _LayoutEditingActive
        End Get
        Set(value As Boolean)
            If Not _LayoutEditingActive.Equals(value) Then
                _LayoutEditingActive = value
                NotifyPropertyChanged("LayoutEditingActive")
            End If
        End Set
    End Property

    Private _TileTitle As String = "Media Browser"
    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    Private _SharedSettings As SharedSettings
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(ByVal value As SharedSettings)
            _SharedSettings = value
        End Set
    End Property

    Private _MyriadDatabaseBasic As MyriadDatabaseBase
    Public Property MyriadDatabaseBasic As MyriadDatabaseBase Implements IViewTileDatabaseBasic.MyriadDatabaseBasic
        Get
            Return _MyriadDatabaseBasic
        End Get
        Set(ByVal value As MyriadDatabaseBase)
            If _MyriadDatabaseBasic Is Nothing OrElse Not _MyriadDatabaseBasic.Equals(value) Then
                _MyriadDatabaseBasic = value
                NotifyPropertyChanged("MyriadDatabase")
                ' Clearing the database drops the view model, which makes StationId read as -1
                ' from then on.
                If _MyriadDatabaseBasic Is Nothing Then
                    ViewModel = Nothing
                Else
                    ' The station passed in is read from StationId before the new view model is
                    ' assigned, so it is -1 when no view model existed yet.
                    ViewModel = New MediaBrowserViewModel(_MyriadDatabaseBasic, StationId)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' -1 means unlocked, and any value of 0 or more locks the tile to that station.
    ''' </summary>
    Private _LockToStationId As Integer = -1
    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(ByVal value As Integer)
            If Not _LockToStationId.Equals(value) Then
                _LockToStationId = value
                ' A negative value only removes the lock and leaves the current station as it is.
                If _LockToStationId >= 0 Then
                    StationId = _LockToStationId
                End If
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads -1 without a view model, otherwise the lock wins over the view model's own station,
    ''' e.g. lock 4 and view model 9 gives 4.
    ''' </summary>
    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            If ViewModel Is Nothing Then
                Return -1
            Else
                If _LockToStationId >= 0 Then
                    Return _LockToStationId
                Else
                    Return _ViewModel.StationId
                End If

            End If
        End Get
        Set(ByVal value As Integer)
            ' Without a view model the value is dropped, not stored for later.
            If ViewModel IsNot Nothing Then
                ' While locked, any requested station is replaced by the lock, so asking for 7
                ' under a lock of 3 sets 3.
                If MyriadDatabaseBasic IsNot Nothing AndAlso _LockToStationId >= 0 Then
                    value = _LockToStationId
                End If
                If Not _ViewModel.StationId.Equals(value) Then
                    _ViewModel.StationId = value
                    ' Settings are fetched for the station actually applied, and become Nothing if
                    ' no database is set.
                    StationSettings = _MyriadDatabaseBasic?.GetStationSettings(value, True)
                    NotifyPropertyChanged("StationId")
                End If
            End If
        End Set
    End Property

    Private _StationSettings As StationSettings
    Public Property StationSettings As StationSettings
        Get
            Return _StationSettings
        End Get
        Set(ByVal value As StationSettings)
            If _StationSettings Is Nothing OrElse Not _StationSettings.Equals(value) Then
                _StationSettings = value
                NotifyPropertyChanged("StationSettings")
            End If
        End Set
    End Property

    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            ' Without a view model the attribute station falls back to StationId, which is -1 in
            ' that case.
            If _ViewModel Is Nothing Then
                Return StationId
            Else
                Return _ViewModel.AttributesStationId
            End If
        End Get
        Set(ByVal value As Integer)
            ' Writes are ignored while no view model exists.
            If _ViewModel IsNot Nothing Then
                _ViewModel.AttributesStationId = value
            End If
        End Set
    End Property

    Private _AppCallback As IAppCallback
    Public Property AppCallback As IAppCallback Implements IViewTileDatabaseBasic.AppCallback
        Get
            Return _AppCallback
        End Get
        Set(value As IAppCallback)
            _AppCallback = value
        End Set
    End Property

    ''' <summary>
    ''' Created once with this control and kept for its whole life.
    ''' </summary>
    Private ReadOnly _MetricsWatcher As New GaldeLio.Common5.Metrics.ViewWatcher(Me)
    Public ReadOnly Property MetricsWatcher As GaldeLio.Common5.Metrics.ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property


    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut

    End Sub

    Public Sub StartTile() Implements IViewTile.StartTile

    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile

    End Sub

    Public Sub StopTile(ByVal unloading As Boolean) Implements IViewTile.StopTile

    End Sub

    ''' <summary>
    ''' Missing XML or a missing setting both give -1, which clears any lock, and the call reports
    ''' success in every case.
    ''' </summary>
    Public Function SetXml(ByVal x As XElement, ByVal layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        If x Is Nothing Then
            LockToStationId = -1
        Else
            LockToStationId = XmlFn.ReadSettingFromXml(Of Integer)(x, "lockToStationId", -1)
        End If
        Return True
    End Function

    Public Function GetXml() As XElement Implements IViewTile.GetXml
        ' Holds only the lock value, in the same form that SetXml reads back.
        Dim x As New XElement(XName.Get("mediaBrowserViewSettings", ""))
        x.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))
        Return x
    End Function


    Public Property DialogMode As Boolean
        Get
            Return GetValue(DialogModeProperty)
        End Get
        Set(value As Boolean)
            SetValue(DialogModeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DialogModeProperty As DependencyProperty = DependencyProperty.Register(
            "DialogMode", GetType(Boolean), GetType(MediaBrowserView), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' WithEvents moves the PropertyChanged handler below to whichever view model is currently
    ''' assigned.
    ''' </summary>
    Dim WithEvents _ViewModel As MediaBrowserViewModel

    Public Property ViewModel As MediaBrowserViewModel
        Get
            Return _ViewModel
        End Get
        Set(ByVal value As MediaBrowserViewModel)
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    Public Event MediaItemLeftDoubleClicked(ByVal item As MediaItemViewModel, ByVal e As EventArgs)
    ''' <summary>
    ''' Bound from the view as the double-click action, and it only re-raises
    ''' MediaItemLeftDoubleClicked with the item and no event args.
    ''' </summary>
    Private ReadOnly _MediaItemLeftDoubleClickedCommand As New Prism.Commands.DelegateCommand(Of MediaItemViewModel)(AddressOf ExecuteMediaItemLeftDoubleClicked)

    Public ReadOnly Property MediaItemLeftDoubleClickedCommand As Prism.Commands.DelegateCommand(Of MediaItemViewModel)
        Get
            Return _MediaItemLeftDoubleClickedCommand
        End Get
    End Property

    Private Sub ExecuteMediaItemLeftDoubleClicked(item As MediaItemViewModel)
        RaiseEvent MediaItemLeftDoubleClicked(item, Nothing)
    End Sub


#End Region


    Private Sub ME_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Uses the thread's culture so that numbers and dates shown through bindings follow
        ' regional settings, not the WPF default.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    Private Sub _ViewModel_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _ViewModel.PropertyChanged
        ' Any change of selection, including one made by BrowseToIdCommand, puts focus back in the
        ' id box so another id can be typed.
        If e.PropertyName = "SelectedMediaId" Then
            MediaIdIntegerUpDown.Focus()
        End If
    End Sub

    Private Sub MediaIdIntegerUpDown_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles MediaIdIntegerUpDown.PreviewKeyDown
        If e.Key = Key.Enter Then
            ' Marking the key handled stops Enter from reaching the up-down control or any default
            ' button.
            e.Handled = True
            If ViewModel Is Nothing = False Then
                With ViewModel
                    ' Pressing Enter on the id that is already selected counts as choosing it,
                    ' while a different id browses to that id instead.
                    If .SelectedMediaId = MediaIdIntegerUpDown.Value Then
                        If DialogMode Then
                            ' Outside dialog mode, Enter on the already selected id does nothing.
                            MediaItemLeftDoubleClickedCommand.Execute(.AllViewModelItems.SelectedItem)
                        End If
                    Else
                        .BrowseToIdCommand.Execute(MediaIdIntegerUpDown.Value)
                    End If
                End With
            End If
        End If

    End Sub

End Class
