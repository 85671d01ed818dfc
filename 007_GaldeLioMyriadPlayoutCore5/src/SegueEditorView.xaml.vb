Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports Prism.Commands
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Multimedia5

''' <summary>
''' Segue editor tile: maps mouse, touch and jog input onto the SegueEditor's timeline and volume
''' points, and reports saves, status changes and user activity to other tiles.
''' </summary>
Public Class SegueEditorView
	Implements INotifyPropertyChanged, IViewTileEngine, IViewTileDatabaseBasic, IViewTileNotification, IViewTilePreferences, IViewTileStation, IJogable

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

#Region "IViewTile"
	Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
		Get
			Return False
		End Get
	End Property
	Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

	Private _LayoutEditingActive As Boolean
	Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
		Get
			Return Me._LayoutEditingActive
		End Get
		Set(value As Boolean)
			If Not _LayoutEditingActive.Equals(value) Then
				_LayoutEditingActive = value
				NotifyPropertyChanged("LayoutEditingActive")
			End If
		End Set
	End Property
#End Region
#Region "IViewTileDatabaseBasic"
	Property SharedSettings As SharedSettings Implements IViewTileDatabaseBasic.SharedSettings
	Private _MyriadDatabaseBase As MyriadDatabaseBase
	Public Property MyriadDatabaseBasic As MyriadDatabaseBase Implements IViewTileDatabaseBasic.MyriadDatabaseBasic
		Get
			Return Me._MyriadDatabaseBase
		End Get
		Set(value As MyriadDatabaseBase)
			If (_MyriadDatabaseBase Is Nothing OrElse Not _MyriadDatabaseBase.Equals(value)) Then
				_MyriadDatabaseBase = value
				If _MyriadDatabaseBase IsNot Nothing Then
					' A new SegueEditor is built from RemoteMode as it stands at this moment.
					' RemoteMode must therefore be set before the database is assigned.
					If (SegueEditor IsNot Nothing) Then SegueEditor.Dispose()
					SegueEditor = New SegueEditor(_MyriadDatabaseBase, Me.RemoteMode)
				Else
					If (SegueEditor IsNot Nothing) Then
						SegueEditor.Dispose()
						SegueEditor = Nothing
					End If
				End If
				NotifyPropertyChanged("MyriadDatabaseBasic")
			End If
		End Set
	End Property
#End Region
#Region "IViewTileStation"
	Private _LockToStationId As Integer = -1
	''' <summary>
	''' This property is set by user in the layout manager.
	''' Values are -1 for not locked, otherwise an actual StationId value is set.
	''' Attempts to set StationId are ignored if this property value is >= 0.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
		Get
			Return Me._LockToStationId
		End Get
		Set(value As Integer)
			If Not _LockToStationId.Equals(value) Then
				_LockToStationId = value
				' Setting the lock back to -1 leaves the editor on whatever station it was last
				' showing.
				If _LockToStationId >= 0 Then StationId = _LockToStationId
				NotifyPropertyChanged("LockToStationId")
			End If
		End Set
	End Property

	Public Property StationId As Integer Implements IViewTileStation.StationId
		Get
			If SegueEditor Is Nothing Then Return -1
			' A lock at 0 or above always wins over the editor's own station. Without an editor
			' the station is reported as -1.
			Return If(_LockToStationId >= 0, _LockToStationId, SegueEditor.StationId)
		End Get
		Set(value As Integer)
			If (SegueEditor IsNot Nothing) Then
				' With a database and a lock set, any requested value is replaced by the locked
				' station.
				If (MyriadDatabaseBasic IsNot Nothing AndAlso Me._LockToStationId >= 0) Then
					value = Me._LockToStationId 'Ignore requests to change the station id
				End If
				SegueEditor.StationId = value
				NotifyPropertyChanged("StationId")
			End If
		End Set
	End Property

	Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
		Get
			'Default behavioural trait not needed for this tile, report the viewed stationid is all we need

			'This method introduced to facilitate StationIds for those tile that may display limited category of
			'of planning components (such as categories and rules) for a station that may or may not be able to
			'filter items by those categories.
			'We therefore allow the displayable items (categories and rules) to be readily selected for another
			'station that does have the category and rule filters available that are not available in this tile.
			If SegueEditor Is Nothing Then Return 0
			Return SegueEditor.AttributesStationId
		End Get
		Set(value As Integer)
			If (SegueEditor IsNot Nothing) Then
				SegueEditor.AttributesStationId = value
			End If
		End Set
	End Property
#End Region

#Region "IAppCallback"
	''' <summary>
	''' A go-between property that stores the app instance that can be called
	''' to affect app-wide changes/updates.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	Public Property AppCallback As IAppCallback Implements IViewTileDatabaseBasic.AppCallback
#End Region


#Region "IViewTileUserBasic"
	Private _CurrentUser As MyriadUser
	Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
		Get
			Return Me._CurrentUser
		End Get
		Set(value As MyriadUser)
			If Not _CurrentUser Is Nothing AndAlso _CurrentUser.Equals(value) Then Return

			_CurrentUser = value

			'Propogate change
			If Not _SegueEditor Is Nothing Then _SegueEditor.CurrentUser = _CurrentUser

			NotifyPropertyChanged("CurrentUser")
		End Set
	End Property

	Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut

	End Sub
#End Region


#Region "IViewTile.Period Start Set"
	ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
		Get
			Return "Segue Editor"
		End Get
	End Property

	Private _MetricsWatcher As New ViewWatcher(Me)
	Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTileEngine.MetricsWatcher
		Get
			Return Me._MetricsWatcher
		End Get
	End Property

	Private _MediaEngine As MediaEngine
	Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
		Get
			Return Me._MediaEngine
		End Get
		Set(value As MediaEngine)
			If Not _MediaEngine Is Nothing AndAlso _MediaEngine.Equals(value) Then Return

			_MediaEngine = value
			NotifyPropertyChanged("MediaEngine")

			'Do we want to auto-create a preview media engine?
			If _SegueEditor Is Nothing OrElse _MediaEngine Is Nothing Then Return

			' A nonzero UseMainPlayers DWORD makes preview share the main engine; otherwise a
			' separate preview engine is created from the main engine's settings. Nothing happens
			' if the editor does not yet exist.
			Dim useMainElngine As Long = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_CURRENT_USER, PlayoutSettingsCore.SharedHkcuRegistryKey & "\SegueEditor", "UseMainPlayers")
			If useMainElngine Then
				_SegueEditor.PreviewMediaEngine = value
			Else
				_SegueEditor.CreateMediaEngineAsync(_MediaEngine.Settings)
			End If

		End Set
	End Property

	Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

#End Region


#Region "IViewTile.Period Start Restart Stop"
	Public Sub StartTile() Implements IViewTile.StartTile
	End Sub

	Public Sub RestartTile() Implements IViewTile.RestartTile
	End Sub

	Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
		If _SegueEditor IsNot Nothing Then
			' Playback or recording is stopped before the preview engine is detached.
			Select Case _SegueEditor.Status
				Case SegueEditor.StatusEnum.Playing
					_SegueEditor.StopSeguePlaybackCommand.Execute()
				Case SegueEditor.StatusEnum.Recording
					_SegueEditor.StopSegueRecordingCommand.Execute()
				Case SegueEditor.StatusEnum.Stopped
					'Nothing to do
			End Select
			SegueEditor.PreviewMediaEngine = Nothing
		End If

	End Sub


#End Region
#Region "IViewTile.Period Save Restore"
	Public Function SetXml(x As System.Xml.Linq.XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
		'Initial settings
		If (x Is Nothing) Then
			Me.LockToStationId = -1
		Else
			' -1 is both the unlocked value and the default when the setting is absent. GetXml
			' writes the same name, so a saved layout round-trips.
			Me.LockToStationId = XmlFn.ReadSettingFromXml(x, "lockToStationId", -1)
		End If
		Return True
	End Function

	Public Function GetXml() As System.Xml.Linq.XElement Implements IViewTile.GetXml
		Dim x = New XElement(XName.Get("segueEditorViewSettings", ""))
		x.Add(XmlFn.ToXElement(Of Integer)(Me.LockToStationId, "lockToStationId"))
		Return x
	End Function
#End Region

#Region "IViewTileNotification"
	Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification

	Private WithEvents _EventSubscriber As New EventSubscriber
	Public ReadOnly Property EventSubscriber As EventSubscriber Implements IViewTileNotification.EventSubscriber
		Get
			Return _EventSubscriber
		End Get
	End Property

	Private Sub _EventSubscriber_OnNextEvent(sender As EventSubscriber, e As EventSubscriber.OnNextEventEventArgs) Handles _EventSubscriber.OnNextEvent
		Select Case e.Notification.Source
			Case EventNotificationStructure.SourceEnum.Media
				If e.Notification.Message IsNot Nothing Then
					If SegueEditor?.SegueItems IsNot Nothing AndAlso TypeOf e.Notification.Message Is PeakFileChangedNotificationMessage Then
						Dim n = CType(e.Notification.Message, PeakFileChangedNotificationMessage)
						' Items are iterated from a copy so the collection can change while peak
						' files are read.
						Dim items = SegueEditor.SegueItems.ToList()
						items.ForEach(Sub(i)
										  Dim item = i
										  If item.LogItem IsNot Nothing AndAlso item.LogItem.MediaItem IsNot Nothing Then
											  If item.LogItem.MediaItem.MediaId.Equals(n.MediaId) Then
												  Dim newPeakFile = New PeakFile
												  ' A matching item whose peak file cannot be read is
												  ' marked for a rescan.
												  If newPeakFile.ReadAudioPeakFile(item.LogItem.MediaItem.MediaLocation, False) = PeakFile.PeakFileErrorEnum.Ok Then
													  item.PeakFileScanNeeded = False
													  item.PeakFile = newPeakFile
													  item.HasDelayLoadedPeakFile = True
												  Else
													  item.PeakFileScanNeeded = True
													  SegueEditor.PeakFileScanNeeded = True
												  End If
											  End If
										  End If
									  End Sub
									  )
						' The editor's flag is recomputed from every item, replacing whatever the
						' loop set.
						SegueEditor.PeakFileScanNeeded = items.Any(Function(i As SegueEditorItem) i.PeakFileScanNeeded)
					End If
				End If

			Case EventNotificationStructure.SourceEnum.LogView
				'Update the edit view to the selected log item.
				If e.Notification.Message IsNot Nothing AndAlso TypeOf e.Notification.Message Is LogItemHighlitNotificationMessage Then
					Dim n = CType(e.Notification.Message, LogItemHighlitNotificationMessage)
					' Only selections on the station this tile shows are followed.
					If SegueEditor IsNot Nothing AndAlso n.StationId = SegueEditor.StationId Then
						___BRDebug.Append($"{TypeName(Me)}.EventNotification: LogView:{If(n.LogItem Is Nothing, "Unknown selected", n.LogItem.ToString())}")
						SegueEditor.DisplaySegueAsync(n.LogItem, n.RelatedLogItems, _TilePreferences.ShowWaveforms, False)
					End If
				End If

		End Select
	End Sub

	Private Sub _SegueEditor_UserActive(sender As Object, e As EventArgs) Handles _SegueEditor.UserActive
		UpdateUserLastActive()
	End Sub

	Private _LastUserLastActiveSentUtc As DateTime
	Sub UpdateUserLastActive()
		Dim secondsSinceLastActiveNotificationSent As Double = (DateTime.UtcNow - _LastUserLastActiveSentUtc).TotalSeconds
		' Activity is broadcast at most once every 5 s. The first call always sends, because the
		' timestamp starts at DateTime's minimum.
		If secondsSinceLastActiveNotificationSent > 5 Then
			_LastUserLastActiveSentUtc = DateTime.UtcNow
			RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.SegueEditor, New SegueUserActiveNotificationMessage(Me.StationId)))
		End If
	End Sub

#End Region

	Private Sub SegueEditorView_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
		___BRDebug.EnterMethod()

		'Set the correct language (and thus LanguageDependentValue for the XamDataGrid)
		Me.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

		___BRDebug.ExitMethod()
	End Sub

	Private Sub SegueEditorView_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
		Try
			Me.Focus()
		Catch ex As Exception

		End Try
	End Sub

	Private WithEvents _SegueEditor As SegueEditor
	Property SegueEditor As SegueEditor
		Get
			Return Me._SegueEditor
		End Get
		Private Set(value As SegueEditor)
			If _SegueEditor Is Nothing OrElse Not _SegueEditor.Equals(value) Then
				_SegueEditor = value
				NotifyPropertyChanged("SegueEditor")
			End If
		End Set
	End Property

	'Save
	Private Sub _SegueEditor_SegueSaved(sender As SegueEditor, items As LogItems) Handles _SegueEditor.SegueSaved
		'Send an event notification here
		If items Is Nothing Then Return
		' Other tiles are told whenever at least one item was saved. Activity is recorded either
		' way.
		If items.Count > 0 Then
			RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.SegueEditor, New SegueSavedNotificationMessage(sender.StationId, items.Select(Function(i) i.ItemSequence).ToList())))
		End If
		UpdateUserLastActive()

	End Sub

	Private Sub _SegueEditor_StatusChanged(sender As SegueEditor, newStatus As SegueEditor.StatusEnum) Handles _SegueEditor.StatusChanged
		'Send an event notification here
		RaiseEvent SendEventNotification(Me, New EventNotificationStructure(EventNotificationStructure.SourceEnum.SegueEditor, New SegueStatusChangeNotificationMessage(sender.StationId, newStatus)))
	End Sub

	Public Property RemoteMode As Boolean

	Private Sub ItemWaveForm_TargetUpdated(sender As Object, e As DataTransferEventArgs)
		'Detect a new length and re-draw each wave forms when ever that happens.
		If sender Is Nothing Then Return
		If e.Property Is FrameworkElement.TagProperty Then
			CheckAndUpdateWaveFormPeakFile(CType(sender, WaveformDisplay))
		End If
		If e.Property Is WaveformDisplay.Tag2Property Then
			CheckAndUpdateWaveFormPeakFile(CType(sender, WaveformDisplay))
		End If

	End Sub

	Private Sub ItemWaveForm_SizeChanged(sender As Object, e As SizeChangedEventArgs)
		If sender Is Nothing OrElse _SegueEditor Is Nothing Then Return
		CheckAndUpdateWaveFormPeakFile(CType(sender, WaveformDisplay))
	End Sub

	Private Sub CheckAndUpdateWaveFormPeakFile(waveform As WaveformDisplay)
		If waveform Is Nothing OrElse _SegueEditor Is Nothing Then Return
		With waveform
			Dim item = TryCast(.DataContext, SegueEditorItem)
			If item Is Nothing Then Return
			If item.PeakFile Is Nothing Then .PeakFile = Nothing
			Dim newViewStart As TimeSpan
			Dim newViewLength As TimeSpan
			With _SegueEditor 'We need the item to be in view
				Dim mediaLength As MediaTiming = item?.LogItem?.MediaItem?.MediaLength
				newViewStart = Max(.FirstVisibleTime - item.StartTimeInSegue, TimeSpan.Zero)
				If mediaLength IsNot Nothing Then
					'Media Start is an offset into the waveform where the start of the media resides
					newViewStart += mediaLength.Start
				End If
				' The visible length is reduced by whatever part of the view lies before the item
				' starts or after it ends. Worked example: view 10 s to 30 s, item 15 s to 40 s,
				' media start 2 s. This gives view start 0 + 2 = 2 s and length 20 - (5 + 0) = 15
				' s, so the waveform shows 2 s to 17 s of the file.
				newViewLength = .VisibleLength - (Max(item.StartTimeInSegue - .FirstVisibleTime, TimeSpan.Zero) + Max(.LastVisibleTime - item.EndTimeInSegue, TimeSpan.Zero))
			End With

			' The waveform is redrawn only when the peak file object changed or the window moved.
			' Repeated size or binding updates with the same values do no redraw work.
			If (.PeakFile Is Nothing) OrElse Not .PeakFile.Equals(item.PeakFile) Then
				.PeakFile = item.PeakFile
				.CurrentViewStart = newViewStart
				.CurrentViewLength = newViewLength
				.UpdateDisplay(False)
			Else
				If .CurrentViewStart <> newViewStart Or .CurrentViewLength <> newViewLength Then
					.CurrentViewStart = newViewStart
					.CurrentViewLength = newViewLength
					.UpdateDisplay(False)
				End If
			End If
		End With

	End Sub


	'Overall view selection
	Private Sub OverallSegueCanvas_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles OverallSegueCanvas.MouseDown
		UpdateUserLastActive()
		If _SegueEditor Is Nothing Then Return
		Dim cursor = e.GetPosition(OverallSegueCanvas)
		If e.LeftButton Then
			'Test for if we are inside the overall view indicator
			Dim viewLeft = Canvas.GetLeft(OverallViewIndicator)
			If cursor.X >= viewLeft And cursor.X <= viewLeft + OverallViewIndicator.ActualWidth Then
				'Drag the overall view
				_OverallSegueCanvasMouseDownPosX = cursor.X
				OverallSegueCanvas.CaptureMouse()
			End If
		End If
		' Right-click centres the view on the clicked time. Example: a 400 px strip, cursor at
		' 100, a 200 s segue and a 20 s view give a start of 50 - 10 = 40 s.
		If e.RightButton Then
			'Select this position
			With _SegueEditor
				'Center the view to this point
				Dim newStart = TimeSpan.FromTicks(cursor.X / OverallSegueCanvas.ActualWidth * .TotalSegueLength.Ticks - .VisibleLength.Ticks / 2)
				'Make sure start and end are in range
				If newStart + .VisibleLength > .TotalSegueLength Then newStart = .TotalSegueLength - .VisibleLength
				.SetViewTiming(.TotalSegueLength, newStart, .VisibleLength)
			End With
		End If
	End Sub

	''' <summary>
	''' -1 means no overview drag is in progress. The left button release resets it to -1.
	''' </summary>
	Private _OverallSegueCanvasMouseDownPosX As Double = -1
	Private Sub OverallSegueCanvas_MouseMove(sender As Object, e As MouseEventArgs) Handles OverallSegueCanvas.MouseMove
		If _SegueEditor Is Nothing Then Return
		If e.LeftButton Then
			'Drag the overall view
			Dim cursor = e.GetPosition(OverallSegueCanvas)
			If _OverallSegueCanvasMouseDownPosX >= 0 Then
				'We are in drag mode
				With _SegueEditor
					' The drag offset is converted across the whole segue length. The anchor is
					' then reset to the cursor, so each move event applies only the movement since
					' the previous one.
					Dim offset As TimeSpan = TimeSpan.FromTicks((cursor.X - _OverallSegueCanvasMouseDownPosX) / OverallSegueCanvas.ActualWidth * .TotalSegueLength.Ticks)
					_OverallSegueCanvasMouseDownPosX = ToRange(cursor.X, 0, OverallSegueCanvas.ActualWidth - 1)
					' The new start is kept between 0 and TotalSegueLength - VisibleLength, so the
					' view indicator never leaves the strip.
					Dim newStart = ToRange(.FirstVisibleTime + offset, TimeSpan.Zero, .TotalSegueLength - .VisibleLength)
					.SetViewTiming(.TotalSegueLength, newStart, .VisibleLength)
				End With
			End If
		End If
	End Sub

	Private Sub OverallSegueCanvas_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles OverallSegueCanvas.MouseUp
		If _SegueEditor Is Nothing Then Return
		If e.ChangedButton = MouseButton.Left Then
			OverallSegueCanvas.ReleaseMouseCapture()
			' Releasing capture and resetting the anchor ends the drag. Later moves with the left
			' button held but no anchor do nothing.
			_OverallSegueCanvasMouseDownPosX = -1
		End If
	End Sub

	Private Sub OverallSegueCanvas_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles OverallSegueCanvas.MouseWheel
		If _SegueEditor Is Nothing Then Return
		If e.Delta > 0 Then
			'Zoom in centered on the mouse position
			Dim mousePos = e.GetPosition(sender)
			Dim element As FrameworkElement = CType(sender, FrameworkElement)
			' On the overview strip the cursor maps across the whole segue rather than the current
			' view. The new view is then centred on that time.
			Dim t = TimeSpan.FromTicks(_SegueEditor.TotalSegueLength.Ticks * (mousePos.X / element.ActualWidth))

			With _SegueEditor
				' Each zoom-in step halves the visible length but never goes below 1 s.
				Dim newLen = TimeSpan.FromSeconds(Max(.VisibleLength.TotalSeconds / 2, 1.0))
				Dim newStart = t - TimeSpan.FromSeconds(newLen.TotalSeconds / 2)
				.SetViewTiming(.TotalSegueLength, newStart, newLen)
			End With
		Else
			SegueEditor.ZoomOut()
		End If
	End Sub

	Private Sub OverallSegueCanvas_ManipulationDelta(sender As Object, e As ManipulationDeltaEventArgs) Handles OverallSegueCanvas.ManipulationDelta
		UpdateUserLastActive()

		If _SegueEditor Is Nothing Then Return
		Dim element As FrameworkElement = CType(sender, FrameworkElement)
		'Handle the touch manipulation
		With _SegueEditor
			Dim newVisibleLength = .VisibleLength
			Dim newFirstVisibleTime = .FirstVisibleTime

			'===Handle Zoom
			Dim zoomAmount As Double = e.DeltaManipulation.Scale.X
			If Not zoomAmount.Equals(0) Then
				' The scale is applied around the view's centre. Example: 20 s view scaled by 1.25
				' becomes 25 s, and the start moves 2.5 s earlier.
				newVisibleLength = TimeSpan.FromTicks(newVisibleLength.Ticks * zoomAmount)
				Dim extraLength As Long = (newVisibleLength - .VisibleLength).Ticks
				newFirstVisibleTime -= TimeSpan.FromTicks(extraLength / 2)
			End If

			'===Handle Pan
			'Handle pan. Defined as a translation (In WPF terms. In WinRT they don't do pan hence the use of Translation for Pan)
			Dim panTranslation As Double = e.DeltaManipulation.Translation.X
			Dim canvasLen As Long = 0
			' A pan on the overview strip is scaled against the full segue length. A pan elsewhere
			' is scaled against the current visible length, so the same finger movement moves the
			' view much further on the overview.
			If sender Is OverallSegueCanvas Then
				'Pinpoint accuarcy required
				canvasLen = .TotalSegueLength.Ticks
			Else
				'Scale the pan to the same as the current view
				canvasLen = newVisibleLength.Ticks
			End If
			If Not panTranslation.Equals(0) Then
				newFirstVisibleTime += TimeSpan.FromTicks(canvasLen * (panTranslation / element.ActualWidth))
			End If

			'===End result values
			'Make sure the view is still within bounds
			If newVisibleLength > .TotalSegueLength Then newVisibleLength = .TotalSegueLength
			' Only the far end is bounded here: the length is capped at the segue length and the
			' start is pulled back so the view ends no later than the segue.
			If newFirstVisibleTime + newVisibleLength > .TotalSegueLength Then newFirstVisibleTime = .TotalSegueLength - newVisibleLength

			_SegueEditor.SetViewTiming(.TotalSegueLength, newFirstVisibleTime, newVisibleLength)
		End With
	End Sub

	''' <summary>
	''' Inertia deceleration is in device-independent pixels per ms². Here 0.96 * 0.002 = 0.00192,
	''' twice the 0.00096 the trailing note gives, so flicks stop sooner.
	''' </summary>
	Private Sub OverallSegueCanvas_ManipulationInertiaStarting(sender As Object, e As ManipulationInertiaStartingEventArgs) Handles OverallSegueCanvas.ManipulationInertiaStarting
		'Stop the inertia at a more reasonable time
		e.TranslationBehavior.DesiredDeceleration = 0.96 * 0.002 'Not the default _DesiredDeceleration = 10.0 * 96.0 / (1000.0 * 1000.0)
		e.Handled = True
	End Sub

	Private Sub CurrentItemsControls_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles CurrentItemsControls.MouseWheel
		UpdateUserLastActive()

		If _SegueEditor Is Nothing Then Return
		If e.Delta > 0 Then
			'Zoom in centered on the mouse position
			Dim mousePos = e.GetPosition(sender)
			Dim element As FrameworkElement = CType(sender, FrameworkElement)
			With _SegueEditor
				Dim t = TimeSpan.FromTicks(_SegueEditor.VisibleLength.Ticks * (mousePos.X / element.ActualWidth))
				Dim newLen = TimeSpan.FromSeconds(Max(.VisibleLength.TotalSeconds / 2, 1.0))
				' The zoom keeps the time under the cursor at the same screen fraction. Example:
				' view 10 s to 30 s with the cursor at 3/4 gives t = 15 s. The new view is 17.5 s
				' to 27.5 s, and 25 s is still at 3/4. This holds only while halving is not
				' floored at 1 s.
				Dim newStart = .FirstVisibleTime + TimeSpan.FromSeconds(t.TotalSeconds / 2)
				.SetViewTiming(.TotalSegueLength, newStart, newLen)
			End With
		Else
			SegueEditor.ZoomOut()
		End If
	End Sub

	Private Sub CurrentViewGrid_OnMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
		With CType(sender, FrameworkElement)
			If .IsMouseCaptured Then
				.ReleaseMouseCapture()
			End If
		End With

		If _PlayPositionMouseDownTime >= TimeSpan.Zero Then _PlayPositionMouseDownTime = TimeSpan.FromSeconds(-1)

	End Sub

	''' <summary>
	''' A negative value means no right-button seek is active. The button-up handler puts it back to
	''' -1 s.
	''' </summary>
	Private _PlayPositionMouseDownTime As TimeSpan = TimeSpan.FromSeconds(-1)
	Private Async Sub CurrentViewGrid_OnMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
		UpdateUserLastActive()
		' Seeking is refused while the recorder is actively recording. It is also refused while an
		' earlier seek from this view has not finished.
		If _SegueEditor Is Nothing OrElse (_SegueEditor.Status = SegueEditor.StatusEnum.Recording AndAlso _SegueEditor.Recorder IsNot Nothing AndAlso _SegueEditor.Recorder.Status = MediaRecorderAudio.StatusEnum.Recording) OrElse _SeekInProgress Then Return
		_SeekInProgress = True
		Dim c As FrameworkElement = CType(sender, FrameworkElement)
		Dim cursor = e.GetPosition(c)

		With _SegueEditor
			Dim newPos As TimeSpan = .FirstVisibleTime + TimeSpan.FromTicks(cursor.X / c.ActualWidth * .VisibleLength.Ticks)
			' Only positions inside the segue are seeked to and captured. A click past the end
			' leaves the play position alone.
			If ModGeneral.IsInRange(newPos, TimeSpan.Zero, .TotalSegueLength) Then
				_PlayPositionMouseDownTime = newPos
				c.CaptureMouse()
				Await _SegueEditor.SeekSegueAsync(newPos)
			End If
		End With
		' The flag is cleared only after the awaited seek, so right-drag moves arriving meanwhile
		' are dropped rather than queued.
		_SeekInProgress = False

	End Sub

	''' <summary>
	''' Shared by right-button press and move, so only one SeekSegueAsync from the mouse runs at a
	''' time.
	''' </summary>
	Private _SeekInProgress As Boolean = False
	Private Async Sub CurrentViewGrid_OnMouseMove(sender As Object, e As MouseEventArgs)
		With e
			If .RightButton Then
				'Position the vertical line to this position
				If _SegueEditor Is Nothing OrElse _SeekInProgress Then Return
				_SeekInProgress = True
				Dim element As FrameworkElement = CType(sender, FrameworkElement)
				Dim newPos As TimeSpan
				Dim cursor = .GetPosition(element)
				With _SegueEditor
					newPos = .FirstVisibleTime + TimeSpan.FromTicks(cursor.X / element.ActualWidth * .VisibleLength.Ticks)

					'Has the user changed the play position slider?
					If newPos <> .CurrentPosition Then
						'Seek
						Await _SegueEditor.SeekSegueAsync(newPos)
					End If
				End With
				_SeekInProgress = False
			Else
				' Without the right button the event is left unhandled so it still reaches other
				' handlers.
				.Handled = False 'Don't prevent mouse events from propogating through this control.
			End If

		End With
	End Sub

	Private Function HandleSegItemDown(element As FrameworkElement, position As Point) As Boolean
		UpdateUserLastActive()
		If _SegueEditor Is Nothing OrElse _SegueEditor.Status = SegueEditor.StatusEnum.Recording Then Return False
		Dim item = TryCast(element.DataContext, SegueEditorItem)
		' Item 0 is rejected here for the same reason it cannot be moved: it has no left
		' neighbour.
		If item Is Nothing OrElse item.IndexInSegue = 0 Then Return False 'Nothing selected

		' For a MyriadLog, dragging is allowed only when the hour holding this item may be edited.
		' Any answer other than Yes rejects the press.
		If TypeOf (SegueEditor.Log) Is MyriadLog Then
			If PlayoutCoreShared.CanEditHourResult(CType(SegueEditor.Log, MyriadLog), item.LogItem.SequenceBaseDateTimeUtc, True) <> PlayoutCoreShared.CanEditHourResultEnum.Yes Then Return False
		End If

		With item
			'Check if the 'position clicked' is on the specific item. IF so, assume that is the one the user is clicking on rather than assume the last one registered.
			Dim pos As TimeSpan = SegueEditor.FirstVisibleTime + TimeSpan.FromTicks(position.X / element.ActualWidth * _SegueEditor.VisibleLength.Ticks)
			If IsInRange(pos, .StartTimeInSegue, .EndTimeInSegue) Then
				.LeftMouseDownTime = pos
				.LeftMouseDownOriginalStartTime = .StartTimeInSegue
				Return True
			Else
				' A zero-length item can never contain the click time, so any click on it is
				' accepted. Without this it could not be dragged at all.
				If .DisplayLength = TimeSpan.Zero Then
					'A selected item without any length. Assume the pos is the one that was clicked on (so we can wind on a zero-length item)
					.LeftMouseDownTime = pos
					.LeftMouseDownOriginalStartTime = .StartTimeInSegue
					Return True
				Else
					Return False
				End If
			End If
		End With
	End Function

	Private Sub SegueItem_OnTouchDown(sender As Object, e As TouchEventArgs)
		UpdateUserLastActive()
		e.Handled = True
		With CType(sender, FrameworkElement)
			Dim tp As Point = e.GetTouchPoint(CType(sender, IInputElement)).Position
			If (HandleSegItemDown(CType(sender, FrameworkElement), tp)) Then
				'Capture the item Position for use during the MouseMove routine
				.CaptureTouch(e.TouchDevice)
			End If

		End With
	End Sub

	Private Sub SegueItem_OnMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
		UpdateUserLastActive()
		With CType(sender, FrameworkElement)
			Dim c = e.GetPosition(CType(sender, IInputElement))
			If e.LeftButton AndAlso HandleSegItemDown(CType(sender, FrameworkElement), c) Then
				'Capture the item Position for use during the MouseMove routine
				.CaptureMouse()
			End If
		End With
	End Sub

	Private Sub SegueItem_OnMouseMove(sender As Object, e As MouseEventArgs)
		If _SegueEditor Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed Then Return
		With CType(sender, FrameworkElement)
			Dim c = e.GetPosition(CType(sender, IInputElement))
			HandleSegItemMove(CType(sender, FrameworkElement), c)
		End With
	End Sub

	Private Sub SegueItem_OnTouchMove(sender As Object, e As TouchEventArgs)
		e.Handled = True
		If _SegueEditor Is Nothing Then Return
		With CType(sender, FrameworkElement)
			Dim tp As Point = e.GetTouchPoint(CType(sender, IInputElement)).Position
			HandleSegItemMove(CType(sender, FrameworkElement), tp)
		End With
	End Sub

	''' <summary>
	''' One bound on the moved item's position: which edge it limits, the direction it blocks, and
	''' the limiting time.
	''' </summary>
	Private Structure SegEditClamp
		Public Edge As ClampEdgeEnum
		Public [Type] As ClampTypeEnum
		Public Value As TimeSpan

		Friend Sub New(clampType As ClampTypeEnum, clampEdge As ClampEdgeEnum, clampValue As TimeSpan)
			Me.Type = clampType
			Me.Edge = clampEdge
			Me.Value = clampValue
		End Sub
	End Structure

	Private _JogSemaphore As New SemaphoreSlim(1)
	Private Async Sub HandleSegItemMove(element As FrameworkElement, position As Point)
		If _SegueEditor Is Nothing Then Return

		Dim firstItem As SegueEditorItem = TryCast(element.DataContext, SegueEditorItem)
		' Index 0 is never moved. Every move is expressed relative to the item on the left, so the
		' item at index 0 has no left neighbour to adjust.
		If firstItem Is Nothing OrElse firstItem.IndexInSegue <= 0 Then Return
		With firstItem
			' A negative LeftMouseDownTime means no press was accepted for this item. Moves
			' without a prior accepted press are ignored.
			If .LeftMouseDownTime < TimeSpan.Zero Then Return
			Dim newPos As TimeSpan = SegueEditor.FirstVisibleTime + TimeSpan.FromTicks(position.X / element.ActualWidth * _SegueEditor.VisibleLength.Ticks)
			If newPos = .LeftMouseDownTime Then Return

			Dim segueItems As List(Of SegueEditorItem)
			' The list is copied under a lock on SegueItems, so the neighbour lookups below index
			' a stable snapshot while the editor may be changing the collection.
			SyncLock _SegueEditor.SegueItems
				segueItems = _SegueEditor.SegueItems.ToList()
			End SyncLock
			Dim offset As TimeSpan = newPos - .LeftMouseDownTime
			Dim leftItem As SegueEditorItem = segueItems(firstItem.IndexInSegue - 1)
			Dim rightItem As SegueEditorItem = Nothing
			' The right neighbour stays Nothing when the moved item is last in the segue. Every
			' use below must allow for that.
			If firstItem.IndexInSegue < segueItems.Count - 1 Then rightItem = segueItems(firstItem.IndexInSegue + 1)
			' Worked example: the item originally started at 30 s and was pressed at 32 s. With
			' the cursor now at 29 s, the offset is -3 s and the proposed start is 27 s.
			Dim newStartOffsetPosition = .LeftMouseDownOriginalStartTime + offset


			'\# Test for clamping edges
			'If the left item has no media we give up...
			'Aways go for the first edge we find
			Dim clamping As New List(Of SegEditClamp)
			' VB's And binds tighter than Or, so this reads as (IndexInSegue = 1 And ChainType <>
			' Plus100) Or ChainType = Plus100. Neither operator short-circuits, so every operand
			' is evaluated.
			If firstItem.IndexInSegue = 1 And firstItem.LogItem.ChainType <> LogItemChainTypeEnum.Sweep Or
			   firstItem.LogItem.ChainType = LogItemChainTypeEnum.Sweep Then
				' This tests the chain type of the item at index 1 in the snapshot. That is the
				' moved item only when IndexInSegue is 1.
				If segueItems.ElementAt(1).LogItem.ChainType <> LogItemChainTypeEnum.Sweep Then
					If Not leftItem.LogItem.HasLength Then
						'Clamp the move limits on the left to the end time of the left item
						clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.LeftEdge, leftItem.EndTimeInSegue))
					Else
						If leftItem.LogItem.ItemType = MyriadItemTypes.LinkToAnotherDatabase Then
							'Stop at both edges of a linked log
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.LeftEdge, leftItem.EndTimeInSegue))
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoRight, ClampEdgeEnum.LeftEdge, leftItem.EndTimeInSegue))

						ElseIf newStartOffsetPosition <= leftItem.StartTimeInSegue + TimeSpan.FromSeconds(0.01) Then
							'Clamp the move limits on the left to the start time of the left item
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.LeftEdge, leftItem.StartTimeInSegue + TimeSpan.FromSeconds(0.01)))

						ElseIf newStartOffsetPosition >= leftItem.EndTimeInSegue Then
							'Clamp the move limits on the right to the end time of the left item
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoRight, ClampEdgeEnum.LeftEdge, leftItem.EndTimeInSegue))

						End If
					End If
				Else
					'Segue items exist to the right. Check them
					If firstItem.IndexInSegue < segueItems.Count - 1 Then
						' The moved item's end would land at or before the right item's start.
						' This clamp stops it at that start, so the end can't pull away from the
						' right item.
						If newStartOffsetPosition + firstItem.LogItem.TotalLength <= rightItem.StartTimeInSegue Then
							'Clamp the move limits on the left to the start time of the right item minus the item length
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.RightEdge, rightItem.StartTimeInSegue))
						End If
						'Does the left item have a length?
						If leftItem.LogItem.ItemType = MyriadItemTypes.LinkToAnotherDatabase And newStartOffsetPosition <> leftItem.EndTimeInSegue Then
							'Stop at both edges of a linked log
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.LeftEdge, leftItem.EndTimeInSegue))
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoRight, ClampEdgeEnum.LeftEdge, leftItem.EndTimeInSegue))

						ElseIf newStartOffsetPosition <= leftItem.StartTimeInSegue + TimeSpan.FromSeconds(0.01) Then
							'Clamp the move limits on the left to the start time of the left item
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.LeftEdge, leftItem.StartTimeInSegue + TimeSpan.FromSeconds(0.01)))

						ElseIf newStartOffsetPosition >= rightItem.EndTimeInSegue - TimeSpan.FromSeconds(0.01) Then
							'Clamp the move limits on the right to the end time of the right item
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoRight, ClampEdgeEnum.LeftEdge, rightItem.EndTimeInSegue - TimeSpan.FromSeconds(0.01)))

						ElseIf rightItem.StartTimeInSegue > leftItem.EndTimeInSegue Then
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoRight, ClampEdgeEnum.LeftEdge, leftItem.EndTimeInSegue))

						ElseIf rightItem.LogItem.MediaItem Is Nothing And newStartOffsetPosition >= rightItem.StartTimeInSegue - TimeSpan.FromSeconds(0.01) Then
							clamping.Add(New SegEditClamp(ClampTypeEnum.NoRight, ClampEdgeEnum.LeftEdge, rightItem.StartTimeInSegue - TimeSpan.FromSeconds(0.01)))
						End If
					End If
				End If
			ElseIf firstItem.IndexInSegue >= 2 And leftItem.LogItem.ChainType = LogItemChainTypeEnum.Sweep Then
				'Trimmables aren't applied if the left item is linked to the one that is being moved. This will break the link if triggered.
				Dim leftLeftItem As SegueEditorItem = segueItems(firstItem.IndexInSegue - 2)
				' Same end-side clamp as the right-item case, measured against the left item's
				' start, because the left item is chained to the moved one.
				If newStartOffsetPosition + firstItem.LogItem.TotalLength <= leftItem.StartTimeInSegue Then
					'Clamp the move limits on the left to the start time of the left item minus the item length
					clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.RightEdge, leftItem.StartTimeInSegue))
				End If
				If leftLeftItem.LogItem.ItemType = MyriadItemTypes.LinkToAnotherDatabase And newStartOffsetPosition <> leftLeftItem.EndTimeInSegue Then
					'Stop on the end of the left-left link
					clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.LeftEdge, leftLeftItem.EndTimeInSegue))
				End If

				' The 0.01 s margin keeps the moved start strictly after the left-left item's
				' start, so the two never share a start time.
				If newStartOffsetPosition <= leftLeftItem.StartTimeInSegue + TimeSpan.FromSeconds(0.01) Then
					'Clamp the move limits on the left to the start time of the left-left item
					clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.LeftEdge, leftLeftItem.StartTimeInSegue + TimeSpan.FromSeconds(0.01)))

				ElseIf newStartOffsetPosition >= leftItem.EndTimeInSegue Then
					'Clamp the move limits on the right to the end time of the left item
					clamping.Add(New SegEditClamp(ClampTypeEnum.NoRight, ClampEdgeEnum.LeftEdge, leftItem.EndTimeInSegue))

				ElseIf leftItem.StartTimeInSegue > leftLeftItem.EndTimeInSegue Then
					'We have to stop at the end of the left-left item
					clamping.Add(New SegEditClamp(ClampTypeEnum.NoRight, ClampEdgeEnum.LeftEdge, leftLeftItem.EndTimeInSegue))

				ElseIf leftLeftItem.LogItem.MediaItem Is Nothing And newStartOffsetPosition <= leftItem.StartTimeInSegue + TimeSpan.FromSeconds(0.01) Then
					clamping.Add(New SegEditClamp(ClampTypeEnum.NoLeft, ClampEdgeEnum.LeftEdge, leftItem.StartTimeInSegue + TimeSpan.FromSeconds(0.01)))
				End If
			End If

			'Test each clamp in turn. However it's possible that more than one pass needs to be done if an item gets pushed into another item and it does not conform to the original clamping rule.
			'This code only fixes one clamp problem. 
			If clamping.Count > 0 Then
				' Clamps run in list order and each may overwrite the position set by an earlier
				' one. When two clamps conflict, the last one in the list wins. Example: a NoLeft
				' at 10 s then a NoRight at 8 s leaves the start at 8 s.
				For Each clamp As SegEditClamp In clamping
					If clamp.Edge = ClampEdgeEnum.LeftEdge Then
						If clamp.Type = ClampTypeEnum.NoLeft Then
							'We are checking the left edge of an item so if we push too far to the left, we should reset to be the clamped edge pos
							If newStartOffsetPosition < clamp.Value Then newStartOffsetPosition = clamp.Value
						Else
							'We gotta go back to right edge of the clamped item. 
							If newStartOffsetPosition > clamp.Value Then newStartOffsetPosition = clamp.Value
						End If
					Else
						' A RightEdge clamp is converted back to a start position by subtracting
						' TotalLength. Example: clamp at 40 s with a 12 s item gives a start of 28
						' s.
						If clamp.Type = ClampTypeEnum.NoLeft Then
							'We are moving left and must stop at the right edge of the clamped item. So we are checking the right edge of the moving item
							If newStartOffsetPosition + firstItem.LogItem.TotalLength < clamp.Value Then newStartOffsetPosition = clamp.Value - firstItem.LogItem.TotalLength
						Else
							'We are moving right and must stop at the left edge of the clamped item. So we are checking the right edge of the moved item
							If newStartOffsetPosition + firstItem.LogItem.TotalLength > clamp.Value Then newStartOffsetPosition = clamp.Value - firstItem.LogItem.TotalLength
						End If
					End If
				Next
			End If
			'\#End Test for clamping edges
			.LogItem.IsDroppable = False
			.LogItem.SaveNeeded = True
			'If the entry we are moving is not a defacto sweeper and not the primary item (in which case it's a dummy junk item that has to stay in place)
			If Not .IsSweeper And (Not leftItem.IndexInSegue = 1 Or Not leftItem.IsSweeper) Then

				leftItem.LogItem.IsDroppable = False
				leftItem.LogItem.IsTrimmable = False
				' The left item's extro is moved to meet the new start. Example: left starts at 0
				' s with an original relative extro of 28 s and the new start is 25 s, giving
				' ExtroOffset = -3 s.
				leftItem.LogItem.ExtroOffset = newStartOffsetPosition - (leftItem.StartTimeInSegue + leftItem.LogItem.OriginalRelativeExtro)
				' Adjusting an extro also gives an unchained item the Plus50 chain type. An item
				' already chained keeps its type.
				If leftItem.LogItem.ChainType = LogItemChainTypeEnum.None Then
					leftItem.LogItem.ChainType = LogItemChainTypeEnum.Auto
				End If
				leftItem.LogItem.SaveNeeded = True
				If rightItem IsNot Nothing AndAlso rightItem IsNot Nothing AndAlso Not rightItem.IsStartPinnedToPrevious Then
					' The moved item's own extro is set to meet the right item's start. Example:
					' right starts at 50 s, new start 27 s, relative extro 20 s, giving
					' ExtroOffset = 3 s.
					.LogItem.ExtroOffset = rightItem.StartTimeInSegue - (newStartOffsetPosition + .LogItem.OriginalRelativeExtro)
					If .LogItem.ChainType = LogItemChainTypeEnum.None Then
						.LogItem.ChainType = LogItemChainTypeEnum.Auto
					End If
					.LogItem.IsDroppable = False
					.LogItem.SaveNeeded = True
				End If
			' Moving a sweeper. If it still starts at or before the right item, both keep their
			' order. Otherwise the left item's extro jumps to the right item's start and the
			' sweeper is offset from there.
			ElseIf .IsSweeper And rightItem IsNot Nothing Then

				'Moving a defacto sweeper. If not enough room, don't allow the move
				If newStartOffsetPosition <= rightItem.StartTimeInSegue Then
					'We have room to put the tracks in the same positions as before
					.LogItem.StartOffset = TimeSpan.FromSeconds(-1)
					If leftItem.LogItem.MediaItem IsNot Nothing Then
						leftItem.LogItem.ExtroOffset = newStartOffsetPosition - (leftItem.StartTimeInSegue + leftItem.LogItem.OriginalRelativeExtro)
						If leftItem.LogItem.ChainType = LogItemChainTypeEnum.None Then
							leftItem.LogItem.ChainType = LogItemChainTypeEnum.Auto
						End If
						leftItem.LogItem.SaveNeeded = True
					End If
					.LogItem.ExtroOffset = rightItem.StartTimeInSegue - (newStartOffsetPosition + .LogItem.OriginalRelativeExtro)
					.LogItem.IsTrimmable = False
					.LogItem.IsDroppable = False
					.LogItem.SaveNeeded = True
				Else
					'Adjust the left item to be before the sweeper and have the sweeper adjusted to the vacated position of the left item
					leftItem.LogItem.ExtroOffset = rightItem.StartTimeInSegue - (leftItem.StartTimeInSegue + leftItem.LogItem.OriginalRelativeExtro)
					If leftItem.LogItem.ChainType = LogItemChainTypeEnum.None Then
						leftItem.LogItem.ChainType = LogItemChainTypeEnum.Auto
					End If
					leftItem.LogItem.SaveNeeded = True
					.LogItem.ExtroOffset = TimeSpan.Zero
					' The StartOffset is relative to the right item's start. Example: right starts
					' at 40 s and the new start is 43 s, giving StartOffset = 3 s.
					.LogItem.StartOffset = newStartOffsetPosition - rightItem.StartTimeInSegue
					.LogItem.IsDroppable = False
					.LogItem.SaveNeeded = True
				End If
			' This branch is reached in two cases: a non-sweeper at index 2 whose left item is a
			' sweeper at index 1, or a sweeper with no right neighbour at index 2 or later.
			ElseIf .IndexInSegue >= 2 Then


				'Adding left item to the item prior (not pre-amble or X1 intro-only junk item targeted).

				Dim leftLeftItem As SegueEditorItem = segueItems(.IndexInSegue - 2)

				' The move stays at or after the left item's start. The left item keeps its place,
				' the left-left item's extro is pinned to it, and the left item's extro follows
				' the moved item.
				If newStartOffsetPosition >= leftItem.StartTimeInSegue Then
					'Position the 'left item' with a start offset of -1 so it gets it's length and set it's extro to the new position 
					leftItem.LogItem.StartOffset = TimeSpan.FromSeconds(-1)
					leftLeftItem.LogItem.ExtroOffset = leftItem.StartTimeInSegue - (leftLeftItem.StartTimeInSegue + leftLeftItem.LogItem.OriginalRelativeExtro)
					If leftLeftItem.LogItem.ChainType = LogItemChainTypeEnum.None Then
						leftLeftItem.LogItem.ChainType = LogItemChainTypeEnum.Auto
					End If
					leftLeftItem.LogItem.IsDroppable = False
					leftLeftItem.LogItem.SaveNeeded = True
					leftItem.LogItem.ExtroOffset = newStartOffsetPosition - (leftItem.StartTimeInSegue + leftItem.LogItem.OriginalRelativeExtro)
					leftItem.LogItem.IsDroppable = False
					leftItem.LogItem.SaveNeeded = True
				Else
					'Adjust the left-left item to go after the target in the vacated space (to be created) and the left item to start right at the target item begin point
					If leftLeftItem.LogItem.MediaItem IsNot Nothing Then
						'Only adjust if the left-left item actually had a length
						leftLeftItem.LogItem.ExtroOffset = newStartOffsetPosition - (leftLeftItem.StartTimeInSegue + leftLeftItem.LogItem.OriginalRelativeExtro)
						If leftLeftItem.LogItem.ChainType = LogItemChainTypeEnum.None Then
							leftLeftItem.LogItem.ChainType = LogItemChainTypeEnum.Auto
						End If
						leftLeftItem.LogItem.IsDroppable = False
						leftLeftItem.LogItem.SaveNeeded = True
					End If
					leftItem.LogItem.ExtroOffset = TimeSpan.Zero
					' The left item now starts at the moved item's start and is offset forward by
					' the gap. Example: left at 20 s and new start 17 s give StartOffset = 3 s.
					leftItem.LogItem.StartOffset = leftItem.StartTimeInSegue - newStartOffsetPosition
					leftItem.LogItem.IsDroppable = False
					leftItem.LogItem.SaveNeeded = True
				End If
			End If
			SegueEditor.IsEdited = True
			' IsEdited is set before the timings are recomputed from the changed log items.
			' SegueItems is copied again here, not reused from the snapshot.
			Await _SegueEditor.UpdateSegueItemTimingsAsync(_SegueEditor.SegueItems.ToList())
		End With


	End Sub

	Private Sub HandleSegItemUp(element As FrameworkElement, position As Point)
		If _SegueEditor Is Nothing Then Return
		Dim item As SegueEditorItem = TryCast(element.DataContext, SegueEditorItem)
		If item Is Nothing Then Return
		element.ReleaseMouseCapture()
		With item
			' The press time is reset to -1 s so later moves with no new press are ignored by
			' HandleSegItemMove.
			If .LeftMouseDownTime >= TimeSpan.Zero Then
				Dim newPos As TimeSpan = SegueEditor.FirstVisibleTime + TimeSpan.FromTicks(position.X / element.ActualWidth * _SegueEditor.VisibleLength.Ticks)
				' The item was moved when it is released more than 0.2 s along the timeline from
				' where it was pressed.
				Dim wasMoved As Boolean = Not IsTimeNear(.LeftMouseDownTime, newPos, 0.2)
				item.LeftMouseDownTime = TimeSpan.FromSeconds(-1)
				' With AutoStartPlayback on, playback starts; otherwise the segue is stopped.
				' Either way this happens only when the item was moved.
				If CurrentUser?.Preferences?.SegEdit?.AutoStartPlayback Then
					If (wasMoved) Then
						_SegueEditor.StartPlayback()
					End If
				Else
					If wasMoved Then _SegueEditor.StopSegueAsyncByUser()
				End If

			End If

		End With

	End Sub

	Private Sub SegueItem_OnMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
		With CType(sender, FrameworkElement)
			.ReleaseMouseCapture()
			Dim c = e.GetPosition(CType(sender, IInputElement))
			HandleSegItemUp(CType(sender, FrameworkElement), c)
		End With
	End Sub

	Private Sub SegueItem_OnTouchUp(sender As Object, e As TouchEventArgs)
		e.Handled = True
		With CType(sender, FrameworkElement)
			.ReleaseMouseCapture()
			Dim tp As Point = e.GetTouchPoint(CType(sender, IInputElement)).Position
			HandleSegItemUp(CType(sender, FrameworkElement), tp)
		End With
	End Sub

	Private Sub SegueEditorView_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
		Try
			' Taking focus on any press lets PreviewKeyDown receive the Space, Enter, N and Escape
			' keys.
			Me.Focus()
		Catch ex As Exception

		End Try
	End Sub

	Private Sub SegueEditorView_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
		If _SegueEditor Is Nothing Then Return
		With _SegueEditor
			Select Case e.Key
				Case Key.Space
					'\#To stop 'Play' being executing while the View tile has main focus
					UpdateUserLastActive()
					' Shift+Space runs the secondary action; plain Space runs the primary one.
					' Both are taken in preview, so child controls never see the key.
					If (e.KeyboardDevice.Modifiers And ModifierKeys.Shift) Then
						'Secondary action play for play previous?
						.SecondaryActionCommand.Execute()
						e.Handled = True
					Else
						.PrimaryActionCommand.Execute()
						e.Handled = True
					End If

				' Enter and Escape act only while a confirmation is showing. Otherwise they pass
				' on.
				Case Key.Enter
					If .ShowConfirmActions Then
						.ConfirmActionCommand.Execute()
						e.Handled = True
					End If

				' N starts the next item only when no confirmation is pending and the editor
				' allows it.
				Case Key.N
					If Not (.ShowConfirmActions) And .CanStartNextItem Then
						.StartNextItemCommand.Execute()
						e.Handled = True

						Return
					End If
				Case Key.Escape
					If .ShowConfirmActions Then
						.DeclineActionCommand.Execute()
						e.Handled = True

						Return
					End If
			End Select
		End With
	End Sub

	Private Sub VolumePoint_OnMouseDown(sender As Object, e As MouseButtonEventArgs)
		UpdateUserLastActive()
		e.Handled = True
		If _SegueEditor Is Nothing Then Return

		Dim p = CType(sender, FrameworkElement)
		With p
			Dim v = TryCast(.DataContext, SegueEditorItem.VolumeInstruction)
			If v Is Nothing Then Return
			Dim c = HelperWpf.FindParent(Of ItemsPresenter)(p) 'Get the containing ItemsPresenter
			If c Is Nothing Then Return 'Dragging a volume point in the Segue.OutroVolume collection didn't get a container.
			Dim i = TryCast(c.DataContext, SegueEditorItem)
			If Not i Is Nothing Then
				'Dragging a volume point in the Segue.IntroVolume collection.
				'There is a container we can use to get a relative position in the item
				If e.LeftButton Then
					'Capture the mouse
					Dim pos = e.GetPosition(sender)
					.CaptureMouse()

				End If
			End If
		End With
	End Sub

	Private Async Sub VolumePoint_OnMouseMove(sender As Object, e As MouseEventArgs)
		e.Handled = True
		If e.LeftButton = MouseButtonState.Released OrElse _SegueEditor Is Nothing Then Return

		Dim p = CType(sender, FrameworkElement)
		Dim v = TryCast(p.DataContext, SegueEditorItem.VolumeInstruction)
		If v Is Nothing Then Return
		Dim c = HelperWpf.FindParent(Of ItemsPresenter)(p) 'Get the containing ItemsPresenter
		If c Is Nothing Then Return
		Dim item = TryCast(c.DataContext, SegueEditorItem)
		If item Is Nothing Then Return

		'Find the matching instruction in the item
		v = item.VolumeInstructions.Where(Function(i) i.StartVolumePoint.Reference = v.StartVolumePoint.Reference AndAlso i.EndVolumePoint.Reference = v.EndVolumePoint.Reference).FirstOrDefault()
		If v Is Nothing Then Return

		' Capture is taken only if nothing else holds the mouse, so a move arriving without a
		' prior press still tracks the drag.
		If Mouse.Captured Is Nothing Then
			p.CaptureMouse()
		End If

		'Work out the limits the point can be moved between
		Dim minPosition As TimeSpan = item.LogItem.EffectiveAbsoluteMediaStart
		Dim maxPosition As TimeSpan = item.LogItem.EffectiveAbsoluteMediaEnd
		With item.VolumeInstructions
			Dim index As Integer = .IndexOf(v)
			' The start point of the first instruction is pinned to the media start and the end
			' point of the last to the media end. Inner points may move only between the matching
			' points of their neighbours.
			If p.Tag = "Start" Then
				If index = 0 Then
					minPosition = item.LogItem.EffectiveAbsoluteMediaStart
					maxPosition = minPosition
				ElseIf index > 0 Then
					minPosition = .Item(index - 1).StartVolumePoint.Position
					If index < .Count - 1 Then
						maxPosition = .Item(index + 1).StartVolumePoint.Position
					End If
				End If
				item.SetAllRelatedPointsAutoGenerated(v.StartVolumePoint, False)
			Else
				If index = .Count - 1 Then
					minPosition = item.LogItem.EffectiveAbsoluteMediaEnd
					maxPosition = minPosition
				Else
					If index > 0 Then
						minPosition = .Item(index - 1).EndVolumePoint.Position
					End If
					If index < .Count - 1 Then
						maxPosition = .Item(index + 1).EndVolumePoint.Position
					End If
				End If
				item.SetAllRelatedPointsAutoGenerated(v.EndVolumePoint, False)
			End If
		End With

		Dim pos = e.GetPosition(c)
		With v
			' Volume comes from the vertical position with the top at 100 and the bottom at 0.
			' Example: a point a quarter of the way down gives 75.
			Dim volume As Double = ToRange(100.0 * (1.0 - pos.Y / c.ActualHeight), 0.0, 100.0)

			'Work out the visible part of the item
			Dim visibleStart As TimeSpan = TimeSpan.Zero
			' Only the visible part of the item is spread across the container width. Example:
			' item 10 s to 40 s in the segue and view 15 s to 35 s give 5 s to 25 s into the item.
			' Half width then means 15 s, before the media start is added.
			If item.StartTimeInSegue < _SegueEditor.FirstVisibleTime Then
				visibleStart = _SegueEditor.FirstVisibleTime - item.StartTimeInSegue
			End If
			Dim visibleEnd As TimeSpan = item.DisplayLength
			If item.EndTimeInSegue > _SegueEditor.LastVisibleTime Then
				visibleEnd = _SegueEditor.LastVisibleTime - item.StartTimeInSegue
			End If
			Dim newPosition As TimeSpan = visibleStart + TimeSpan.FromTicks((visibleEnd - visibleStart).Ticks * (pos.X / c.ActualWidth))
			newPosition += item.LogItem.EffectiveAbsoluteMediaStart
			newPosition = ToRange(newPosition, minPosition, maxPosition)

			If p.Tag = "Start" Then
				.StartVolumePoint.IsAutoGenerated = False
				' When both ends share a point type, they are both marked as user-set so neither
				' is regenerated on its own.
				If .StartVolumePoint.PointType = .EndVolumePoint.PointType Then
					.EndVolumePoint.IsAutoGenerated = False
				End If
				item.SetAllRelatedPointsAutoGenerated(.StartVolumePoint, False)
				.StartVolumePoint.Volume = CSng(volume)
				.StartVolumePoint.Position = newPosition
			Else
				.EndVolumePoint.IsAutoGenerated = False
				If .StartVolumePoint.PointType = .EndVolumePoint.PointType Then
					.StartVolumePoint.IsAutoGenerated = False
				End If
				item.SetAllRelatedPointsAutoGenerated(.EndVolumePoint, False)
				.EndVolumePoint.Volume = CSng(volume)
				.EndVolumePoint.Position = newPosition
			End If

			' The edited points are written back to the log item before it is flagged for saving.
			Await item.SetVolumePointsIntoLogItemAsync()
			item.LogItem.SaveNeeded = True
			SegueEditor.IsEdited = True
		End With
	End Sub

	Private Sub VolumePoint_OnMouseUp(sender As Object, e As MouseButtonEventArgs)
		e.Handled = True
		Dim p = CType(sender, FrameworkElement)
		Dim v = TryCast(p.DataContext, SegueEditorItem.VolumeInstruction)
		If Not v Is Nothing Then
			If e.ChangedButton = MouseButton.Left Then
				'Stop capturing the mouse
				p.ReleaseMouseCapture()
			End If
		End If
	End Sub

	Private _RemoveVolumeInstructionStartCommand As New DelegateCommand(Of Object)(AddressOf RemoveVolumeInstructionStartBySyncLock)
	Public ReadOnly Property RemoveVolumeInstructionStartCommand() As DelegateCommand(Of Object)
		Get
			Return _RemoveVolumeInstructionStartCommand
		End Get
	End Property

	Private _RemoveVolumeInstructionEndCommand As New DelegateCommand(Of Object)(AddressOf RemoveVolumeInstructionEndBySyncLock)
	Public ReadOnly Property RemoveVolumeInstructionEndCommand As DelegateCommand(Of Object)
		Get
			Return _RemoveVolumeInstructionEndCommand
		End Get
	End Property

	Private Async Sub RemoveVolumeInstructionStartBySyncLock(sender As Object)
		If _SegueEditor Is Nothing Then Return

		Dim p = CType(sender, FrameworkElement)
		Dim v = TryCast(p.DataContext, SegueEditorItem.VolumeInstruction)
		If v Is Nothing Then Return
		Dim c = HelperWpf.FindParent(Of ItemsPresenter)(p)
		If c Is Nothing Then Return
		Dim item = TryCast(c.DataContext, SegueEditorItem)
		If item Is Nothing Then Return

		v = item.VolumeInstructions.Where(Function(i) i.StartVolumePoint.Reference = v.StartVolumePoint.Reference AndAlso i.EndVolumePoint.Reference = v.EndVolumePoint.Reference).FirstOrDefault()
		If v Is Nothing Then Return

		item.SetAllRelatedPointsAutoGenerated(v.StartVolumePoint, False)
		item.SetAllRelatedPointsAutoGenerated(v.EndVolumePoint, False)
		If Await item.RemoveVolumeInstructionStartBySyncLockAsync(v) Then
			SegueEditor.IsEdited = True
		End If
	End Sub

	Private Async Sub RemoveVolumeInstructionEndBySyncLock(sender As Object)
		If _SegueEditor Is Nothing Then Return

		Dim p = CType(sender, FrameworkElement)
		Dim v = TryCast(p.DataContext, SegueEditorItem.VolumeInstruction)
		If v Is Nothing Then Return
		Dim c = HelperWpf.FindParent(Of ItemsPresenter)(p)
		If c Is Nothing Then Return
		Dim item = TryCast(c.DataContext, SegueEditorItem)
		If item Is Nothing Then Return

		v = item.VolumeInstructions.Where(Function(i) i.StartVolumePoint.Reference = v.StartVolumePoint.Reference AndAlso i.EndVolumePoint.Reference = v.EndVolumePoint.Reference).FirstOrDefault()
		If v Is Nothing Then Return

		If Await item.RemoveVolumeInstructionEndBySyncLockAsync(v) Then
			SegueEditor.IsEdited = True
		End If
	End Sub

	Private Async Sub VolumeLine_OnMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
		UpdateUserLastActive()
		e.Handled = True
		If _SegueEditor Is Nothing Then Return

		Dim line = CType(sender, FrameworkElement)
		Dim v = TryCast(line.DataContext, SegueEditorItem.VolumeInstruction)
		If v Is Nothing Then Return
		Dim c = HelperWpf.FindParent(Of ItemsPresenter)(line)
		If c Is Nothing Then Return
		Dim item = TryCast(c.DataContext, SegueEditorItem)
		If item Is Nothing Then Return

		Dim pos = e.GetPosition(c)

		'Work out the visible part of the item
		Dim visibleStart As TimeSpan = TimeSpan.Zero
		If item.StartTimeInSegue < _SegueEditor.FirstVisibleTime Then
			visibleStart = _SegueEditor.FirstVisibleTime - item.StartTimeInSegue
		End If
		Dim visibleEnd As TimeSpan = item.DisplayLength
		If item.EndTimeInSegue > _SegueEditor.LastVisibleTime Then
			visibleEnd = _SegueEditor.LastVisibleTime - item.StartTimeInSegue
		End If
		Dim newPosition As TimeSpan = visibleStart + TimeSpan.FromTicks((visibleEnd - visibleStart).Ticks * (pos.X / c.ActualWidth))
		newPosition += item.LogItem.EffectiveAbsoluteMediaStart
		' A point added by clicking the line is kept between the clicked instruction's two ends.
		newPosition = ToRange(newPosition, v.StartVolumePoint.Position, v.EndVolumePoint.Position)
		Dim volume As Double = ToRange(100.0 * (1.0 - pos.Y / c.ActualHeight), 0.0, 100.0)

		Dim pointType As MediaVolumePoint.PointTypeEnum = v.StartVolumePoint.PointType
		' The new point's type comes from the start point by default. Item 0 uses the end point's
		' type. Item 1 uses it from halfway along the item when the segue has three or more items.
		Select Case item.IndexInSegue
			Case 0
				pointType = v.EndVolumePoint.PointType
			Case 1
				If _SegueEditor.SegueItems.Count >= 3 Then
					If newPosition.Ticks >= (item.EndTimeInSegue - item.StartTimeInSegue).Ticks / 2 Then
						pointType = v.EndVolumePoint.PointType
					End If
				End If
			Case 2
		End Select

		' The new point goes straight after the clicked instruction, keeping the collection in
		' time order.
		item.InsertVolumeInstructionBySyncLock(item.VolumeInstructions.IndexOf(v) + 1, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.CustomReferenceBase, newPosition, CSng(volume), pointType, False))
		Await item.SetVolumePointsIntoLogItemAsync()
		item.LogItem.SaveNeeded = True
		SegueEditor.IsEdited = True
	End Sub

	Private Sub VolumeLine_OnMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
		e.Handled = True
	End Sub

#Region "IViewTilePreferences"
	Private _TilePreferences As New SegEditTilePreferences
	Public Property TilePreferences As PreferencesBase
		Get
			Return Me._TilePreferences
		End Get
		Set(value As PreferencesBase)
			If (_TilePreferences Is Nothing OrElse Not _TilePreferences.Equals(value)) Then
				_TilePreferences = CType(value, SegEditTilePreferences)
				NotifyPropertyChanged("TilePreferences")
				NotifyPropertyChanged("SegEditTilePreferences")
			End If
		End Set
	End Property
	Public ReadOnly Property SegEditTilePreferences As SegEditTilePreferences
		Get
			Return _TilePreferences
		End Get
	End Property

	Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
		'Reset all the defaults - in this case - by just creating a new instance of this class.
		TilePreferences = New SegEditTilePreferences
	End Sub
#End Region

#Region "IJogable"
	Public Sub DoJog(jog As IJogable.JogDirection) Implements IJogable.DoJog
		' Wait(0) does not block: a jog arriving while another is being handled is dropped, not
		' queued.
		If Not _JogSemaphore.Wait(0) Then Return
		Dim position As TimeSpan
		Try

			position = SegueEditor.CurrentPosition
			' At or before zero, a jog starts playback instead of seeking.
			If position <= TimeSpan.Zero Then
				SegueEditor.PlaySegueCommand.Execute()
			Else
				Select Case jog
					Case IJogable.JogDirection.Backwards
						Dim newPosition As TimeSpan = position.Add(TimeSpan.FromSeconds(-1))
						' The seek is not awaited, so the semaphore is released before it finishes
						' and exceptions from the seek do not reach the Catch.
						SegueEditor.SeekSegueAsync(newPosition)

					Case IJogable.JogDirection.Forwards
						Dim newPosition As TimeSpan = position.Add(TimeSpan.FromSeconds(1))
						SegueEditor.SeekSegueAsync(newPosition)

				End Select
			End If
		Catch ex As Exception

		Finally
			_JogSemaphore.Release()
		End Try
	End Sub

	Public Sub DoShuttleChanged(shuttleAmount As Integer) Implements IJogable.DoShuttleChanged
		If Not _JogSemaphore.Wait(0) Then Return
		Dim position As TimeSpan
		Try

			position = SegueEditor.CurrentPosition
			If position <= TimeSpan.Zero Then
				SegueEditor.PlaySegueCommand.Execute()
			Else
				' Each shuttle step seeks by shuttleAmount whole seconds from the current
				' position.
				Dim newPosition As TimeSpan = position.Add(TimeSpan.FromSeconds(shuttleAmount))
				SegueEditor.SeekSegueAsync(newPosition)

			End If
		Catch ex As Exception

		Finally
			_JogSemaphore.Release()
		End Try
	End Sub

	Public Sub DoShuttleStart(shuttleAmount As Integer) Implements IJogable.DoShuttleStart

	End Sub


	Public Sub DoShuttleFinish() Implements IJogable.DoShuttleFinish
	End Sub

	Public Sub DoPlayPause() Implements IMediaView.DoPlayPause
	End Sub
	Public Sub DoPlayHook() Implements IMediaView.DoPlayHook
	End Sub

#End Region

	Friend Enum ClampEdgeEnum As Integer
		LeftEdge = 0
		RightEdge = 1
	End Enum

	Friend Enum ClampTypeEnum As Integer
		NoLeft = 0
		NoRight = 1
	End Enum

End Class
