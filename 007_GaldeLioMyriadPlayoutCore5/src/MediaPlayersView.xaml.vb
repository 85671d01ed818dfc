' Hosts a tile that shows one panel for each engine media player and each recorder, limited to
' optional saved index ranges. StartTile, RestartTile and the engine's players-configuration event
' all rebuild the two view models through CreateViewModels, and StopTile disposes them. Index
' ranges, visibility and sizing round-trip through SetXml and GetXml, but the ranges are read only
' during a rebuild, so SetXml must come before StartTile or be followed by RestartTile. A jump
' command turns a chosen player's media id into a notification tagged with the effective station.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GongSolutions.WPF.DragDrop
Imports Prism.Commands
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit

Public Class MediaPlayersView

	Implements INotifyPropertyChanged
	Implements IViewTileEngine
	Implements IViewTileDatabase
	Implements IViewTileStation
	Implements IViewTileNotification

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Raises PropertyChanged at once on the calling thread; the setters below call it only when
	''' the stored value actually changes.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
		Get
			Return False
		End Get
	End Property

	Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

	Private _LayoutEditingActive As Boolean
	Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
		Get
			Return _LayoutEditingActive
		End Get
		Set(Value As Boolean)
			If (_LayoutEditingActive.Equals(Value) = False) Then
				_LayoutEditingActive = Value
				NotifyPropertyChanged("LayoutEditingActive")
			End If
		End Set
	End Property

	Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
	Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
	Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

	Private _CurrentUser As MyriadUser
	Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
		Get
			Return _CurrentUser
		End Get
		Set(value As MyriadUser)
			' A stored Nothing always counts as a change, so assigning Nothing over Nothing still
			' raises CurrentUser.
			If (_CurrentUser Is Nothing) OrElse (_CurrentUser.Equals(value) = False) Then
				_CurrentUser = value
				NotifyPropertyChanged("CurrentUser")
			End If
		End Set
	End Property

#Region "For Sharing across a account boundary - to avoid vulnerability"
	''' <summary>
	''' Does nothing on logout; the tile holds no per-user state of its own to clear.
	''' </summary>
	Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut

	End Sub
#End Region

	Public ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
		Get
			Return "Players"
		End Get
	End Property

#Region "Metrics related"
	Private _MetricsWatcher As New ViewWatcher(Me)
	Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
		Get
			Return _MetricsWatcher
		End Get
	End Property
#End Region

	'Engine access object
	Private WithEvents _MediaEngine As MediaEngine

	''' <summary>
	''' Assigning the WithEvents field moves the configuration-updated handler from the old engine
	''' to the new one. The setter itself does not rebuild the view models.
	''' </summary>
	Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
		Get
			Return _MediaEngine
		End Get
		Set(Value As MediaEngine)
			If (_MediaEngine Is Nothing) OrElse (_MediaEngine.Equals(Value) = False) Then
				_MediaEngine = Value
				NotifyPropertyChanged("MediaEngine")
			End If
		End Set
	End Property

	''' <summary>
	''' Any change to the engine's player configuration discards and recreates both view models, so
	''' player counts and references are re-read.
	''' </summary>
	Private Sub _MediaEngine_EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs) Handles _MediaEngine.EngineMediaPlayersConfigurationUpdatedEvent
		CreateViewModels()
	End Sub

	Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

	Private _LockToStationId As Integer = -1
	Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
		Get
			Return (_LockToStationId)
		End Get
		Set(Value As Integer)
			' Setting a lock of zero or more also pushes it into StationId. Setting it back to -1
			' leaves StationId at whatever _StationId last held.
			If (_LockToStationId.Equals(Value) = False) Then
				_LockToStationId = Value

				If (_LockToStationId >= 0) Then
					StationId = _LockToStationId
				End If

				NotifyPropertyChanged("LockToStationId")
			End If
		End Set
	End Property

	Private _StationId As Integer = -1
	Public Property StationId As Integer Implements IViewTileStation.StationId
		Get
			' A lock of zero or more always wins over the stored value, whatever was assigned.
			If (_LockToStationId >= 0) Then
				Return (_LockToStationId)
			End If

			Return (_StationId)
		End Get
		Set(Value As Integer)
			' The stored value is forced to the lock only once a database is present. Example:
			' with lock 2 and no database, assigning 5 stores 5, but the getter still returns 2.
			If (MyriadDatabase IsNot Nothing) AndAlso
				(_LockToStationId >= 0) Then
				Value = _LockToStationId
			End If

			If (_StationId.Equals(Value) = False) Then
				_StationId = Value
				NotifyPropertyChanged("StationId")
			End If
		End Set
	End Property

	Private _AttributesStationId As Integer
	Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
		Get
			Return _AttributesStationId
		End Get
		Set(value As Integer)
			If (_AttributesStationId.Equals(value) = False) Then
				_AttributesStationId = value
				NotifyPropertyChanged("AttributesStationId")
			End If
		End Set
	End Property

	Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification

	Private WithEvents _EventSubscriber As New EventSubscriber

	Public ReadOnly Property EventSubscriber As EventSubscriber Implements IViewTileNotification.EventSubscriber
		Get
			Return _EventSubscriber
		End Get
	End Property

	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()
	End Sub

	''' <summary>
	''' Does nothing until a MediaEngine has been assigned, because CreateViewModels exits early
	''' when there is no engine.
	''' </summary>
	Public Sub StartTile() Implements IViewTile.StartTile
		CreateViewModels()
	End Sub

	Public Sub RestartTile() Implements IViewTile.RestartTile
		CreateViewModels()
	End Sub

	''' <summary>
	''' Disposes both view models and clears the bound properties, so the view shows no panels until
	''' the next rebuild.
	''' </summary>
	Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
		If (PlayersViewModel IsNot Nothing) Then
			PlayersViewModel.Dispose()
			PlayersViewModel = Nothing
		End If

		If (RecordersViewModel IsNot Nothing) Then
			RecordersViewModel.Dispose()
			RecordersViewModel = Nothing
		End If
	End Sub

	''' <summary>
	''' Always returns True. A missing element resets every setting to the same defaults as the
	''' field and dependency-property initialisers.
	''' </summary>
	Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml

		If (x Is Nothing) Then
			LockToStationId = -1
			_FirstPlayerIndex = -1
			_LastPlayerIndex = -1

			_FirstRecorderIndex = -1
			_LastRecorderIndex = -1

			ShowPlayers = True
			ShowRecorders = True
			KnobSize = 25
			RidgeThickness = 1
			Orientation = System.Windows.Controls.Orientation.Horizontal

		Else

			' The lock goes through its property so a valid station id is also copied into
			' StationId.
			LockToStationId = ReadSettingFromXml(x, "lockToStationId", -1)

			'Players
			ShowPlayers = ReadXmlValue(x, "showPlayers", True)
			' Index fields are written directly and raise no notification; they only matter on the
			' next CreateViewModels.
			_FirstPlayerIndex = ReadXmlValue(x, "firstPlayerIndex", -1)
			_LastPlayerIndex = ReadXmlValue(x, "lastPlayerIndex", -1)

			'Recorders
			ShowRecorders = ReadXmlValue(x, "showRecorders", True)
			_FirstRecorderIndex = ReadXmlValue(x, "firstRecorderIndex", -1)
			_LastRecorderIndex = ReadXmlValue(x, "lastRecorderIndex", -1)

			'Common
			KnobSize = ReadXmlValue(x, "knobSize", 25.0)
			RidgeThickness = ReadXmlValue(x, "ridgeThickness", 1.0)
			Orientation = ReadXmlValue(x, "orientation", System.Windows.Controls.Orientation.Horizontal)

		End If

		Return (True)
	End Function

	Public Function GetXml() As XElement Implements IViewTile.GetXml
		Dim x As New XElement("mediaPlayersViewSettings")

		x.Add(ToXElement(LockToStationId, "lockToStationId"))

		x.Add(ToXElement(_ShowPlayers, "showPlayers"))

		' Indexes of zero or below are left out of the XML. On reload they come back as -1, which
		' CreateViewModels treats the same way, as "no bound".
		x.Add(If(_FirstPlayerIndex <= 0,
				 Nothing,
				 ToXElement(_FirstPlayerIndex, "firstPlayerIndex")))

		x.Add(If(_LastPlayerIndex <= 0,
				 Nothing,
				 ToXElement(_LastPlayerIndex, "lastPlayerIndex")))

		x.Add(ToXElement(_ShowRecorders, "showRecorders"))

		x.Add(If(_FirstRecorderIndex <= 0,
				 Nothing,
				 ToXElement(_FirstRecorderIndex, "firstRecorderIndex")))

		x.Add(If(_LastRecorderIndex <= 0,
				 Nothing,
				 ToXElement(_LastRecorderIndex, "lastRecorderIndex")))

		x.Add(ToXElement(KnobSize, "knobSize"))

		x.Add(ToXElement(RidgeThickness, "ridgeThickness"))

		' Orientation is stored as the enum name rather than through ToXElement, and ReadXmlValue
		' reads it back with Horizontal as the fallback.
		x.Add(New XElement("orientation", _Orientation.ToString))

		Return (x)
	End Function

#Region "General Settings"
	Private _FirstPlayerIndex As Integer = -1
	Private _LastPlayerIndex As Integer = -1
	Private _ShowPlayers As Boolean = True

	Public Property ShowPlayers As Boolean
		Get
			Return _ShowPlayers
		End Get
		Set(value As Boolean)
			If (_ShowPlayers.Equals(value) = False) Then
				_ShowPlayers = value
				NotifyPropertyChanged("ShowPlayers")
			End If
		End Set
	End Property

	Private _FirstRecorderIndex As Integer = -1
	Private _LastRecorderIndex As Integer = -1
	Private _ShowRecorders As Boolean = True
	Public Property ShowRecorders As Boolean
		Get
			Return _ShowRecorders
		End Get
		Set(value As Boolean)
			If (_ShowRecorders.Equals(value) = False) Then
				_ShowRecorders = value
				NotifyPropertyChanged("ShowRecorders")
			End If
		End Set
	End Property

#End Region

#Region "Player View Models"
	''' <summary>
	''' Rebuilds the player and recorder view models from the engine using the saved index ranges.
	''' With no engine it exits and leaves any existing view models in place.
	''' </summary>
	Private Sub CreateViewModels()
		If (_MediaEngine Is Nothing) Then
			Exit Sub
		End If

		' The whole dispose-and-rebuild is passed to DispatchService.Invoke as one delegate.
		' PlayersViewModel and RecordersViewModel are dependency properties, which WPF lets only
		' the owning thread set.
		DispatchService.Invoke(
			Sub()
				If (PlayersViewModel IsNot Nothing) Then
					PlayersViewModel.Dispose()
					PlayersViewModel = Nothing
				End If

				If (RecordersViewModel IsNot Nothing) Then
					RecordersViewModel.Dispose()
					RecordersViewModel = Nothing
				End If

				With _MediaEngine
					'Players
					Dim firstPlayerIndex As Integer = _FirstPlayerIndex
					Dim lastPlayerIndex As Integer = _LastPlayerIndex

					With .MediaPlayers
						' A missing start index becomes 1. A missing end index becomes the larger
						' of the count and the start. Example: with 4 players and nothing saved,
						' the range is 1 to 4. With start 3 saved and 2 players, the end becomes
						' Max(2, 3) = 3 before ToRange.
						If (firstPlayerIndex <= 0) Then firstPlayerIndex = 1
						If (lastPlayerIndex <= 0) Then lastPlayerIndex = Max(.NumberPlayers, firstPlayerIndex)

						Dim mediaPlayersViewModel As New MediaPlayersViewModel

						' With zero players, no slots are made but an empty view model is still
						' assigned, so the bound panel shows nothing.
						If .NumberPlayers > 0 Then
							'Create view model slots
							For k = ToRange(firstPlayerIndex, 1, .NumberPlayers) To ToRange(lastPlayerIndex, 1, .NumberPlayers)
								' Each slot wraps one engine player and gets the shared database
								' reference.
								Dim mediaPlayerViewModel As MediaPlayerViewModel = New MediaPlayerViewModel(.Players(k), MyriadDatabase)
								mediaPlayersViewModel.Players.Add(mediaPlayerViewModel)
							Next
						End If

						PlayersViewModel = mediaPlayersViewModel
					End With

					'Recorders
					Dim firstRecorderIndex As Integer = _FirstRecorderIndex
					Dim lastRecorderIndex As Integer = _LastRecorderIndex

					With .MediaRecorders
						' Follows the same defaulting as the players, but the count comes from
						' Devices.Count.
						If (firstRecorderIndex <= 0) Then firstRecorderIndex = 1
						If (lastRecorderIndex <= 0) Then lastRecorderIndex = Max(.Devices.Count, firstRecorderIndex)

						Dim mediaRecordersViewModel As New MediaRecordersViewModel

						If .Devices.Count > 0 Then
							'Create view model slots
							For k = ToRange(firstRecorderIndex, 1, .Devices.Count) To ToRange(lastRecorderIndex, 1, .Devices.Count)
								' Devices is indexed from 1 here, matching the bounds passed to
								' ToRange.
								Dim mediaRecorderViewModel As MediaRecorderViewModel = New MediaRecorderViewModel(.Devices(k), MyriadDatabase)
								mediaRecordersViewModel.Recorders.Add(mediaRecorderViewModel)
							Next
						End If

						RecordersViewModel = mediaRecordersViewModel
					End With
				End With
			End Sub)
	End Sub

	Public Property PlayersViewModel As MediaPlayersViewModel
		Get
			' GetValue returns Object, and the property relies on VB's implicit conversion to the
			' view-model type.
			Return GetValue(PlayersViewModelProperty)
		End Get
		Set(value As MediaPlayersViewModel)
			SetValue(PlayersViewModelProperty, value)
		End Set
	End Property
	Public Shared ReadOnly PlayersViewModelProperty As DependencyProperty = DependencyProperty.Register(NameOf(PlayersViewModel),
																										GetType(MediaPlayersViewModel),
																										GetType(MediaPlayersView),
																										New PropertyMetadata(Nothing))

	Public Property RecordersViewModel As MediaRecordersViewModel
		Get
			Return GetValue(RecordersViewModelProperty)
		End Get
		Set(value As MediaRecordersViewModel)
			SetValue(RecordersViewModelProperty, value)
		End Set
	End Property
	Public Shared ReadOnly RecordersViewModelProperty As DependencyProperty = DependencyProperty.Register(NameOf(RecordersViewModel),
																										 GetType(MediaRecordersViewModel),
																										 GetType(MediaPlayersView),
																										 New PropertyMetadata(Nothing))

	''' <summary>
	''' Orientation is a plain property that raises PropertyChanged. KnobSize and RidgeThickness are
	''' dependency properties, and their registered defaults of 25.0 and 1.0 match SetXml's reset
	''' values.
	''' </summary>
	Private _Orientation As Orientation = Orientation.Horizontal

	Public Property Orientation As Orientation
		Get
			Return _Orientation
		End Get
		Set(value As Orientation)
			If _Orientation.Equals(value) = False Then
				_Orientation = value
				NotifyPropertyChanged("Orientation")
			End If
		End Set
	End Property

	Public Property KnobSize As Double
		Get
			Return GetValue(KnobSizeProperty)
		End Get
		Set(value As Double)
			SetValue(KnobSizeProperty, value)
		End Set
	End Property
	Public Shared ReadOnly KnobSizeProperty As DependencyProperty = DependencyProperty.Register(NameOf(KnobSize),
																								 GetType(Double),
																								 GetType(MediaPlayersView),
																								 New PropertyMetadata(25.0))

	Public Property RidgeThickness As Double
		Get
			Return GetValue(RidgeThicknessProperty)
		End Get
		Set(value As Double)
			SetValue(RidgeThicknessProperty, value)
		End Set
	End Property
	Public Shared ReadOnly RidgeThicknessProperty As DependencyProperty = DependencyProperty.Register(NameOf(RidgeThickness),
																									  GetType(Double),
																									  GetType(MediaPlayersView),
																									  New PropertyMetadata(1.0))
#End Region

	''' <summary>
	''' The command is created once per view. Its predicate is also re-checked inside Execute, so a
	''' direct Execute call with bad input does nothing.
	''' </summary>
	Public ReadOnly Property RequestJumpToMediaItemCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf ExecuteRequestJumpToMediaItem,
																														  AddressOf CanExecuteRequestJumpToMediaItem)

	''' <summary>
	''' Returns True only when the item is a MediaPlayerView whose MediaPlayer exists and has a
	''' media id other than 0. Any other object, or Nothing, gives False.
	''' </summary>
	Private Function CanExecuteRequestJumpToMediaItem(item As Object) As Boolean
		If item Is Nothing Then Return False

		Dim vmImageItem As MediaPlayerView = TryCast(item, MediaPlayerView)
		If vmImageItem?.MediaPlayer Is Nothing Then Return False

		Return vmImageItem.MediaPlayer.MediaId <> 0
	End Function

	Private Sub ExecuteRequestJumpToMediaItem(item As Object)
		If Not CanExecuteRequestJumpToMediaItem(item) Then Return

		' The zero check below repeats the CanExecute test, so no notification is ever sent for
		' media id 0.
		Dim mediaId As Integer = 0

		Dim vmImageItem As MediaPlayerView = TryCast(item, MediaPlayerView)
		If vmImageItem?.MediaPlayer IsNot Nothing Then
			mediaId = vmImageItem.MediaPlayer.MediaId
			If (mediaId = 0) Then Exit Sub

			' The request carries the media id and StationId, which is the locked station whenever
			' a lock of zero or more is set.
			RaiseEvent SendEventNotification(Me,
											 New EventNotificationStructure(EventNotificationStructure.SourceEnum.MediaPlayers,
																			New JumpToMediaIdRequestNotificationMessage(mediaId, StationId)))
		End If
	End Sub

End Class
