' Wraps a PsqAudioRecorder so that one audio recording can be driven through a preview-then-act
' protocol. Each public action first raises PreviewActionEvent, where a handler can cancel it by
' setting Handled. On success it raises ActionEvent with Handled set to True. Events from the
' recorder flow back through the WithEvents handlers into the current MediaItem, the copied
' position properties and the derived CurrentSection. The Status setter and the close paths share
' the reset of MediaItem, the manual-extro flag and the positions. InitialiseRecorder must run
' before RecordItem, WaitForLevel, ResumeRecording or PauseRecording will do anything.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.SmoothStream5
Imports System.Windows
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

Partial Public Class MediaRecorderAudio : Inherits MediaDeviceBase

  Private _MediaItem As MediaItem

  Public Property MediaItem As MediaItem
    Get
      Return _MediaItem
    End Get
    Private Set(value As MediaItem)
      ' When the field is already Nothing the test passes even if value is also Nothing, so the
      ' three notifications fire again on every repeated clear.
      If _MediaItem Is Nothing OrElse Not _MediaItem.Equals(value) Then
        _MediaItem = value
        NotifyPropertyChanged("MediaItem")
        NotifyPropertyChanged("MediaId")
        NotifyPropertyChanged("HasContent")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns Nothing until InitialiseRecorder has created the recorder for an AudioFile device, and
  ''' again after TerminateRecorder.
  ''' </summary>
  Public ReadOnly Property PeakFile As PeakFile
    Get
      If _SmoothRecorder Is Nothing Then
        Return Nothing
      Else
        Return _SmoothRecorder.PeakFile
      End If
    End Get
  End Property

  Public Overrides ReadOnly Property MediaId As Integer
    Get
      If _MediaItem Is Nothing Then
        ' Returning Nothing from an Integer property yields 0, so callers see MediaId 0 whenever
        ' no item is loaded.
        Return Nothing
      Else
        Return _MediaItem.MediaId
      End If
    End Get
  End Property

#Region "Status"

  Public Event StatusChangeEvent(sender As MediaRecorderAudio, newStatus As StatusEnum, previousStatus As StatusEnum)

  ''' <summary>
  ''' GetStatus converts this enum by numeric value, so each member must keep the same number as its
  ''' StatusBaseEnum counterpart.
  ''' </summary>
  Public Enum StatusEnum
    Closed = 0
    Open = 16
    Paused = 48
    WaitingForLevel = 256
    Recording = 4096
    Locked = 255
  End Enum

  Private _Status As StatusEnum
  Public Property Status As StatusEnum
    Get
      Return _Status
    End Get
    Set(value As StatusEnum)
      ' The new value is stored before the Closed reset runs, so handlers reached from that reset
      ' already read Status as Closed.
      If Not value = _Status Then
        Dim tmp As StatusEnum = _Status
        _Status = value
        Select Case _Status
          Case StatusEnum.Closed
            'reset flag
            Me.MediaItem = Nothing
            _ExtroSetManually = False
            ' A zero remaining time makes SetRecordedPositions choose PostExtro, so a closed
            ' recorder reports CurrentSection PostExtro rather than Empty.
            SetRecordedPositions(TimeSpan.Zero, TimeSpan.Zero, Nothing)
        End Select

        NotifyPropertyChanged("Status")
        NotifyPropertyChanged("IsRecording")
        ' The event carries the previous value captured above, because _Status has already been
        ' overwritten.
        RaiseEvent StatusChangeEvent(Me, _Status, tmp)
      End If
    End Set
  End Property

  Public ReadOnly Property IsRecording As Boolean
    Get
      Return _Status = StatusEnum.Recording
    End Get
  End Property

  Public ReadOnly Property HasContent As Boolean
    Get
      Return _MediaItem IsNot Nothing
    End Get
  End Property
  Public Overrides Function GetStatus() As StatusBaseEnum
    ' CType converts by the underlying number and does not check that StatusBaseEnum defines that
    ' value.
    Return CType(Status, StatusBaseEnum)
  End Function

  Private _ClosingInProgress As Boolean

  ''' <summary>
  ''' Set only from inside the assembly, around the close and abandon sequences, where
  ''' SetRecordedPositions checks it to hold back PositionChangedEvent.
  ''' </summary>
  Public Property ClosingInProgress As Boolean
    Get
      Return _ClosingInProgress
    End Get
    Friend Set(value As Boolean)
      If Not _ClosingInProgress.Equals(value) Then
        _ClosingInProgress = value
        NotifyPropertyChanged("ClosingInProgress")
      End If
    End Set
  End Property

#End Region

#Region "Current section"
  Public Event CurrentSectionChangedEvent(sender As MediaRecorderAudio, newSection As CurrentSectionEnum)

  ''' <summary>
  ''' Only Empty and the main and extro stages are assigned in this class: Empty by the constructor,
  ''' the others by SetRecordedPositions.
  ''' </summary>
  Public Enum CurrentSectionEnum
    Empty

    <Description("Before intro")> PreIntro
    <Description("During intro")> DuringIntro
    <Description("Main section")> MainSection
    <Description("Approaching extro")> PreExtroFirstStage
    <Description("Near extro")> PreExtroSecondStage
    <Description("After extro")> PostExtro
  End Enum

  Private _CurrentSection As CurrentSectionEnum
  Public Property CurrentSection As CurrentSectionEnum
    Get
      Return _CurrentSection
    End Get
    Private Set(value As CurrentSectionEnum)
      ' Equality guard, so the change event fires once per transition and not on every position
      ' tick.
      If _CurrentSection.Equals(value) = False Then
        _CurrentSection = value
        NotifyPropertyChanged("CurrentSection")
        RaiseEvent CurrentSectionChangedEvent(Me, value)
      End If
    End Set
  End Property
#End Region

#Region "Events from AudioRecorder"

  ''' <summary>
  ''' WithEvents wires the Handles clauses below, and assigning Nothing in TerminateRecorder unhooks
  ''' them.
  ''' </summary>
  Private WithEvents _SmoothRecorder As PsqAudioRecorder

#Region " CurrentLevels"
  Private Sub _SmoothRecorder_LevelsChanged(sender As SmoothStream5.AudioRecorderBase, e As LevelChangedEventArgs) Handles _SmoothRecorder.LevelsChanged
    ' Runs on whatever thread the recorder raises levels on; the CurrentLevels setter marshals the
    ' notification through DispatchService.
    CurrentLevels = e.Levels
  End Sub
#End Region

  Private Sub _SmoothRecorder_PositionChangedEvent(sender As AudioRecorderBase, e As AudioRecorderBase.PositionChangedEventArgs) Handles _SmoothRecorder.PositionChangedEvent
    ' Position ticks that arrive while a pause is being set up are dropped, so the shown position
    ' stays at the last value before pausing.
    If (Not e Is Nothing) AndAlso sender.Status <> AudioRecorderBase.StatusEnum.PauseInitiated Then
      UpdatePosition(e.RecordedTimeActual, e.RemainingTimeActual, e.OverallPercentRecordedActual)
    End If
  End Sub

  ''' <summary>
  ''' Keeps the loaded item's length and extro in step with the live recording, then pushes the
  ''' values to the public copies and the section logic.
  ''' </summary>
  Private Sub UpdatePosition(recordedTimeActual As TimeSpan, remainingTimeActual As TimeSpan, OverallPercentRecordedActual As Double)
    ' With no item loaded, nothing is updated, and even the position properties and
    ' PositionChangedEvent are skipped.
    If Me._MediaItem Is Nothing Then
    Else
      With Me._MediaItem
        .TotalLength = recordedTimeActual
        .MediaLength.SetStartAndEnd(TimeSpan.Zero, .TotalLength)
        'Setting the extrosection is bottomless
        If _ExtroSetManually Then
          .Extro.End = .MediaLength.End
        Else
          .Extro.SetStartAndEnd(.MediaLength.End, .MediaLength.End)
        End If
      End With
      SetRecordedPositions(recordedTimeActual, remainingTimeActual, OverallPercentRecordedActual)
    End If
  End Sub

  Private Sub _SmoothRecorder_PreviewSaveRecording(sender As AudioRecorderBase, e As AudioRecorderBase.PreviewSaveRecordingEventArgs) Handles _SmoothRecorder.PreviewSaveRecording
    ' Passes the recorder's own args through unchanged, so whatever a handler sets on them reaches
    ' the recorder directly.
    RaiseEvent PreviewSaveRecordingEventHandler(Me, e)
  End Sub

  Private Sub _SmoothRecorder_RecorderError(sender As AudioRecorderBase, e As AudioRecorderBase.RecorderErrorEventArgs) Handles _SmoothRecorder.RecorderError

  End Sub

  Private Sub _SmoothRecorder_RecordingSaved(sender As AudioRecorderBase, e As AudioRecorderBase.RecordingSavedEventArgs) Handles _SmoothRecorder.RecordingSaved
    If Me._MediaItem Is Nothing Then
    Else
      With Me._MediaItem
        ' Length is re-read from the saved file instead of taken from the last position tick, so
        ' the item reflects what was actually written.
        .TotalLength = Multimedia5Shared.ReadAudioFileLength(e.Info.Filename)
        .MediaLength.SetStartAndEnd(TimeSpan.Zero, .TotalLength)
        ' Recorder times are UTC; the item stores local time.
        .CreatedDateTime = e.Info.RecordingBegunUtc.ToLocalTime
        .ContentExists = MediaItem.ContentExistsEnum.Yes
      End With

      ' Saved is raised only while an item is loaded. A save that arrives after the close path has
      ' cleared MediaItem updates nothing and raises nothing.
      RaiseEvent ActionEvent(Me, New RecorderEventArgs(RecorderEventArgs.ActionEnum.Saved, _MediaItem, RecorderEventArgs.ActionSourceEnum.System))
    End If
  End Sub

  ''' <summary>
  ''' Maps recorder states onto this class's Status. PauseInitiated is deliberately left without a
  ''' mapping, so Status stays Recording until Paused arrives.
  ''' </summary>
  Private Sub _SmoothRecorder_StatusChanged(sender As AudioRecorderBase, newStatus As AudioRecorderBase.StatusEnum, previousStatus As AudioRecorderBase.StatusEnum) Handles _SmoothRecorder.StatusChanged
    Select Case newStatus
      Case AudioRecorderBase.StatusEnum.Closed
        'reset extro flag
        Me.MediaItem = Nothing
        _ExtroSetManually = False
        SetRecordedPositions(TimeSpan.Zero, TimeSpan.Zero, Nothing)
        Status = StatusEnum.Closed

      Case AudioRecorderBase.StatusEnum.Open
        Status = StatusEnum.Open
        ' Open has no item yet and is marked Handled at once, since no preview was raised for it.
        Dim ev As New RecorderEventArgs(RecorderEventArgs.ActionEnum.Open, Nothing, RecorderEventArgs.ActionSourceEnum.System)
        ev.Handled = True
        RaiseEvent ActionEvent(Me, ev)

      Case AudioRecorderBase.StatusEnum.PauseInitiated

      Case AudioRecorderBase.StatusEnum.Paused
        Status = StatusEnum.Paused

      Case AudioRecorderBase.StatusEnum.RecordInitiated
        Status = StatusEnum.Recording
        ' Pushes the recorder's current figures immediately instead of waiting for the first
        ' position tick, so the item and section are correct from the start.
        UpdatePosition(_SmoothRecorder.RecordedTime, _SmoothRecorder.RemainingTime, _SmoothRecorder.PercentRecorded)
        ' The created time is filled only once, so a resume after a pause keeps the original start
        ' time.
        If Me._MediaItem Is Nothing OrElse Me._MediaItem.CreatedDateTime.HasValue Then
        Else
          _MediaItem.CreatedDateTime = sender.RecordingStartedUtc.ToLocalTime
        End If

      Case AudioRecorderBase.StatusEnum.WaitingForLevel
        Status = StatusEnum.WaitingForLevel
    End Select
  End Sub

#End Region

#Region "Copies from AudioRecorder"

  ''' <summary>
  ''' Mirrors of the last values passed to SetRecordedPositions, each raising PropertyChanged only
  ''' when its value actually differs.
  ''' </summary>
  Public Property RecordedTimeActual As TimeSpan
    Get
      Return _RecordedTimeActual
    End Get
    Private Set(value As TimeSpan)
      If Not _RecordedTimeActual.Equals(value) Then
        _RecordedTimeActual = value
        NotifyPropertyChanged("RecordedTimeActual")
      End If
    End Set
  End Property
  Private _RecordedTimeActual As TimeSpan

  Public Property RemainingTimeActual As TimeSpan
    Get
      Return _RemainingTimeActual
    End Get
    Private Set(value As TimeSpan)
      If Not _RemainingTimeActual.Equals(value) Then
        _RemainingTimeActual = value
        NotifyPropertyChanged("RemainingTimeActual")
      End If
    End Set
  End Property
  Private _RemainingTimeActual As TimeSpan


  Public Property OverallPercentRecordedActual As Double
    Get
      Return _OverallPercentRecordedActual
    End Get
    Private Set(value As Double)
      If Not _OverallPercentRecordedActual.Equals(value) Then
        _OverallPercentRecordedActual = value
        NotifyPropertyChanged("OverallPercentRecordedActual")
      End If
    End Set
  End Property
  Private _OverallPercentRecordedActual As Double

#End Region

#Region "Transport Positions"
  Public Event PositionChangedEvent(sender As MediaRecorderAudio, e As AudioRecorderBase.PositionChangedEventArgs)

  ''' <summary>
  ''' Single place where positions are published. It updates the three copies, derives the section
  ''' from the remaining time, then raises PositionChangedEvent.
  ''' </summary>
  Private Sub SetRecordedPositions(recordedTs As TimeSpan, remainTs As TimeSpan, percentRecorded As Double)

    RecordedTimeActual = recordedTs
    RemainingTimeActual = remainTs
    ' Callers that pass Nothing here get 0 for this Double.
    OverallPercentRecordedActual = percentRecorded

    Dim newSection As CurrentSectionEnum = CurrentSectionEnum.MainSection
    ' Thresholds from the remaining time: 12 s gives MainSection, 7 s gives PreExtroFirstStage, 3
    ' s gives PreExtroSecondStage, and 0 or less gives PostExtro.
    If _RemainingTimeActual <= TimeSpan.FromSeconds(0) Then
      newSection = CurrentSectionEnum.PostExtro
    ElseIf _RemainingTimeActual < TimeSpan.FromSeconds(5) Then
      newSection = CurrentSectionEnum.PreExtroSecondStage
    ElseIf _RemainingTimeActual < TimeSpan.FromSeconds(10) Then
      newSection = CurrentSectionEnum.PreExtroFirstStage
    End If
    CurrentSection = newSection

    ' During close or abandon the reset to zero still updates properties and section, but
    ' listeners get no position event for it.
    If _ClosingInProgress Then
    Else
      RaiseEvent PositionChangedEvent(Me, New AudioRecorderBase.PositionChangedEventArgs(recordedTs, remainTs, percentRecorded))
    End If
  End Sub

  Public Function GetExactCurrentPosition() As TimeSpan
    ' Asks the recorder directly instead of using the last tick, so it is more current than
    ' RecordedTimeActual. It requires the recorder to exist.
    Return _SmoothRecorder.GetExactCurrentPosition
  End Function

  Private _ExtroSetManually As Boolean
  ''' <summary>
  ''' Marks the extro start as user-chosen, so later position updates only extend its end. It
  ''' returns False when Status is Closed.
  ''' </summary>
  Public Function SetRecordingItemExtroStart(extroStart As TimeSpan) As Boolean
    tracelog("recorderReference:{0}", _Reference)
    If Status = StatusEnum.Closed Then
      tracelog("not recording")
      Return False
    End If
    Me.MediaItem.Extro.Start = extroStart
    ' Cleared again on every close, abandon or failed start, so a manual extro applies to the
    ' current recording only.
    _ExtroSetManually = True
    tracelog()
    Return True
  End Function

  ''' <summary>
  ''' Raised before an action with Handled False; a handler setting Handled to True cancels it.
  ''' ActionEvent then receives the args with Handled True.
  ''' </summary>
  Public Event PreviewActionEvent(sender As MediaRecorderAudio, e As RecorderEventArgs)
  Public Event ActionEvent(sender As MediaRecorderAudio, e As RecorderEventArgs)
  Public Event PreviewSaveRecordingEventHandler(sender As MediaRecorderAudio, e As AudioRecorderBase.PreviewSaveRecordingEventArgs)
#End Region

#Region "RecorderEventArgs"

  ''' <summary>
  ''' With EmitDefaultValue False, members holding their default are left out of the serialized
  ''' form, for example Action Closed, ActionSource System or Handled False.
  ''' </summary>
  <DataContract>
  Public Class RecorderEventArgs : Inherits EventArgs
    ''' <summary>
    ''' Shares the numbers of StatusEnum for the matching states and adds action-only values above
    ''' them.
    ''' </summary>
    Public Enum ActionEnum
      Closed = 0
      Closing = 1

      Open = 16
      WaitingForLevel = 256
      Paused = 48
      Recording = 4096
      Locked = 255

      Resuming = 4097
      Saved = 8192
      Abandoned = 8193
      RequestRecord = 12288
      CurrentSectionChanged = 16385
    End Enum

    Public Enum ActionSourceEnum
      System
      User
    End Enum

    <DataMember(EmitDefaultValue:=False)>
    Public Property Action As ActionEnum
      Get
        Return _Action
      End Get
      Set(value As ActionEnum)
        _Action = value
      End Set
    End Property

    Private _Action As ActionEnum

    <DataMember(EmitDefaultValue:=False)>
    Public Property MediaItem As MediaItem
      Get
        Return _MediaItem
      End Get
      Set(value As MediaItem)
        _MediaItem = value
      End Set
    End Property
    Private _MediaItem As MediaItem

    <DataMember(EmitDefaultValue:=False)>
    Public Property LogReference As Double
      Get
        Return _LogReference
      End Get
      Set(value As Double)
        If Not _LogReference.Equals(value) Then
          _LogReference = value
        End If
      End Set
    End Property
    Private _LogReference As Double

    <DataMember(EmitDefaultValue:=False)>
    Public Property ExtSchedulerReference As String
      Get
        Return _ExtSchedulerReference
      End Get
      Set(value As String)
        If _ExtSchedulerReference Is Nothing OrElse Not _ExtSchedulerReference.Equals(value) Then
          _ExtSchedulerReference = value
        End If
      End Set
    End Property
    Private _ExtSchedulerReference As String

    <DataMember(EmitDefaultValue:=False)>
    Public Property NewValue As Long
      Get
        Return _NewValue
      End Get
      Set(value As Long)
        _NewValue = value
      End Set
    End Property
    Private _NewValue As Long

    <DataMember(EmitDefaultValue:=False)>
    Public Property NewValue2 As Long
      Get
        Return _NewValue2
      End Get
      Set(value As Long)
        _NewValue2 = value
      End Set
    End Property
    Private _NewValue2 As Long

    <DataMember(EmitDefaultValue:=False)>
    Public Property Handled As Boolean
      Get
        Return _Handled
      End Get
      Set(value As Boolean)
        _Handled = value
      End Set
    End Property
    Private _Handled As Boolean

    <DataMember(EmitDefaultValue:=False)>
    Public Property ActionSource As ActionSourceEnum
      Get
        Return _ActionSource
      End Get
      Set(value As ActionSourceEnum)
        _ActionSource = value
      End Set
    End Property
    Private _ActionSource As ActionSourceEnum

    ''' <summary>
    ''' Keeps outside code from creating an empty instance; the Friend constructors below are the
    ''' only ones usable elsewhere in the assembly.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Sub New(ByVal action As ActionEnum, ByVal mediaItem As MediaItem, actionSource As ActionSourceEnum)
      MyBase.New()
      Me.Action = action
      Me.MediaItem = mediaItem
      Me.ActionSource = actionSource
    End Sub

    Friend Sub New(ByVal action As ActionEnum, ByVal newValue As Long, ByVal mediaItem As MediaItem, actionSource As ActionSourceEnum)
      MyBase.New()
      Me.Action = action
      Me.MediaItem = mediaItem
      Me.NewValue = newValue
      Me.ActionSource = actionSource
    End Sub

    Public Overrides Function ToString() As String
      ' A missing item prints as n/a instead of failing on the null reference.
      Return String.Format("{0}, MediaId:{1}, Source:{2}", Action.ToString, If(_MediaItem Is Nothing, "n/a", _MediaItem.MediaId), _ActionSource.ToString)
    End Function

  End Class

  Public Class RequestRecordItemParams

  End Class

#End Region

#Region "record routines"

#Region "Record item"

  ''' <summary>
  ''' Only raises the preview and action events for a RequestRecord action, with no item. It does
  ''' not touch the recorder or the params, and lets a listener decide whether to start a recording.
  ''' </summary>
  Public Function RequestRecordItem([params] As RequestRecordItemParams, actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
    tracelog()

    Dim eventParameters As New RecorderEventArgs(RecorderEventArgs.ActionEnum.RequestRecord, Nothing, actionSource)
    RaiseEvent PreviewActionEvent(Me, eventParameters)
    If eventParameters.Handled Then
      'cancelled via event
      tracelog("Cancelled via preview Event")
      Return False
    End If

    ' The same args object is reused so ActionEvent handlers see anything preview handlers stored
    ' on it.
    eventParameters.Handled = True
    RaiseEvent ActionEvent(Me, eventParameters)
    tracelog()
    Return True
  End Function

  Public Function RecordItem(ByVal item As MediaItem, ByVal [params] As AudioRecorderBase.RecordFileParams, actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
    tracelog()
    _MetricsWatcher.TrackEvent("RecordItem")

    If item Is Nothing Then
      tracelog("no item object")
      Return False
    End If

    If [params] Is Nothing Then
      tracelog("no params object")
      Return False
    End If

    ' A filename is needed from either source; the params value wins and the item's location fills
    ' in only when it is blank.
    If String.IsNullOrWhiteSpace([params].Filename) And String.IsNullOrWhiteSpace(item.MediaLocation) Then
      tracelog("no filename")
      Return False
    End If

    tracelog(String.Format("mediaId: {0}, filename: '{1}'", item.MediaId, If([params].Filename, "")))

    If _Initialised = False Then
      tracelog("not initialised")
      Return False
    End If

    ' Only one recording at a time: any state other than Closed, including Paused or
    ' WaitingForLevel, refuses the new item.
    If Status <> StatusEnum.Closed Then
      tracelog("Already recording")
      Return False
    End If

    'do not save an item we have just recorded, constitiutes an insert

    Dim eventParameters As New RecorderEventArgs(RecorderEventArgs.ActionEnum.Recording, item, actionSource)
    RaiseEvent PreviewActionEvent(Me, eventParameters)
    If eventParameters.Handled Then
      'cancelled via event
      tracelog("Cancelled via preview Event")
      Return False
    End If

    If String.IsNullOrWhiteSpace([params].Filename) Then
      [params].Filename = item.MediaLocation
    End If

    ' The item is loaded before starting, so status and position events raised while RecordFile
    ' runs already find it.
    Me.MediaItem = item

    Dim result As AudioRecorderBase.RecordFileReturnEnum = _SmoothRecorder.RecordFile([params])
    ' Non-negative results count as success, negative ones as failure.
    If result >= 0 Then
      If item.AudioFormat Is Nothing Then
        ' An existing item format is kept; only a missing one is taken from the destination
        ' format.
        item.AudioFormat = [params].DestinationFormat
      End If
      eventParameters.Handled = True
      RaiseEvent ActionEvent(Me, eventParameters)
      tracelog("Success")
      Return True
    Else
      'remove event handler and glitch causing audio to play when stop/play several times.
      Me.MediaItem = Nothing
      _ExtroSetManually = False
      ' Also raises its own preview, Abandoned (when the recorder accepts) and Closed events, so
      ' listeners see the failed start as a close.
      AbandonRecording(RecorderEventArgs.ActionSourceEnum.System)
      'don't change status for now. leave as is and user will also get an error from PlayItem because of play Failing.
      brLog.Report("starting a new recording", result.ToString, False)
      tracelog("Failed:" & result.ToString)
      Return False
    End If

  End Function

  Public Function WaitForLevel(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
    tracelog()
    _MetricsWatcher.TrackEvent("WaitForLevel")

    If _Initialised = False Then
      tracelog("not initialised")
      Return False
    End If

    ' MediaItem may be Nothing here, since this can be called before any item is loaded.
    Dim actionParameters As New RecorderEventArgs(RecorderEventArgs.ActionEnum.WaitingForLevel, MediaItem, actionSource)
    RaiseEvent PreviewActionEvent(Me, actionParameters)
    If actionParameters.Handled Then
      'cancelled via event
      tracelog("Cancelled via preview Event")
      Return False
    End If

    ' Status follows later through the recorder's StatusChanged, not from this return value.
    Dim result As Boolean = _SmoothRecorder.WaitForLevel
    If result Then
      actionParameters.Handled = True
      ' ActionEvent fires only when the recorder accepted the request; a refusal is reported
      ' solely by the return value.
      RaiseEvent ActionEvent(Me, actionParameters)
    End If
    tracelog(IIf(result, "success", "failed"))
    Return result
  End Function

  ''' <summary>
  ''' Same preview, call, act pattern as WaitForLevel, with the Resuming action.
  ''' </summary>
  Public Function ResumeRecording(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
    tracelog()
    _MetricsWatcher.TrackEvent("ResumeRecording")

    If _Initialised = False Then
      tracelog("not initialised")
      Return False
    End If

    Dim actionParameters As New RecorderEventArgs(RecorderEventArgs.ActionEnum.Resuming, MediaItem, actionSource)
    RaiseEvent PreviewActionEvent(Me, actionParameters)
    If actionParameters.Handled Then
      'cancelled via event
      tracelog("Cancelled via preview Event")
      Return False
    End If

    Dim result As Boolean = _SmoothRecorder.ResumeRecording
    If result Then
      actionParameters.Handled = True
      RaiseEvent ActionEvent(Me, actionParameters)
    End If
    tracelog(IIf(result, "success", "failed"))
    Return result
  End Function

  ''' <summary>
  ''' Same preview, call, act pattern, with the Paused action; Status changes only when the recorder
  ''' reports Paused.
  ''' </summary>
  Public Function PauseRecording(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
    tracelog()
    _MetricsWatcher.TrackEvent("PauseRecording")

    If _Initialised = False Then
      tracelog("not initialised")
      Return False
    End If

    Dim actionParameters As New RecorderEventArgs(RecorderEventArgs.ActionEnum.Paused, MediaItem, actionSource)
    RaiseEvent PreviewActionEvent(Me, actionParameters)
    If actionParameters.Handled Then
      'cancelled via event
      tracelog("Cancelled via preview Event")
      Return False
    End If

    Dim result As Boolean = _SmoothRecorder.PauseRecording
    If result Then
      actionParameters.Handled = True
      RaiseEvent ActionEvent(Me, actionParameters)
    End If
    tracelog(IIf(result, "success", "failed"))
    Return result
  End Function

  ''' <summary>
  ''' Unlike the other actions there is no initialised check, because the recorder may be missing.
  ''' Apart from a cancelled preview, local state is always reset and Closed announced.
  ''' </summary>
  Public Function AbandonRecording(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
    tracelog()
    _MetricsWatcher.TrackEvent("AbandonRecording")

    Dim actionParameters As New RecorderEventArgs(RecorderEventArgs.ActionEnum.Abandoned, MediaItem, actionSource)
    RaiseEvent PreviewActionEvent(Me, actionParameters)
    If actionParameters.Handled Then
      'cancelled via event
      tracelog("Cancelled via preview Event")
      Return False
    End If

    ' Set before the reset so that SetRecordedPositions below raises no position event for the
    ' zeroing.
    ClosingInProgress = True

    ' False when there is no recorder, in which case the Abandoned event is skipped but the reset
    ' below still runs.
    Dim result As Boolean = _SmoothRecorder IsNot Nothing AndAlso _SmoothRecorder.AbandonRecording
    If result Then
      actionParameters.Handled = True
      RaiseEvent ActionEvent(Me, actionParameters)
    End If
    Me.MediaItem = Nothing
    _ExtroSetManually = False
    SetRecordedPositions(TimeSpan.Zero, TimeSpan.Zero, Nothing)
    ClosingInProgress = False

    'assume success
    Status = StatusEnum.Closed

    actionParameters = New RecorderEventArgs(RecorderEventArgs.ActionEnum.Closed, Nothing, actionSource)
    actionParameters.Handled = True 'not really rquired
    RaiseEvent ActionEvent(Me, actionParameters)

    tracelog(IIf(result, "success", "failed"))
    Return result
  End Function

#End Region

#Region "close item"

  ''' <summary>
  ''' Returns True even when there is no recorder to close. The final Closed event reuses the
  ''' preview args, so it still carries the item that was closed.
  ''' </summary>
  Public Function CloseAndSaveRecording(actionSource As RecorderEventArgs.ActionSourceEnum) As Boolean
    tracelog("recorderReference:{0}, actionSource:{1}", _Reference, actionSource)
    _MetricsWatcher.TrackEvent("CloseAndSaveRecording")

    ' Closing twice is treated as success and raises no events.
    If Status = StatusEnum.Closed Then
      tracelog("already closed")
      Return True
    End If

    Dim actionParameters As RecorderEventArgs = Nothing

    actionParameters = New RecorderEventArgs(RecorderEventArgs.ActionEnum.Closed, MediaItem, actionSource)
    RaiseEvent PreviewActionEvent(Me, actionParameters)
    If actionParameters.Handled Then
      'cancelled via event
      tracelog("Cancelled via preview Event")
      Return False
    End If
    ClosingInProgress = True

    ' Closing is announced before the recorder saves, while MediaItem is still loaded, so a
    ' RecordingSaved raised during the call can still update the item.
    RaiseEvent ActionEvent(Me, New RecorderEventArgs(RecorderEventArgs.ActionEnum.Closing, MediaItem, actionSource) With {.Handled = True})

    ' Temporary attributes are kept on close.
    Dim closeParams = New AudioRecorderBase.CloseRecordingParams With {.ClearTemporaryAttributes = False}
    If _SmoothRecorder IsNot Nothing Then _SmoothRecorder.CloseAndSaveRecording(closeParams)

    ' From here any late RecordingSaved for this recording finds no item and is ignored.
    MediaItem = Nothing
    _ExtroSetManually = False
    SetRecordedPositions(TimeSpan.Zero, TimeSpan.Zero, Nothing)
    ClosingInProgress = False

    'assume success
    Status = StatusEnum.Closed

    actionParameters.Handled = True
    RaiseEvent ActionEvent(Me, actionParameters)
    tracelog("Success")
    Return True

  End Function

#End Region

#End Region

  Public Sub New()
    MyBase.new()
    _Initialised = False
    ' The field already defaults to Empty, the first member, so this assignment raises no change
    ' event.
    CurrentSection = CurrentSectionEnum.Empty
  End Sub

#Region "constructors push"

  Protected _Initialised As Boolean
  ''' <summary>
  ''' Runs once; later calls return early until TerminateRecorder clears the flag. Only an AudioFile
  ''' device type creates a recorder, but the flag below is set for every type.
  ''' </summary>
  Public Sub InitialiseRecorder(newReference As Integer, deviceId As Int16, recorderDeviceType As MediaItem.ContentTypesEnum, mediaEngineSettings As MediaEngineSettings)
    tracelog("reference:{0}, deviceId:{1}, recorderDeviceType: {2}", newReference, deviceId, recorderDeviceType)
    If _Initialised Then
      tracelog("Already initialised")
      Return
    End If

    ' Stored so the buffer size can be read below.
    _MediaEngineSettings = mediaEngineSettings

    Select Case recorderDeviceType
      Case MediaItem.ContentTypesEnum.AudioFile
        Reference = newReference
        DeviceContentType = recorderDeviceType

        _SmoothRecorder = New PsqAudioRecorder
        With _SmoothRecorder
          .RecorderReference = Reference
          ' Non-short-circuit And, so waveInGetNumDevs is called even outside a remote session.
          If SystemParameters.IsRemoteSession And MultimediaApi.waveInGetNumDevs = 1 Then
            'Despite the fact that there are no devices, this routine still returns 1 device.
            .DeviceNumber = 0
          Else
            .DeviceNumber = deviceId
          End If
          ' Standard gives 0.25 s, Extended 0.5 s and Large 1.0 s. Any other setting keeps the
          ' 0.25 s default.
          Dim tmpBufferLength As TimeSpan = TimeSpan.FromSeconds(0.25)
          Select Case _MediaEngineSettings.SmoothStream.BufferSize
            Case SSBufferSizeEnum.Standard
              tmpBufferLength = TimeSpan.FromSeconds(0.25)
            Case SSBufferSizeEnum.Extended
              tmpBufferLength = TimeSpan.FromSeconds(0.5)
            Case SSBufferSizeEnum.Large
              tmpBufferLength = TimeSpan.FromSeconds(1.0)
          End Select
          .BufferLength = tmpBufferLength
        End With

        _Initialised = True
    End Select

    _Initialised = True
    tracelog()
  End Sub
  ''' <summary>
  ''' Calls the recorder's AbandonRecording directly, not this class's, so no preview or action
  ''' events are raised and MediaItem and Status are left as they are.
  ''' </summary>
  Public Sub TerminateRecorder()
    If _SmoothRecorder Is Nothing Then
    Else
      _SmoothRecorder.AbandonRecording()
      ' Assigning Nothing to the WithEvents field detaches the handlers above.
      _SmoothRecorder = Nothing
    End If
    _Initialised = False
  End Sub
#End Region

#Region "Levels"

  Public Event CurrentLevelsChanged(sender As MediaDeviceBase, levels As LevelsStructure)

  Public Property CurrentLevels As LevelsStructure
    Get
      Return _CurrentLevels
    End Get
    Protected Set(value As LevelsStructure)
      ' The value is stored at once, but notification is queued. The lambda reads _CurrentLevels
      ' when it runs, so it may report a newer value than this one.
      If _CurrentLevels.Equals(value) = False Then
        _CurrentLevels = value
        ' Exceptions thrown while queuing the notification are caught here, so they never reach
        ' the recorder's levels callback.
        Try
          DispatchService.InvokeAsync(
            Sub()
              NotifyPropertyChanged("CurrentLevels")
              RaiseEvent CurrentLevelsChanged(Me, _CurrentLevels)
            End Sub)
        Catch ex As Exception
        End Try
      End If
    End Set
  End Property
  Private _CurrentLevels As LevelsStructure

#End Region

  ''' <summary>
  ''' Read only by InitialiseRecorder to choose the recorder buffer length.
  ''' </summary>
  Private _MediaEngineSettings As MediaEngineSettings

End Class
