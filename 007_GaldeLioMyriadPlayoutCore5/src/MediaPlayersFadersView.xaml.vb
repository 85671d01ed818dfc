' Shows faders for a chosen range of the media engine's players as a tile, using a
' MediaPlayersViewModel built from those players. The host sets MediaEngine and loads settings
' through SetXml. StartTile, RestartTile and the engine's players-configuration-updated event then
' rebuild PlayersViewModel on the dispatcher, and StopTile disposes it. A station lock, when set,
' overrides the selected station. Layout settings are kept in dependency properties and in
' Orientation, and they round-trip through GetXml and SetXml.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Public Class MediaPlayersFadersView
    Implements IViewTileEngine, IViewTileDatabase, IViewTileStation, IViewTileNotification, INotifyPropertyChanged

#Region "IViewTile"
    Public ReadOnly Property HasRibbon() As Boolean Implements IViewTile.HasRibbon
        Get
            Return False
        End Get
    End Property

    Public Property IsRibbonMinimised() As Boolean Implements IViewTile.IsRibbonMinimised

    Private _LayoutEditingActive As Boolean

    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
        Get
            Return _LayoutEditingActive
        End Get
        Set(Value As Boolean)
            ' Returning early on an unchanged value keeps bindings from getting redundant
            ' PropertyChanged events.
            If _LayoutEditingActive.Equals(Value) Then
                Return
            End If
            _LayoutEditingActive = Value
            NotifyPropertyChanged("LayoutEditingActive")
        End Set
    End Property

    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase

    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

    Private _CurrentUser As MyriadUser

    Public Property CurrentUser As MyriadUser Implements IViewTileDatabase.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(value As MyriadUser)
            ' When the current user is Nothing, assigning Nothing again still raises a
            ' notification, because the equality check needs a non-Nothing current value.
            If _CurrentUser IsNot Nothing AndAlso _CurrentUser.Equals(value) Then
                Return
            End If
            _CurrentUser = value
            NotifyPropertyChanged("CurrentUser")
        End Set
    End Property

    Public Sub ProcessUserLoggingOut() Implements IViewTileDatabase.ProcessUserLoggingOut
    End Sub

    Public ReadOnly Property TileTitle As String Implements IViewTileDatabase.TileTitle
        Get
            Return "PlayerFaders"
        End Get
    End Property

    Public ReadOnly Property MetricsWatcher As GaldeLio.Common5.Metrics.ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the view models only when an engine is already assigned; otherwise CreateViewModels
    ''' returns without doing anything.
    ''' </summary>
    Public Sub StartTile() Implements IViewTile.StartTile
        CreateViewModels()
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        CreateViewModels()
    End Sub

    ''' <summary>
    ''' Disposes the view model and clears it so the view binds to nothing; the unloading flag is
    ''' not consulted.
    ''' </summary>
    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        If PlayersViewModel IsNot Nothing Then
            PlayersViewModel.Dispose()
            PlayersViewModel = Nothing
        End If
    End Sub

    Private _MetricsWatcher As New GaldeLio.Common5.Metrics.ViewWatcher(Me)

#End Region

    ''' <summary>
    ''' Declared WithEvents so the configuration-updated handler follows whichever engine is
    ''' assigned and is detached from the previous one on reassignment.
    ''' </summary>
    Private WithEvents _MediaEngine As MediaEngine

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return _MediaEngine
        End Get
        Set(Value As MediaEngine)
            ' Setting the engine only stores it and notifies; the players shown change only after
            ' StartTile, RestartTile or a configuration-updated event.
            If _MediaEngine IsNot Nothing AndAlso _MediaEngine.Equals(Value) Then
                Return
            End If
            _MediaEngine = Value
            NotifyPropertyChanged("MediaEngine")
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the player list whenever the engine's player configuration changes, so added or
    ''' removed players are reflected.
    ''' </summary>
    Private Sub _MediaEngine_EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs) Handles _MediaEngine.EngineMediaPlayersConfigurationUpdatedEvent
        CreateViewModels()
    End Sub

    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    ''' <summary>
    ''' -1 means no lock; zero or more pins the tile to that station.
    ''' </summary>
    Private _LockToStationId As Integer = -1

    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set
            If _LockToStationId.Equals(Value) Then
                Return
            End If
            _LockToStationId = Value
            ' A new lock is pushed into StationId. Clearing the lock to -1 leaves _StationId at
            ' the last locked value.
            If _LockToStationId >= 0 Then
                StationId = _LockToStationId
            End If
            NotifyPropertyChanged("LockToStationId")
        End Set
    End Property

    Private _StationId As Integer = -1

    Public Property StationId() As Integer Implements IViewTileStation.StationId
        Get
            ' While locked, the getter returns the lock whatever _StationId holds.
            If _LockToStationId < 0 Then
                Return _StationId
            Else
                Return _LockToStationId
            End If
        End Get
        Set
            ' Incoming values are forced to the lock only when a database is assigned. For
            ' example, with lock 3 and no database, setting 5 stores 5 but StationId still reads
            ' 3, and it reads 5 once the lock is cleared.
            If MyriadDatabase IsNot Nothing Then
                If _LockToStationId >= 0 Then
                    Value = _LockToStationId
                End If
            End If
            If _StationId.Equals(Value) Then
                Return
            End If
            _StationId = Value
            NotifyPropertyChanged("StationId")
        End Set
    End Property

    Private _AttributesStationId As Integer

    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
        Set
            If _AttributesStationId.Equals(Value) Then
                Return
            End If
            _AttributesStationId = Value
            NotifyPropertyChanged("AttributesStationId")
        End Set
    End Property

    Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification

    ''' <summary>
    ''' Created with the instance and exposed read-only, so it is never replaced.
    ''' </summary>
    Private WithEvents _EventSubscriber As EventSubscriber = New EventSubscriber

    Public ReadOnly Property EventSubscriber As EventSubscriber Implements IViewTileNotification.EventSubscriber
        Get
            Return _EventSubscriber
        End Get
    End Property

    ''' <summary>
    ''' Player bounds are 1-based; zero or negative means unset, and CreateViewModels then falls
    ''' back to the first or last player.
    ''' </summary>
    Private _FirstPlayerIndex As Integer = -1
    Private _LastPlayerIndex As Integer = -1

    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        ' A missing settings element restores the defaults; resetting the lock to -1 leaves
        ' StationId unchanged.
        If x Is Nothing Then
            LockToStationId = -1
            _FirstPlayerIndex = -1
            _LastPlayerIndex = -1
            Orientation = Orientation.Horizontal
            ShowCaptions = True
            KnobSize = 40
            RidgeThickness = 1
        Else
            ' The lock is read first through its property, so a locked station is applied to
            ' StationId straight away.
            LockToStationId = XmlFn.ReadSettingFromXml(Of Integer)(x, "lockToStationId", -1)
            _FirstPlayerIndex = XmlFn.ReadXmlValue(x, "firstPlayerIndex", -1)
            _LastPlayerIndex = XmlFn.ReadXmlValue(x, "lastPlayerIndex", -1)
            KnobSize = XmlFn.ReadXmlValue(x, "knobSize", 40.0)
            RidgeThickness = XmlFn.ReadXmlValue(x, "ridgeThickness", 1.0)
            Orientation = XmlFn.ReadXmlValue(x, "orientation", Orientation.Horizontal)
            ShowCaptions = XmlFn.ReadXmlValue(x, "showCaptions", True)
        End If
        Return True
    End Function

    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim x = New XElement(XName.Get("mediaPlayersFadersViewSettings", ""))
        x.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))
        ' Unset bounds are written as no element. SetXml reads a missing element as -1, which
        ' CreateViewModels treats the same way as zero.
        x.Add(If(_FirstPlayerIndex <= 0, Nothing, XmlFn.ToXElement(_FirstPlayerIndex, "firstPlayerIndex")))
        x.Add(If(_LastPlayerIndex <= 0, Nothing, XmlFn.ToXElement(_LastPlayerIndex, "lastPlayerIndex")))
        x.Add(XmlFn.ToXElement(KnobSize, "knobSize"))
        x.Add(XmlFn.ToXElement(RidgeThickness, "ridgeThickness"))
        x.Add(XmlFn.ToXElement(ShowCaptions, "showCaptions"))
        ' Orientation is written as its enum name, through ToString, rather than through
        ' XmlFn.ToXElement.
        x.Add(New XElement(XName.Get("orientation", ""), _Orientation.ToString))
        Return x
    End Function

    ''' <summary>
    ''' Must run after MediaEngine is set, because with no engine it returns without touching the
    ''' current view model.
    ''' </summary>
    Private Sub CreateViewModels()
        If _MediaEngine Is Nothing Then
            Exit Sub
        End If
        ' Runs through DispatchService because PlayersViewModel is a dependency property that is
        ' set from here, and the configuration event that triggers a rebuild may arrive from the
        ' engine.
        DispatchService.Invoke(Sub()
                                   ' The old view model is disposed before the new one is built,
                                   ' so two sets of player view models are never alive together.
                                   If PlayersViewModel IsNot Nothing Then
                                       PlayersViewModel.Dispose()
                                       PlayersViewModel = Nothing
                                   End If
                                   With _MediaEngine.MediaPlayers
                                       Dim f As Integer = _FirstPlayerIndex
                                       Dim l As Integer = _LastPlayerIndex
                                       ' An unset first bound becomes 1, and an unset last bound
                                       ' becomes the larger of NumberPlayers and the first bound.
                                       ' For example, with both unset and 4 players, the range is
                                       ' 1 to 4.
                                       If f <= 0 Then
                                           f = 1
                                       End If
                                       If l <= 0 Then
                                           l = ModGeneral.Max(.NumberPlayers, f)
                                       End If
                                       ' The list is filled before it is assigned, so bindings see
                                       ' the finished set in one property change.
                                       Dim newViewModel As New MediaPlayersViewModel
                                       ' With zero players an empty view model is still assigned,
                                       ' which clears the faders. Both bounds go through ToRange
                                       ' against 1..NumberPlayers, and players are addressed from
                                       ' index 1.
                                       If .NumberPlayers > 0 Then
                                           For n = ModGeneral.ToRange(f, 1, .NumberPlayers) To ModGeneral.ToRange(l, 1, .NumberPlayers)
                                               Dim p As New MediaPlayerViewModel(.Players(n), MyriadDatabase)
                                               newViewModel.Players.Add(p)
                                           Next
                                       End If
                                       PlayersViewModel = newViewModel
                                   End With
                               End Sub)
    End Sub

    ''' <summary>
    ''' Registered as a dependency property so XAML can bind to it; it defaults to Nothing until the
    ''' first rebuild.
    ''' </summary>
    Public Shared ReadOnly PlayersViewModelProperty As DependencyProperty = DependencyProperty.Register("PlayersViewModel", GetType(MediaPlayersViewModel), GetType(MediaPlayersFadersView), New PropertyMetadata(Nothing))
    Public Property PlayersViewModel As MediaPlayersViewModel
        Get
            Return Me.GetValue(PlayersViewModelProperty)
        End Get
        Set(ByVal value As MediaPlayersViewModel)
            Me.SetValue(PlayersViewModelProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Orientation is a plain property with manual notification, unlike the dependency properties
    ''' below; its default matches the one in SetXml.
    ''' </summary>
    Private _Orientation As System.Windows.Controls.Orientation = Orientation.Horizontal
    Public Property Orientation As System.Windows.Controls.Orientation
        Get
            Return _Orientation
        End Get
        Set(value As System.Windows.Controls.Orientation)
            If _Orientation = value Then Exit Property
            _Orientation = value
            NotifyPropertyChanged("Orientation")
        End Set
    End Property

    ''' <summary>
    ''' The default of 40 matches the value SetXml uses when settings are missing.
    ''' </summary>
    Public Shared ReadOnly KnobSizeProperty As DependencyProperty = DependencyProperty.Register("KnobSize", GetType(Double), GetType(MediaPlayersFadersView), New PropertyMetadata(40.0))
    Public Property KnobSize As Double
        Get
            Return Me.GetValue(KnobSizeProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(KnobSizeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default of 1.0 matches the SetXml fallback for ridgeThickness.
    ''' </summary>
    Public Shared ReadOnly RidgeThicknessProperty As DependencyProperty = DependencyProperty.Register("RidgeThickness", GetType(Double), GetType(MediaPlayersFadersView), New PropertyMetadata(1.0))
    Public Property RidgeThickness As Double
        Get
            Return Me.GetValue(RidgeThicknessProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(RidgeThicknessProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Captions are shown by default, as they are in SetXml.
    ''' </summary>
    Public Shared ReadOnly ShowCaptionsProperty As DependencyProperty = DependencyProperty.Register("ShowCaptions", GetType(Boolean), GetType(MediaPlayersFadersView), New PropertyMetadata(True))
    Public Property ShowCaptions As Boolean
        Get
            Return Me.GetValue(ShowCaptionsProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(ShowCaptionsProperty, value)
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Used only for the plain properties; the dependency properties rely on WPF's own change
    ''' tracking.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
End Class
