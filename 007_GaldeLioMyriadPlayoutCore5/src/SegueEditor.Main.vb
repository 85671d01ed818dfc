Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.SmoothStream5
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands

''' <summary>
''' The segue editor: the few log items around a transition (SegueItems) laid out on one timeline
''' by their starts and extros. It plays them together through its own preview engine from any point
''' of the timeline (CurrentPosition runs by the clock, each item's player starts and stops as the
''' position enters and leaves it, with the item's volume points as fades), records a voice link into
''' a segue item while the items round it play, and saves the edited log items back to the log.
''' </summary>
Partial Public Class SegueEditor

    Public Enum StatusEnum
        Stopped
        Playing
        Recording
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event StatusChanged(sender As SegueEditor, newStatus As StatusEnum)
    Public Event SegueSaved(sender As SegueEditor, items As LogItems)
    ''' <summary>The user did something in the editor (for the other tiles' idea of who is active).</summary>
    Public Event UserActive(sender As Object, e As EventArgs)

    ''' <summary>Players of the preview engine: one for each item a segue can hold.</summary>
    Private Const SEGUE_PLAYERS As Integer = 4
    ''' <summary>The volume changes set on a player from an item's volume points are numbered from here.</summary>
    Private Const VOLUME_POINT_CHANGE_BASE As Integer = 1000

    Private ReadOnly _MyriadDatabaseBase As MyriadDatabaseBase
    Private ReadOnly _RemoteMode As Boolean
    Private _Log As ILog
    Private _StationId As Integer = -1
    Private _AttributesStationId As Integer
    Private _ReadPeakFilesLastTime As Boolean
    Private _SavingNewRecordingInProgress As Boolean
    Private _SaveSegueInProgress As Boolean
    Private _UpdateSegueItemTimingsInProgress As Boolean
    ''' <summary>The segue item being recorded into; -1 while not recording.</summary>
    Private _RecordingSegueItemIndex As Integer = -1
    Private _RecordingFilename As String
    Private WithEvents _LoadPeakFilesTimer As New Timers.Timer(500) With {.AutoReset = False}
    Private WithEvents _PositionTimer As New Timers.Timer(50) With {.AutoReset = True}
    Private ReadOnly _PositionSemaphore As New SemaphoreSlim(1)
    Private ReadOnly _PlayClock As New Stopwatch
    Private _PlayFrom As TimeSpan
    ''' <summary>The players of the items sounding now, by their index in the segue.</summary>
    Private ReadOnly _ItemPlayers As New Dictionary(Of Integer, MediaPlayerBase)
    ''' <summary>Clones of the items as displayed, to go back to when the edits are thrown away.</summary>
    Private _OriginalLogItems As New List(Of LogItem)
    Private _PendingConfirmAction As Func(Of Task)
    Private _PendingDeclineAction As Func(Of Task)

    Public Sub New(database As MyriadDatabaseBase, remoteMode As Boolean)
        _MyriadDatabaseBase = database
        _RemoteMode = remoteMode
        PlaySegueCommand = New DelegateCommand(AddressOf StartPlayback, Function() Status = StatusEnum.Stopped AndAlso SegueItems.Any)
        StopSeguePlaybackCommand = New DelegateCommand(Async Sub() Await StopPlaybackPromptSaveAsync(), Function() Status = StatusEnum.Playing)
        StopSegueRecordingCommand = New DelegateCommand(Async Sub() Await StopRecordingAndSaveAsync(), Function() Status = StatusEnum.Recording)
        PrimaryActionCommand = New DelegateCommand(AddressOf PrimaryAction)
        SecondaryActionCommand = New DelegateCommand(AddressOf SecondaryAction)
        ConfirmActionCommand = New DelegateCommand(Async Sub() Await RunPendingActionAsync(_PendingConfirmAction), Function() ShowConfirmActions)
        DeclineActionCommand = New DelegateCommand(Async Sub() Await RunPendingActionAsync(_PendingDeclineAction), Function() ShowConfirmActions)
        StartNextItemCommand = New DelegateCommand(AddressOf StartNextItem, Function() CanStartNextItem)
    End Sub

#Region "Station, log and user"

    ''' <summary>The station whose log the segues come from; setting it opens that station's log.</summary>
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If _StationId = value Then Return
            _StationId = value
            _Log = If(value >= 0, _MyriadDatabaseBase?.GetSharedPlayoutLog(value, True), Nothing)
            NotifyPropertyChanged(NameOf(StationId))
            NotifyPropertyChanged(NameOf(Log))
        End Set
    End Property

    Public Property AttributesStationId As Integer
        Get
            Return _AttributesStationId
        End Get
        Set(value As Integer)
            If _AttributesStationId = value Then Return
            _AttributesStationId = value
            NotifyPropertyChanged(NameOf(AttributesStationId))
        End Set
    End Property

    Public ReadOnly Property Log As ILog
        Get
            Return _Log
        End Get
    End Property

    ''' <summary>The user editing; their segue preferences give the preview lead-in and the recording trigger.</summary>
    Public Property CurrentUser As MyriadUser

#End Region

#Region "State"

    Private _Status As StatusEnum = StatusEnum.Stopped
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Private Set(value As StatusEnum)
            If _Status = value Then Return
            _Status = value
            NotifyPropertyChanged(NameOf(Status))
            NotifyPropertyChanged(NameOf(IsDeletable))
            NotifyPropertyChanged(NameOf(CanStartNextItem))
            RaiseAllCommandsCanExecute()
            RaiseEvent StatusChanged(Me, value)
        End Set
    End Property

    Private _IsEdited As Boolean
    ''' <summary>The segue has edits not yet saved; a new segue is not displayed over them.</summary>
    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Set(value As Boolean)
            If _IsEdited = value Then Return
            _IsEdited = value
            NotifyPropertyChanged(NameOf(IsEdited))
            NotifyPropertyChanged(NameOf(HasEdits))
            NotifyPropertyChanged(NameOf(IsDeletable))
            If value Then RaiseEvent UserActive(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>Some item of the segue needs saving to the log.</summary>
    Public ReadOnly Property HasEdits As Boolean
        Get
            Return SegueItems.Any(Function(i) i.LogItem IsNot Nothing AndAlso i.LogItem.SaveNeeded)
        End Get
    End Property

    ''' <summary>The edits may be thrown away (nothing is playing or recording).</summary>
    Public ReadOnly Property IsDeletable As Boolean
        Get
            Return Status = StatusEnum.Stopped AndAlso IsEdited
        End Get
    End Property

    ''' <summary>A segue is being read and laid out.</summary>
    Public Property IsUpdating As Boolean

    ''' <summary>The segue's media files are being checked.</summary>
    Public Property CheckingMediaPresent As Boolean

    Private _PeakFileScanNeeded As Boolean
    ''' <summary>Some item's media has no peak file yet, so its waveform cannot show.</summary>
    Public Property PeakFileScanNeeded As Boolean
        Get
            Return _PeakFileScanNeeded
        End Get
        Set(value As Boolean)
            If _PeakFileScanNeeded = value Then Return
            _PeakFileScanNeeded = value
            NotifyPropertyChanged(NameOf(PeakFileScanNeeded))
        End Set
    End Property

    ''' <summary>The items of the segue being edited, in log order.</summary>
    Public ReadOnly Property SegueItems As New ObservableCollection(Of SegueEditorItem)

    Private Sub ClearState()
        _PositionTimer.Stop()
        _PlayClock.Reset()
        _ItemPlayers.Clear()
        _RecordingSegueItemIndex = -1
        _OriginalLogItems = New List(Of LogItem)
        SetConfirmActions(Nothing, Nothing)
        CurrentPosition = TimeSpan.Zero
    End Sub

    ''' <summary>Empties the timeline (on the UI thread).</summary>
    Private Sub ClearSegueView()
        SegueItems.Clear()
    End Sub

    ''' <summary>
    ''' Takes a new segue's items as the ones to edit: the timeline spans them all and the view
    ''' shows the transitions with the user's margin either side; the play position starts where a
    ''' preview would.
    ''' </summary>
    Private Sub ResetSegueView(items As List(Of SegueEditorItem))
        _OriginalLogItems = items.Where(Function(i) i.LogItem IsNot Nothing).Select(Function(i) LogItem.CloneForSimpleEdit(i.LogItem)).ToList
        Dim total = If(items.Any, items.Max(Function(i) i.EndTimeInSegue), TimeSpan.Zero)
        Dim margin = TimeSpan.FromSeconds(If(CurrentUser?.Preferences?.SegEdit?.ViewMarginSeconds, 10))
        Dim firstTransition = If(items.Count > 1, items(1).StartTimeInSegue, TimeSpan.Zero)
        Dim lastTransition = If(items.Any, items.Last.StartTimeInSegue, TimeSpan.Zero)
        SetViewTiming(total, firstTransition - margin, lastTransition - firstTransition + margin + margin)
        CurrentPosition = PreviewStartPosition(items)
    End Sub

    ''' <summary>
    ''' Peak files are read later (by the peak file timer) for items whose media has one; an item
    ''' shown before keeps the waveform it had. False when the item needs no reading.
    ''' </summary>
    Private Function SegueItemNeedsPeakFile(segueItem As SegueEditorItem, existingPeakFile As PeakFile) As Boolean
        If existingPeakFile IsNot Nothing Then
            segueItem.PeakFile = existingPeakFile
            Return False
        End If
        segueItem.PeakFileScanNeeded = Not PeakFile.CheckPeakFileValid(segueItem.LogItem.MediaItem.MediaLocation)
        Return Not segueItem.PeakFileScanNeeded
    End Function

    Private Sub _LoadPeakFilesTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _LoadPeakFilesTimer.Elapsed
        For Each item In SegueItems.ToList.Where(Function(i) i.PeakFile Is Nothing AndAlso Not i.PeakFileScanNeeded AndAlso i.LogItem?.MediaItem IsNot Nothing)
            Dim itemPeakFile As New PeakFile
            If itemPeakFile.ReadAudioPeakFile(item.LogItem.MediaItem.MediaLocation, False) = PeakFile.PeakFileErrorEnum.Ok Then
                item.PeakFile = itemPeakFile
                item.HasDelayLoadedPeakFile = True
            Else
                item.PeakFileScanNeeded = True
                PeakFileScanNeeded = True
            End If
        Next
    End Sub

#End Region

#Region "View timing"

    Private _TotalSegueLength As TimeSpan
    Private _FirstVisibleTime As TimeSpan
    Private _VisibleLength As TimeSpan

    ''' <summary>From the start of the segue's first item to the end of its last.</summary>
    Public ReadOnly Property TotalSegueLength As TimeSpan
        Get
            Return _TotalSegueLength
        End Get
    End Property

    ''' <summary>The segue time at the view's left edge.</summary>
    Public ReadOnly Property FirstVisibleTime As TimeSpan
        Get
            Return _FirstVisibleTime
        End Get
    End Property

    Public ReadOnly Property VisibleLength As TimeSpan
        Get
            Return _VisibleLength
        End Get
    End Property

    Public ReadOnly Property LastVisibleTime As TimeSpan
        Get
            Return _FirstVisibleTime + _VisibleLength
        End Get
    End Property

    ''' <summary>
    ''' Sets the part of the segue in view: at least a second long (or the whole segue when shorter),
    ''' at most the whole segue, and within it.
    ''' </summary>
    Public Sub SetViewTiming(totalSegueLength As TimeSpan, firstVisibleTime As TimeSpan, visibleLength As TimeSpan)
        _TotalSegueLength = Max(totalSegueLength, TimeSpan.Zero)
        _VisibleLength = ToRange(visibleLength, Min(TimeSpan.FromSeconds(1), _TotalSegueLength), _TotalSegueLength)
        _FirstVisibleTime = ToRange(firstVisibleTime, TimeSpan.Zero, _TotalSegueLength - _VisibleLength)
        For Each changed In {NameOf(TotalSegueLength), NameOf(FirstVisibleTime), NameOf(VisibleLength), NameOf(LastVisibleTime)}
            NotifyPropertyChanged(changed)
        Next
    End Sub

    ''' <summary>Doubles the part in view, about its centre.</summary>
    Public Sub ZoomOut()
        SetViewTiming(_TotalSegueLength, _FirstVisibleTime - TimeSpan.FromTicks(_VisibleLength.Ticks \ 2), TimeSpan.FromTicks(_VisibleLength.Ticks * 2))
    End Sub

#End Region

#Region "Preview engine and playback"

    Private _PreviewMediaEngine As MediaEngine
    ''' <summary>The engine the segue plays and records through (the main one, or one of its own).</summary>
    Public Property PreviewMediaEngine As MediaEngine
        Get
            Return _PreviewMediaEngine
        End Get
        Set(value As MediaEngine)
            If _PreviewMediaEngine Is value Then Return
            ' An engine the editor built for itself is closed down once it is let go.
            If _PreviewMediaEngine IsNot Nothing AndAlso _PreviewMediaEngine Is _OwnPreviewEngine Then
                _OwnPreviewEngine = Nothing
                _PreviewMediaEngine.TerminatePlayersAsync()
            End If
            _PreviewMediaEngine = value
            Recorder = If(value?.MediaRecorders.Devices.Count > 0, TryCast(value.MediaRecorders.Devices(1), MediaRecorderAudio), Nothing)
            NotifyPropertyChanged(NameOf(PreviewMediaEngine))
            RaiseAllCommandsCanExecute()
        End Set
    End Property

    Private _OwnPreviewEngine As MediaEngine

    Private WithEvents _Recorder As MediaRecorderAudio
    ''' <summary>The preview engine's recorder, that voice links are recorded on.</summary>
    Public Property Recorder As MediaRecorderAudio
        Get
            Return _Recorder
        End Get
        Private Set(value As MediaRecorderAudio)
            _Recorder = value
            NotifyPropertyChanged(NameOf(Recorder))
        End Set
    End Property

    ''' <summary>
    ''' Builds the editor's own engine from the main engine's settings: one player for each segue
    ''' item on the segue editor's playback output, and a recorder on its recording input.
    ''' </summary>
    Public Async Function CreateMediaEngineAsync(settings As MediaEngineSettings) As Task
        If settings Is Nothing Then Return
        Dim devices As New MediaDevicesSettings With {
            .EditAudio = settings.MediaDevices.EditAudio,
            .RecordAudio = settings.MediaDevices.SegEditRecordAudio,
            .SegEditPlaybackAudio = settings.MediaDevices.SegEditPlaybackAudio,
            .SegEditRecordAudio = settings.MediaDevices.SegEditRecordAudio}
        Dim segueSettings As New MediaEngineSettings(SEGUE_PLAYERS, SEGUE_PLAYERS) With {
            .SmoothStream = settings.SmoothStream, .MediaDevices = devices, .NumberPlayers = SEGUE_PLAYERS}
        Dim deviceType = If(settings.Players.Values.FirstOrDefault?.Type, New PlayerSettings().Type)
        For Each player In segueSettings.Players.Values
            player.SetDevice(deviceType, settings.MediaDevices.SegEditPlaybackAudio)
        Next
        Dim engine As New MediaEngine With {.Settings = segueSettings, .StationId = _StationId}
        If Not Await engine.CreatePlayersAsync(MediaEngine.PlayerTypeEnum.Local, True) Then Return
        engine.CreateRecorders(True)
        PreviewMediaEngine = engine
        _OwnPreviewEngine = engine
    End Function

    Private _CurrentPosition As TimeSpan
    ''' <summary>The play position, in segue time.</summary>
    Public Property CurrentPosition As TimeSpan
        Get
            Return _CurrentPosition
        End Get
        Private Set(value As TimeSpan)
            If _CurrentPosition = value Then Return
            _CurrentPosition = value
            NotifyPropertyChanged(NameOf(CurrentPosition))
        End Set
    End Property

    ''' <summary>Where a preview starts: the user's lead-in before the first transition.</summary>
    Private Function PreviewStartPosition(items As IList(Of SegueEditorItem)) As TimeSpan
        Dim leadIn = TimeSpan.FromSeconds(If(CurrentUser?.Preferences?.SegEdit?.PreviewTime, 10))
        Return Max(If(items.Count > 1, items(1).StartTimeInSegue, TimeSpan.Zero) - leadIn, TimeSpan.Zero)
    End Function

    ''' <summary>Plays the segue from the play position (from the preview lead-in when it is at the start).</summary>
    Public Async Sub StartPlayback()
        If Status <> StatusEnum.Stopped OrElse Not SegueItems.Any OrElse _PreviewMediaEngine Is Nothing Then Return
        RaiseEvent UserActive(Me, EventArgs.Empty)
        Await BeginAsync(If(CurrentPosition > TimeSpan.Zero, CurrentPosition, PreviewStartPosition(SegueItems)), StatusEnum.Playing)
    End Sub

    Private Async Function BeginAsync(fromPosition As TimeSpan, newStatus As StatusEnum) As Task
        _PlayFrom = fromPosition
        CurrentPosition = fromPosition
        Status = newStatus
        _PlayClock.Restart()
        Await UpdatePlayersAsync(fromPosition)
        _PositionTimer.Start()
    End Function

    ''' <summary>Moves the play position; while playing the items sounding there play on from it.</summary>
    Public Async Function SeekSegueAsync(position As TimeSpan) As Task
        position = ToRange(position, TimeSpan.Zero, _TotalSegueLength)
        RaiseEvent UserActive(Me, EventArgs.Empty)
        If Status <> StatusEnum.Playing Then
            CurrentPosition = position
            Return
        End If
        Await _PositionSemaphore.WaitAsync
        Try
            Await CloseItemPlayersAsync()
            _PlayFrom = position
            _PlayClock.Restart()
            CurrentPosition = position
            Await UpdatePlayersAsync(position)
        Finally
            _PositionSemaphore.Release()
        End Try
    End Function

    Private Async Sub _PositionTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PositionTimer.Elapsed
        If Status = StatusEnum.Stopped OrElse Not _PositionSemaphore.Wait(0) Then Return
        Dim reachedEnd As Boolean
        Try
            CurrentPosition = _PlayFrom + _PlayClock.Elapsed
            Await UpdatePlayersAsync(CurrentPosition)
            reachedEnd = Status = StatusEnum.Playing AndAlso CurrentPosition >= _TotalSegueLength
        Catch ex As Exception
            ___BRDebug.ReportError("following the segue's play position", ex, True)
        Finally
            _PositionSemaphore.Release()
        End Try
        If reachedEnd Then Await StopPlaybackPromptSaveAsync()
    End Sub

    ''' <summary>
    ''' Starts the player of each item the position has entered and closes those of items it has
    ''' left; while recording, the recorder starts as the position reaches the recorded item.
    ''' </summary>
    Private Async Function UpdatePlayersAsync(position As TimeSpan) As Task
        Dim items = SegueItems.ToList
        For i = 0 To items.Count - 1
            Dim item = items(i)
            If i = _RecordingSegueItemIndex Then
                If position >= item.StartTimeInSegue AndAlso Not item.HasStarted Then StartRecorder(item)
                Continue For
            End If
            Dim sounding = item.LogItem?.MediaItem IsNot Nothing AndAlso item.LogItem.MediaItem.HasPlayableContent AndAlso
                           position >= item.StartTimeInSegue AndAlso position < item.EndTimeInSegue
            If sounding AndAlso Not _ItemPlayers.ContainsKey(i) Then
                Await StartItemPlayerAsync(i, item, item.LogItem.EffectiveAbsoluteMediaStart + (position - item.StartTimeInSegue))
            ElseIf Not sounding AndAlso _ItemPlayers.ContainsKey(i) Then
                Dim player = _ItemPlayers(i)
                _ItemPlayers.Remove(i)
                Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
            End If
        Next
    End Function

    ''' <summary>Plays an item on its own preview player from a media position, with its volume points.</summary>
    Private Async Function StartItemPlayerAsync(index As Integer, item As SegueEditorItem, mediaPosition As TimeSpan) As Task
        Dim player As MediaPlayerBase = Nothing
        If _PreviewMediaEngine Is Nothing OrElse Not _PreviewMediaEngine.MediaPlayers.Players.TryGetValue(index + 1, player) Then Return
        _ItemPlayers(index) = player
        Dim params As New MediaPlayerBase.ItemParams(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User, MediaEngCoreShared.PlayMediaSourceEnum.LogView)
        If Not Await player.CueItemAsync(item.LogItem.MediaItem, params) Then Return
        Await player.SeekActualPositionAsync(mediaPosition)
        Dim points = item.VolumeInstructionPoints.ToList
        For k = 0 To points.Count - 2
            Dim fromPoint = points(k), toPoint = points(k + 1)
            If toPoint.Position <= mediaPosition OrElse toPoint.Position <= fromPoint.Position Then Continue For
            Dim startTime = Max(fromPoint.Position, mediaPosition)
            Dim fraction = (startTime - fromPoint.Position).Ticks / (toPoint.Position - fromPoint.Position).Ticks
            Dim startVolume = CSng(fromPoint.Volume + (toPoint.Volume - fromPoint.Volume) * fraction)
            If k = 0 OrElse startTime = mediaPosition Then player.CurrentVolume = startVolume
            Await player.AddOrUpdateVolumeChangeAsync(New VolumeChange(VOLUME_POINT_CHANGE_BASE + k) With {
                .StartTime = startTime, .Duration = toPoint.Position - startTime, .StartVolume = startVolume, .EndVolume = toPoint.Volume, .NotifyVolume = -1})
        Next
        Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
    End Function

    Private Async Function CloseItemPlayersAsync() As Task
        Dim players = _ItemPlayers.Values.ToList
        _ItemPlayers.Clear()
        For Each player In players
            Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
        Next
    End Function

    ''' <summary>Stops playing (or recording, without keeping the recording) and silences the items.</summary>
    Private Async Function StopPlaybackAsync() As Task
        _PositionTimer.Stop()
        _PlayClock.Stop()
        Await _PositionSemaphore.WaitAsync
        Try
            Await CloseItemPlayersAsync()
        Finally
            _PositionSemaphore.Release()
        End Try
        Status = StatusEnum.Stopped
    End Function

    ''' <summary>Stops playing; edits made meanwhile are offered for saving.</summary>
    Private Async Function StopPlaybackPromptSaveAsync() As Task
        Await StopPlaybackAsync()
        If IsEdited Then SetConfirmActions(AddressOf SaveSegueAsync, AddressOf RevertSegueAsync)
    End Function

    ''' <summary>The user stopped the segue: playback stops (offering the edits for saving), a recording is kept.</summary>
    Public Async Sub StopSegueAsyncByUser()
        RaiseEvent UserActive(Me, EventArgs.Empty)
        Select Case Status
            Case StatusEnum.Playing
                Await StopPlaybackPromptSaveAsync()
            Case StatusEnum.Recording
                Await StopRecordingAndSaveAsync()
        End Select
    End Sub

#End Region

#Region "Recording"

    ''' <summary>The segue's voice link: the item a new recording goes into.</summary>
    Private Function RecordableItemIndex() As Integer
        Dim items = SegueItems.ToList
        Return items.FindIndex(Function(i) i.LogItem?.MediaItem IsNot Nothing AndAlso i.LogItem.ItemType = MyriadItemTypes.Voice)
    End Function

    ''' <summary>
    ''' Plays the segue up to its voice link and records a new voice link into it from there, while
    ''' the items round it play; the recording goes to a file of its own until it is kept.
    ''' </summary>
    Private Async Function StartRecordingAsync() As Task
        Dim index = RecordableItemIndex()
        If Status <> StatusEnum.Stopped OrElse _Recorder Is Nothing OrElse index < 0 Then Return
        _RecordingSegueItemIndex = index
        _RecordingFilename = Path.Combine(Path.GetTempPath, $"SegueRecording{Guid.NewGuid:N}.wav")
        SegueItems(index).HasStarted = False
        Await BeginAsync(PreviewStartPosition(SegueItems), StatusEnum.Recording)
    End Function

    Private Sub StartRecorder(item As SegueEditorItem)
        item.HasStarted = True
        Dim prefs = CurrentUser?.Preferences?.SegEdit
        Dim params As New AudioRecorderBase.RecordFileParams With {
            .Filename = _RecordingFilename,
            .DestinationFormat = If(item.LogItem.MediaItem.AudioFormat, _MyriadDatabaseBase?.DatabaseSettings?.Media?.NewAudioFormat),
            .StartMode = If(prefs IsNot Nothing AndAlso prefs.UseLevelTrigger, AudioRecorderBase.RecordFileParams.StartModeEnum.LevelTrigger, AudioRecorderBase.RecordFileParams.StartModeEnum.Immediately),
            .LevelTriggerPercent = If(prefs?.LevelTriggerPercent, -1.0F),
            .WritePeakFile = True}
        If Not _Recorder.RecordItem(item.LogItem.MediaItem, params, MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User) Then
            ___BRDebug.Append("SegueEditor: the recorder did not start", DebugMode.Normal, DebugIndent.None)
        End If
        NotifyPropertyChanged(NameOf(CanStartNextItem))
    End Sub

    ''' <summary>While recording, the item after the voice link may be started by hand (ending the link's speech).</summary>
    Public ReadOnly Property CanStartNextItem As Boolean
        Get
            Return Status = StatusEnum.Recording AndAlso _Recorder IsNot Nothing AndAlso _Recorder.Status = MediaRecorderAudio.StatusEnum.Recording AndAlso
                   _RecordingSegueItemIndex >= 0 AndAlso _RecordingSegueItemIndex < SegueItems.Count - 1
        End Get
    End Property

    ''' <summary>Ends the voice link's speech here: its extro starts now, so the next item starts now too.</summary>
    Private Async Sub StartNextItem()
        If Not CanStartNextItem Then Return
        _Recorder.SetRecordingItemExtroStart(_Recorder.GetExactCurrentPosition())
        IsEdited = True
        Await UpdateSegueItemTimingsAsync(SegueItems.ToList)
    End Sub

    ''' <summary>Stops recording without keeping it, and stops the segue.</summary>
    Private Async Function StopRecordingAsync() As Task
        If _Recorder IsNot Nothing AndAlso _Recorder.Status <> MediaRecorderAudio.StatusEnum.Closed Then
            _Recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
        End If
        _RecordingSegueItemIndex = -1
        Await StopPlaybackAsync()
    End Function

    ''' <summary>Stops recording and keeps it: the recorder saves it and the voice link takes it (see _Recorder_ActionEvent).</summary>
    Private Async Function StopRecordingAndSaveAsync() As Task
        If _Recorder IsNot Nothing AndAlso _Recorder.Status <> MediaRecorderAudio.StatusEnum.Closed Then
            _SavingNewRecordingInProgress = True
            If Not _Recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User) Then _SavingNewRecordingInProgress = False
        End If
        Await StopPlaybackAsync()
    End Function

    ''' <summary>
    ''' A saved recording becomes the voice link's audio: the file replaces the link's media file, the
    ''' media item (its new length and extro) is written to the database, and the segue is laid out
    ''' again with the link's new waveform; the link's log item then needs saving.
    ''' </summary>
    Private Async Sub _Recorder_ActionEvent(sender As MediaRecorderAudio, e As MediaRecorderAudio.RecorderEventArgs) Handles _Recorder.ActionEvent
        If e.Action <> MediaRecorderAudio.RecorderEventArgs.ActionEnum.Saved OrElse Not _SavingNewRecordingInProgress Then Return
        Dim index = _RecordingSegueItemIndex
        _RecordingSegueItemIndex = -1
        Try
            If index < 0 OrElse index >= SegueItems.Count OrElse e.MediaItem Is Nothing Then Return
            Dim item = SegueItems(index)
            Dim mediaItem = e.MediaItem
            File.Copy(_RecordingFilename, mediaItem.MediaLocation, True)
            File.Delete(_RecordingFilename)
            _MyriadDatabaseBase?.MediaBasic.WriteItem(mediaItem)
            item.LogItem.MediaItem = mediaItem
            item.PeakFile = sender.PeakFile
            item.UpdateOriginalsFromLogItem()
            item.LogItem.SaveNeeded = True
            IsEdited = True
            Await UpdateSegueItemTimingsAsync(SegueItems.ToList)
            SetViewTiming(SegueItems.Max(Function(i) i.EndTimeInSegue), _FirstVisibleTime, _VisibleLength)
        Catch ex As Exception
            ___BRDebug.ReportError("keeping the recorded voice link", ex, False)
        Finally
            _SavingNewRecordingInProgress = False
        End Try
    End Sub

#End Region

#Region "Saving"

    ''' <summary>Writes the segue's changed log items to the log and tells the other tiles which they were.</summary>
    Private Async Function SaveSegueAsync() As Task
        If _Log Is Nothing OrElse _SaveSegueInProgress Then Return
        _SaveSegueInProgress = True
        Try
            Dim changed = SegueItems.Select(Function(i) i.LogItem).Where(Function(l) l IsNot Nothing AndAlso l.SaveNeeded).ToList
            Dim saved As New LogItems
            For Each logItem In changed
                If Await Task.Run(Function() _Log.WriteItem(logItem, False)) Then
                    logItem.SaveNeeded = False
                    saved.Add(logItem)
                End If
            Next
            IsEdited = saved.Count < changed.Count
            NotifyPropertyChanged(NameOf(HasEdits))
            RaiseEvent SegueSaved(Me, saved)
        Finally
            _SaveSegueInProgress = False
        End Try
    End Function

    ''' <summary>Throws the edits away: each item goes back to the log item it was displayed with.</summary>
    Private Async Function RevertSegueAsync() As Task
        Dim items = SegueItems.ToList
        For Each item In items
            Dim original = _OriginalLogItems.FirstOrDefault(Function(o) o.Reference = item.LogItem?.Reference)
            If original Is Nothing Then Continue For
            With item.LogItem
                .StartOffset = original.StartOffset
                .ExtroOffset = original.ExtroOffset
                .ChainType = original.ChainType
                .IsDroppable = original.IsDroppable
                .IsTrimmable = original.IsTrimmable
                .VolumePoints = New List(Of MediaVolumePoint)(original.VolumePoints)
                .SaveNeeded = False
            End With
            item.UpdateOriginalsFromLogItem()
        Next
        IsEdited = False
        Await UpdateSegueItemTimingsAsync(items)
    End Function

    Private Sub SetConfirmActions(confirm As Func(Of Task), decline As Func(Of Task))
        _PendingConfirmAction = confirm
        _PendingDeclineAction = decline
        NotifyPropertyChanged(NameOf(ShowConfirmActions))
        ConfirmActionCommand?.RaiseCanExecuteChanged()
        DeclineActionCommand?.RaiseCanExecuteChanged()
    End Sub

    Private Async Function RunPendingActionAsync(action As Func(Of Task)) As Task
        SetConfirmActions(Nothing, Nothing)
        If action IsNot Nothing Then Await action()
    End Function

    ''' <summary>A question (keep the edits?) waits for the user to confirm or decline.</summary>
    Public ReadOnly Property ShowConfirmActions As Boolean
        Get
            Return _PendingConfirmAction IsNot Nothing
        End Get
    End Property

#End Region

#Region "Commands"

    Public ReadOnly Property PlaySegueCommand As DelegateCommand
    Public ReadOnly Property StopSeguePlaybackCommand As DelegateCommand
    Public ReadOnly Property StopSegueRecordingCommand As DelegateCommand
    ''' <summary>Space: play when stopped, stop when playing, keep the recording when recording.</summary>
    Public ReadOnly Property PrimaryActionCommand As DelegateCommand
    ''' <summary>Shift+Space: record the voice link when stopped, play again from the lead-in when playing.</summary>
    Public ReadOnly Property SecondaryActionCommand As DelegateCommand
    Public ReadOnly Property ConfirmActionCommand As DelegateCommand
    Public ReadOnly Property DeclineActionCommand As DelegateCommand
    Public ReadOnly Property StartNextItemCommand As DelegateCommand

    Private Sub PrimaryAction()
        Select Case Status
            Case StatusEnum.Stopped
                StartPlayback()
            Case Else
                StopSegueAsyncByUser()
        End Select
    End Sub

    Private Async Sub SecondaryAction()
        RaiseEvent UserActive(Me, EventArgs.Empty)
        Select Case Status
            Case StatusEnum.Stopped
                Await StartRecordingAsync()
            Case StatusEnum.Playing
                Await SeekSegueAsync(PreviewStartPosition(SegueItems))
        End Select
    End Sub

    Private Sub RaiseAllCommandsCanExecute()
        For Each command As DelegateCommand In {PlaySegueCommand, StopSeguePlaybackCommand, StopSegueRecordingCommand, StartNextItemCommand}
            command?.RaiseCanExecuteChanged()
        Next
    End Sub

#End Region

#Region "IDropTarget"

    ''' <summary>A media item (from the library or grid) may be dropped on a segue item while nothing plays.</summary>
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        dropInfo.Effects = If(Status = StatusEnum.Stopped AndAlso TypeOf dropInfo.Data Is MediaItemViewModel AndAlso DropTargetItem(dropInfo) IsNot Nothing,
                              DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    ''' <summary>The dropped media item replaces the target item's media; the log item then needs saving.</summary>
    Public Async Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        Dim target = DropTargetItem(dropInfo)
        Dim dropped = TryCast(dropInfo.Data, MediaItemViewModel)?.MediaItem
        If target Is Nothing OrElse dropped Is Nothing OrElse Status <> StatusEnum.Stopped Then Return
        If Not MyriadLog.FillLogItemFromMediaItem(target.LogItem, dropped.DeepCopy, dropped.ItemType, MyriadLog.FillLogItemChainTypeEnum.Auto, _MyriadDatabaseBase, _StationId, _AttributesStationId) Then Return
        target.PeakFile = Nothing
        target.UpdateOriginalsFromLogItem()
        target.LogItem.SaveNeeded = True
        IsEdited = True
        Await UpdateSegueItemTimingsAsync(SegueItems.ToList)
        _LoadPeakFilesTimer.Start()
    End Sub

    Private Shared Function DropTargetItem(dropInfo As IDropInfo) As SegueEditorItem
        Return TryCast(TryCast(dropInfo.VisualTarget, FrameworkElement)?.DataContext, SegueEditorItem)
    End Function

#End Region

#Region "IDisposable"

    ''' <summary>Stops the segue, lets its own engine go and stops its timers.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _PositionTimer.Stop()
        _LoadPeakFilesTimer.Stop()
        If _Recorder IsNot Nothing AndAlso _Recorder.Status <> MediaRecorderAudio.StatusEnum.Closed Then
            _Recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.System)
        End If
        For Each player In _ItemPlayers.Values
            player.Close()
        Next
        _ItemPlayers.Clear()
        PreviewMediaEngine = Nothing
        _PositionTimer.Dispose()
        _LoadPeakFilesTimer.Dispose()
    End Sub

#End Region

End Class
