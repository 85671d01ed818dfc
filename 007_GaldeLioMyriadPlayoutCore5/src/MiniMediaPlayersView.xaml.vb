' Shows a compact strip of media player and recorder view models taken from the media engine, each
' limited to a configurable index range, as a layout tile. Settings arrive through SetXml and are
' saved by GetXml. StartTile, RestartTile and the engine's players-configuration-updated event all
' rebuild the view models through CreateViewModels, which disposes the old pair first; StopTile
' only disposes them. The station id can be locked, and the lock then wins over any assigned
' station. A jump-to-media command raises SendEventNotification with the clicked player's media id
' and the effective station id.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Converters
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.Logging
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Prism.Commands
Imports System.ComponentModel

Public Class MiniMediaPlayersView
    Implements IViewTileEngine
    Implements IViewTileDatabase
    Implements IViewTileStation
    Implements IViewTileNotification
    Implements INotifyPropertyChanged


#Region " Notify Property Changed "

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Used by the plain CLR properties only; PlayersViewModel, RecordersViewModel, KnobSize and
    ''' RidgeThickness are dependency properties and reach bindings through the WPF property system
    ''' instead.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region


#Region " IController "

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

#Region " IViewTile "

    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return False
        End Get
    End Property

    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

    ''' <summary>
    ''' Raises PropertyChanged only when the value actually changes.
    ''' </summary>
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
        Get
            Return _LayoutEditingActive
        End Get
        Set(value As Boolean)
            If _LayoutEditingActive.Equals(value) Then Exit Property
            _LayoutEditingActive = value
            NotifyPropertyChanged("LayoutEditingActive")
        End Set
    End Property
    Private _LayoutEditingActive As Boolean

#End Region


#Region " IViewTileDatabase "

    Public Property SharedSettings As SharedSettings Implements IViewTileDatabase.SharedSettings
    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
    Public Property CurrentUser As MyriadUser Implements IViewTileDatabase.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Set(ByVal value As MyriadUser)
            ' A change is raised whenever the stored user is Nothing, even if the new value is
            ' also Nothing. Otherwise the user type's Equals decides whether anything changes.
            If (_CurrentUser Is Nothing) OrElse (Not _CurrentUser.Equals(value)) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property
    Private _CurrentUser As MyriadUser

    Public Sub ProcessUserLoggingOut() Implements IViewTileDatabase.ProcessUserLoggingOut
        ' Not used
    End Sub

    ''' <summary>
    ''' Both start and restart do a full rebuild. CreateViewModels exits early while MediaEngine is
    ''' Nothing, so the engine must be assigned before either call produces anything.
    ''' </summary>
    Public Sub StartTile() Implements IViewTile.StartTile
        CreateViewModels()
    End Sub
    Public Sub RestartTile() Implements IViewTile.RestartTile
        CreateViewModels()
    End Sub
    ''' <summary>
    ''' Disposes and clears both view models so that the next CreateViewModels, or a later
    ''' StartTile, begins from an empty state.
    ''' </summary>
    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        If PlayersViewModel IsNot Nothing Then
            PlayersViewModel.Dispose()
            PlayersViewModel = Nothing
        End If

        If RecordersViewModel IsNot Nothing Then
            RecordersViewModel.Dispose()
            RecordersViewModel = Nothing
        End If
    End Sub

    Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return "Players"
        End Get
    End Property

#End Region

    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property
    ''' <summary>
    ''' Created with the view itself when the control is constructed, so it exists before any tile
    ''' lifecycle call.
    ''' </summary>
    Private _MetricsWatcher As New ViewWatcher(Me)

#Region " IViewTileEngine "

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return _MediaEngine
        End Get
        Set(value As MediaEngine)
            ' Because the backing field is WithEvents, assigning a new engine also moves the
            ' configuration-updated handler below onto that engine.
            If (_MediaEngine Is Nothing) OrElse (Not _MediaEngine.Equals(value)) Then
                _MediaEngine = value
                NotifyPropertyChanged("MediaEngine")
            End If
        End Set
    End Property
    Private WithEvents _MediaEngine As MediaEngine
    ''' <summary>
    ''' Keeps the tile in step with the engine when its player set changes. CreateViewModels
    ''' marshals the rebuild through DispatchService.Invoke, so this handler does no thread work
    ''' itself.
    ''' </summary>
    Private Sub _MediaEngine_EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs) Handles _MediaEngine.EngineMediaPlayersConfigurationUpdatedEvent
        CreateViewModels()
    End Sub
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

#End Region


#Region " IViewTileStations "

    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(value As Integer)
            ' A value of 0 or more also pushes the lock into StationId. Setting -1 unlocks but
            ' leaves _StationId holding the last locked value until something assigns StationId
            ' again.
            If _LockToStationId.Equals(value) Then Exit Property
            _LockToStationId = value
            If _LockToStationId >= 0 Then
                Me.StationId = _LockToStationId
            End If
            NotifyPropertyChanged("LockToStationId")
        End Set
    End Property
    Private _LockToStationId As Integer = -1

    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            ' While locked, the getter returns the lock whatever _StationId holds.
            If _LockToStationId >= 0 Then
                Return _LockToStationId
            Else
                Return _StationId
            End If
        End Get
        Set(value As Integer)
            ' The incoming value is replaced only once MyriadDatabase is set. Example: with lock 3
            ' and a database, assigning 5 stores 3. Without a database, 5 is stored, but the
            ' getter still returns 3.
            If (MyriadDatabase IsNot Nothing) AndAlso (_LockToStationId >= 0) Then
                value = _LockToStationId ' Override value
            End If
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property
    Private _StationId As Integer = -1
    ''' <summary>
    ''' Kept separately from the lock; locking does not change this value.
    ''' </summary>
    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
        Set(value As Integer)
            If _AttributesStationId.Equals(value) Then Exit Property
            _AttributesStationId = value
            NotifyPropertyChanged("AttributesStationId")
        End Set
    End Property
    Private _AttributesStationId As Integer

#End Region


#Region " IViewTileNotification "
    Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification
    Public ReadOnly Property EventSubscriber As EventSubscriber Implements IViewTileNotification.EventSubscriber
        Get
            Return _EventSubscriber
        End Get
    End Property
    Private WithEvents _EventSubscriber As New EventSubscriber
#End Region


    ''' <summary>
    ''' Player and recorder ranges are 1-based. Zero or -1 means unset: CreateViewModels then starts
    ''' at 1 and ends at the device count.
    ''' </summary>
    Private _FirstPlayerIndex As Integer = -1
    Private _LastPlayerIndex As Integer = -1
    Private _ShowPlayers As Boolean = True
    Private _FirstRecorderIndex As Integer = -1
    Private _LastRecorderIndex As Integer = -1
    Private _ShowRecorders As Boolean = True

    ''' <summary>
    ''' A missing element resets everything to defaults, and the method always returns True. New
    ''' indices are only stored here; they take effect at the next CreateViewModels call (start,
    ''' restart or engine update), not immediately.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        If x Is Nothing Then
            LockToStationId = -1
            _FirstPlayerIndex = -1
            _LastPlayerIndex = -1
            _FirstRecorderIndex = -1
            _LastRecorderIndex = -1
            ShowPlayers = True
            ShowRecorders = True
            LockToStationId = -1
            ' Gives 25 as the knob size when no settings exist, which overrides the dependency
            ' property's registered default of 20.
            KnobSize = 25
            RidgeThickness = 1
            Orientation = Orientation.Horizontal
        Else
            ' Assigned through the property, so a non-negative lock also updates StationId
            ' straight away.
            LockToStationId = XmlFn.ReadSettingFromXml(Of Integer)(x, "lockToStationId", -1)
            ShowPlayers = XmlFn.ReadXmlValue(Of Boolean)(x, "showPlayers", True)
            _FirstPlayerIndex = XmlFn.ReadXmlValue(Of Integer)(x, "firstPlayerIndex", -1)
            _LastPlayerIndex = XmlFn.ReadXmlValue(Of Integer)(x, "lastPlayerIndex", -1)
            ShowRecorders = XmlFn.ReadXmlValue(Of Boolean)(x, "showRecorders", True)
            _FirstRecorderIndex = XmlFn.ReadXmlValue(Of Integer)(x, "firstRecorderIndex", -1)
            _LastRecorderIndex = XmlFn.ReadXmlValue(Of Integer)(x, "lastRecorderIndex", -1)
            KnobSize = XmlFn.ReadXmlValue(Of Double)(x, "knobSize", 25)
            RidgeThickness = XmlFn.ReadXmlValue(Of Double)(x, "ridgeThickness", 1)
            Orientation = XmlFn.ReadXmlValue(Of Orientation)(x, "orientation", Orientation.Horizontal)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Index values of 0 or below become Nothing, and XElement skips Nothing content. On reload the
    ''' missing element reads back as -1, which has the same meaning. The lock is always written,
    ''' even when it is -1.
    ''' </summary>
    Public Function GetXml() As XElement Implements IViewTile.GetXml
        Dim x As New XElement(XName.Get("miniMediaPlayersViewSettings", ""), _
                XmlFn.ToXElement(LockToStationId, "lockToStationId"), _
                XmlFn.ToXElement(_ShowPlayers, "showPlayers"), _
                If(_FirstPlayerIndex <= 0, Nothing, XmlFn.ToXElement(_FirstPlayerIndex, "firstPlayerIndex")), _
                If(_LastPlayerIndex <= 0, Nothing, XmlFn.ToXElement(_LastPlayerIndex, "lastPlayerIndex")), _
                XmlFn.ToXElement(_ShowRecorders, "showRecorders"), _
                If(_FirstRecorderIndex <= 0, Nothing, XmlFn.ToXElement(_FirstRecorderIndex, "firstRecorderIndex")), _
                If(_LastRecorderIndex <= 0, Nothing, XmlFn.ToXElement(_LastRecorderIndex, "lastRecorderIndex")), _
                XmlFn.ToXElement(KnobSize, "knobSize"), _
                XmlFn.ToXElement(RidgeThickness, "ridgeThickness"), _
                New XElement("orientation", _Orientation.ToString))
        Return x
    End Function

    ''' <summary>
    ''' CreateViewModels builds both lists whatever this flag holds; the setter only raises
    ''' PropertyChanged for bindings to act on.
    ''' </summary>
    Public Property ShowPlayers As Boolean
        Get
            Return _ShowPlayers
        End Get
        Set(value As Boolean)
            If _ShowPlayers.Equals(value) Then Exit Property
            _ShowPlayers = value
            NotifyPropertyChanged("ShowPlayers")
        End Set
    End Property
    Public Property ShowRecorders As Boolean
        Get
            Return _ShowRecorders
        End Get
        Set(value As Boolean)
            If _ShowRecorders.Equals(value) Then Exit Property
            _ShowRecorders = value
            NotifyPropertyChanged("ShowRecorders")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Runs through DispatchService.Invoke because the two view model properties are dependency
    ''' properties, and a WPF DependencyObject may only be changed on its own dispatcher thread. The
    ''' old view models are disposed before the new ones are built, so at no point are two live sets
    ''' held.
    ''' </summary>
    Private Sub CreateViewModels()
        If Me.MediaEngine Is Nothing Then Exit Sub

        DispatchService.Invoke(
            Sub()
                If Me.PlayersViewModel IsNot Nothing Then
                    PlayersViewModel.Dispose()
                    Me.PlayersViewModel = Nothing
                End If

                If Me.RecordersViewModel IsNot Nothing Then
                    RecordersViewModel.Dispose()
                    Me.RecordersViewModel = Nothing
                End If

                With MediaEngine

                    With .MediaPlayers
                        ' Worked example with 8 players: both unset gives first 1 and last Max(8,
                        ' 1) = 8, so all eight are shown. With first 10 and last unset, last
                        ' becomes Max(8, 10) = 10, so last never falls below first before both are
                        ' passed to ModGeneral.ToRange with bounds 1 and 8.
                        Dim first As Integer = _FirstPlayerIndex
                        Dim last As Integer = _LastPlayerIndex
                        If first <= 0 Then
                            first = 1
                        End If
                        If last <= 0 Then
                            last = ModGeneral.Max(.NumberPlayers, first)
                        End If

                        Dim newPlayers As New MediaPlayersViewModel
                        ' With no players, the loop is skipped, but an empty view model is still
                        ' assigned, so bindings show an empty list rather than the previous one.
                        If .NumberPlayers > 0 Then
                            For index As Integer = ModGeneral.ToRange(first, 1, .NumberPlayers) To ModGeneral.ToRange(last, 1, .NumberPlayers)
                                ' Players is indexed here from 1 to NumberPlayers, matching the
                                ' ranges built above.
                                Dim playerViewModel As MediaPlayerViewModel = New MediaPlayerViewModel(.Players(index), MyriadDatabase)
                                newPlayers.Players.Add(playerViewModel)
                            Next
                        End If
                        ' Assign collection to property so subscribers detect and bind.
                        Me.PlayersViewModel = newPlayers
                    End With

                    With .MediaRecorders
                        ' Same defaulting as for players, using Devices.Count as the upper bound.
                        Dim first As Integer = _FirstRecorderIndex
                        Dim last As Integer = _LastRecorderIndex
                        If first <= 0 Then
                            first = 1
                        End If
                        If last <= 0 Then
                            last = ModGeneral.Max(.Devices.Count, first)
                        End If

                        Dim newRecorders As New MediaRecordersViewModel
                        If .Devices.Count > 0 Then
                            For index As Integer = ModGeneral.ToRange(first, 1, .Devices.Count) To ModGeneral.ToRange(last, 1, .Devices.Count)
                                ' Every device in the chosen range must be a MediaRecorderAudio;
                                ' otherwise CType throws InvalidCastException and the rebuild
                                ' stops partway.
                                Dim recorderViewModel As MediaRecorderViewModel = New MediaRecorderViewModel(CType(.Devices(index), MediaRecorderAudio), Me.MyriadDatabase)
                                newRecorders.Recorders.Add(recorderViewModel)
                            Next
                        End If
                        ' Assign collection to property so subscribers detect and bind.
                        Me.RecordersViewModel = newRecorders
                    End With

                End With

            End Sub)

    End Sub

#Region " Players "

    Public Property PlayersViewModel As MediaPlayersViewModel
        Get
            Return Me.GetValue(PlayersViewModelProperty)
        End Get
        Set(value As MediaPlayersViewModel)
            Me.SetValue(PlayersViewModelProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered without a change callback, so replacing the value runs no code in this class;
    ''' bound elements pick up the new instance through the dependency property system.
    ''' </summary>
    Public Shared ReadOnly PlayersViewModelProperty As DependencyProperty = _
        DependencyProperty.Register( _
            "PlayersViewModel", _
            GetType(MediaPlayersViewModel), _
            GetType(MiniMediaPlayersView), _
            New PropertyMetadata(Nothing)) ' Dont notify.

#End Region

#Region " Recorders "

    Public Property RecordersViewModel As MediaRecordersViewModel
        Get
            Return Me.GetValue(RecordersViewModelProperty)
        End Get
        Set(value As MediaRecordersViewModel)
            Me.SetValue(RecordersViewModelProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered the same way as PlayersViewModel, with no callback on change.
    ''' </summary>
    Public Shared ReadOnly RecordersViewModelProperty As DependencyProperty = _
        DependencyProperty.Register( _
            "RecordersViewModel", _
            GetType(MediaRecordersViewModel), _
            GetType(MiniMediaPlayersView), _
            New PropertyMetadata(Nothing)) ' Dont notify.

#End Region

    ''' <summary>
    ''' Unlike KnobSize and RidgeThickness, this is a plain field-backed property that notifies
    ''' through PropertyChanged.
    ''' </summary>
    Public Property Orientation As Orientation
        Get
            Return _Orientation
        End Get
        Set(value As Orientation)
            If _Orientation.Equals(value) Then Exit Property
            _Orientation = value
            NotifyPropertyChanged("Orientation")
        End Set
    End Property
    Private _Orientation As Orientation = Orientation.Horizontal

    Public Property KnobSize As Double
        Get
            Return Me.GetValue(KnobSizeProperty)
        End Get
        Set(value As Double)
            Me.SetValue(KnobSizeProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The registered default of 20 applies only until SetXml runs, since SetXml always assigns a
    ''' knob size.
    ''' </summary>
    Public Shared ReadOnly KnobSizeProperty As DependencyProperty =
        DependencyProperty.Register(
            "KnobSize",
            GetType(Double),
            GetType(MiniMediaPlayersView),
            New PropertyMetadata(20.0R)) ' Dont notify.

    Public Property RidgeThickness As Double
        Get
            Return Me.GetValue(RidgeThicknessProperty)
        End Get
        Set(value As Double)
            Me.SetValue(RidgeThicknessProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' SetXml also always assigns this value, defaulting to 1 in both places.
    ''' </summary>
    Public Shared ReadOnly RidgeThicknessProperty As DependencyProperty =
        DependencyProperty.Register(
            "RidgeThickness",
            GetType(Double),
            GetType(MiniMediaPlayersView),
            New PropertyMetadata(1.0R)) ' Dont notify.

    Public ReadOnly Property RequestJumpToMediaItemCommand As DelegateCommand(Of Object)
        Get
            Return _RequestJumpToMediaItemCommand
        End Get
    End Property
    ''' <summary>
    ''' Built once per view, with both delegates bound to this instance's methods.
    ''' </summary>
    Private _RequestJumpToMediaItemCommand As New DelegateCommand(Of Object)(AddressOf ExecuteRequestJumpToMediaItem, AddressOf CanExecuteRequestJumpToMediaItem)
    ''' <summary>
    ''' The command is enabled only for a MiniMediaPlayerView whose MediaPlayer exists and has a
    ''' non-zero MediaId, since zero is treated as nothing loaded.
    ''' </summary>
    Private Function CanExecuteRequestJumpToMediaItem(item As Object) As Boolean
        If item Is Nothing Then Return False
        Dim mediaPlayerView As MiniMediaPlayerView = TryCast(item, MiniMediaPlayerView)
        If mediaPlayerView Is Nothing Then Return False
        Return If(mediaPlayerView.MediaPlayer Is Nothing, False, Not mediaPlayerView.MediaPlayer.MediaId = 0)
    End Function
    ''' <summary>
    ''' Repeats the CanExecute test on entry, so a direct call with an unsuitable item does nothing.
    ''' </summary>
    Private Sub ExecuteRequestJumpToMediaItem(item As Object)
        If Not CanExecuteRequestJumpToMediaItem(item) Then Exit Sub
        Dim mediaId As Integer = 0
        Dim mediaPlayerView As MiniMediaPlayerView = TryCast(item, MiniMediaPlayerView)
        If mediaPlayerView Is Nothing Then Exit Sub
        If mediaPlayerView.MediaPlayer Is Nothing Then Exit Sub
        mediaId = mediaPlayerView.MediaPlayer.MediaId
        If mediaId = 0 Then Exit Sub
        ' Uses the effective StationId, so the lock wins. Example: with lock 2 and media id 1234,
        ' a JumpToMediaIdRequestNotificationMessage(1234, 2) is sent, tagged as coming from
        ' MediaPlayers.
        RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.MediaPlayers, New JumpToMediaIdRequestNotificationMessage(mediaId, Me.StationId)))
    End Sub
End Class
