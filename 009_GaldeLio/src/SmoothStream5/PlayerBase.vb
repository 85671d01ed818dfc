' Defines the abstract contract that each playback engine implements: loading and initialising the
' engine, opening, seeking, starting, pausing and closing media, and managing loop regions. It
' also holds state shared by engines and callers, such as device selection, buffer sizing, volume,
' status and the playing flag. Changes to the callback, player reference and error-reporting
' setting are written to a debug file. Opening media returns an OpenMediaResult whose text joins
' the result code's description with any failure message.
Imports System.ComponentModel

Namespace SmoothStream5
Public MustInherit Class PlayerBase
  Public MustOverride ReadOnly Property EngineType As EngineTypeEnum
  Public MustOverride ReadOnly Property EngineName As String
  ''' <summary>
  ''' Each value is a single bit (16, 32, 64), so an engine can combine them with Or;
  ''' SupportsSpeedChange is the same bit as SupportsPlayRate, so a test for either one matches
  ''' both.
  ''' </summary>
  <Flags()> Public Enum EngineFlags
    SupportsLooping = 16
    SupportsPlayRate = 32
    SupportsTimeStretch = 64
    ' The Digigram engine's name of the play rate change.
    SupportsSpeedChange = SupportsPlayRate
  End Enum
  Public MustOverride ReadOnly Property Flags As EngineFlags
  ''' <summary>
  ''' DirectSound and Smx share the value 3, so a comparison against either name matches the same
  ''' engine.
  ''' </summary>
  Public Enum EngineTypeEnum
    DigigramHigh = 2
    Smx = 3
    ' The callers' earlier name of the SMX (WASAPI) engine.
    DirectSound = Smx
  End Enum

  Public MustOverride Function LoadAudioEngine() As Boolean
  Public MustOverride Function InitialiseSmoothStream() As Integer
  Public MustOverride Sub TerminateSmoothStream()

  Public MustOverride Function OpenMediaAsync(ByVal [params] As OpenMediaParams) As Task(Of OpenMediaResult)

  Public MustOverride Function SeekMediaAsync(ByVal newPosition As TimeSpan) As Task(Of Boolean)

  Public MustOverride Function StartPlaybackAsync() As Task
  Public MustOverride Function PausePlaybackAsync() As Task

  Public MustOverride Function CloseMedia() As Boolean

  ''' <summary>
  ''' Engines apply the actual volume change here; callers go through PlayVolume, which records the
  ''' value first.
  ''' </summary>
  Protected MustOverride Sub DoSetPlayVolumeWork(newVolume As Single)
  Public MustOverride ReadOnly Property SamplesPlayed() As Long
  Public MustOverride ReadOnly Property SecondsPlayed() As TimeSpan
  Public MustOverride Function CompleteActiveLoop(ByVal jumpToLoopEnd As Boolean) As Boolean
  Public MustOverride Function GetActiveLoopReference() As Integer
  Public MustOverride Function GetActiveLoopDoneCount() As Integer
  Public MustOverride Function SetActiveLoop(ByVal loopInfo As LoopItem) As Boolean
  Public MustOverride Function GetActiveLoopStatus() As LoopStatusEnum

  ''' <summary>
  ''' Closed is the value the backing field starts with, and subclasses move through the other
  ''' states with the protected setter.
  ''' </summary>
  Public Enum StatusEnum
    [Closed] = 0
    [Closing] = 1
    [Initialising] = 16
    [Running] = 4096
    [Problem] = 65535
  End Enum
  ''' <summary>
  ''' Returned by GetActiveLoopStatus and stored as a Short.
  ''' </summary>
  Public Enum LoopStatusEnum As Short
    None = 0
    BeforeStart = 1
    During = 2
    AfterEnd = 3
  End Enum

  Private _Callback As IPlayerCallback
  Public Property CallBack() As IPlayerCallback
    Get
      Return _Callback
    End Get
    Set(ByVal value As IPlayerCallback)
      ' The log shows only whether a callback is present, never the object itself; Indent and
      ' Outdent bracket the change in the debug file.
      AppendToSsDebugFile(Me.GetType.Name, _PlayerReference, "Start Set Callback: (" &
                          IIf(value Is Nothing, "Nothing", "<Callback>") & ")", DebugMode.Normal, DebugIndent.Indent)
      _Callback = value
      AppendToSsDebugFile(Me.GetType.Name, _PlayerReference, "Finish Set Callback", DebugMode.Normal, DebugIndent.Outdent)
    End Set
  End Property

  Private _PlayerReference As Integer
  Public Property PlayerReference() As Integer
    Get
      Return _PlayerReference
    End Get
    Set(ByVal value As Integer)
      ' Both lines log under _PlayerReference, so changing 2 to 5 writes the start line under
      ' reference 2 and the finish line under reference 5.
      AppendToSsDebugFile(Me.GetType.Name, _PlayerReference, "Start Set PlayerReference: " & value, DebugMode.Normal, DebugIndent.Indent)
      _PlayerReference = value
      AppendToSsDebugFile(Me.GetType.Name, _PlayerReference, "Finish Set PlayerReference: " & value, DebugMode.Normal, DebugIndent.Outdent)
    End Set
  End Property

  ''' <summary>
  ''' The device and buffer settings are plain stored values; they are Overridable so an engine can
  ''' react when one is set.
  ''' </summary>
  Private _DeviceIndex As Integer
  Public Overridable Property DeviceIndex() As Integer
    Get
      Return _DeviceIndex
    End Get
    Set(ByVal Value As Integer)
      _DeviceIndex = Value
    End Set
  End Property

  Private _DeviceSubIndex As Short
  Public Overridable Property DeviceSubIndex() As Short
    Get
      Return _DeviceSubIndex
    End Get
    Set(ByVal Value As Short)
      _DeviceSubIndex = Value
    End Set
  End Property

  Private _WaveBufferLengthms As Integer
  Public Overridable Property WaveBufferLengthms() As Integer
    Get
      Return _WaveBufferLengthms
    End Get
    Set(ByVal Value As Integer)
      _WaveBufferLengthms = Value
    End Set
  End Property

  Private _NumberWaveBuffers As Short
  Public Overridable Property NumberWaveBuffers() As Short
    Get
      Return _NumberWaveBuffers
    End Get
    Set(ByVal Value As Short)
      _NumberWaveBuffers = Value
    End Set
  End Property

  ''' <summary>
  ''' Starts at 100, and the getter returns the last requested value rather than reading anything
  ''' back from the engine.
  ''' </summary>
  Private _LastVolumeSet As Single = 100
  Public Property PlayVolume() As Single
    Get
      Return _LastVolumeSet
    End Get
    Set(value As Single)
      ' The value is stored before DoSetPlayVolumeWork runs, so it has already changed even if the
      ' engine call throws.
      _LastVolumeSet = value
      DoSetPlayVolumeWork(value)
    End Set
  End Property

  Private _Status As StatusEnum = StatusEnum.Closed
  Public Property Status() As StatusEnum
    Get
      Return _Status
    End Get
    Protected Set(ByVal Value As StatusEnum)
      _Status = Value
    End Set
  End Property

  Private _IsPlaying As Boolean
  Public Property IsPlaying() As Boolean
    Get
      Return _IsPlaying
    End Get
    Protected Set(ByVal Value As Boolean)
      ' An unchanged value skips the assignment; no change event is raised either way.
      If Not _IsPlaying.Equals(Value) Then
        _IsPlaying = Value
      End If
    End Set
  End Property

  Private _ReportErrors As Boolean
  Public Property ReportErrors() As Boolean
    Get
      Return _ReportErrors
    End Get
    Set(ByVal Value As Boolean)
      AppendToSsDebugFile(Me.GetType.Name, _PlayerReference, "Start Set ReportErrors: " & Value, DebugMode.Normal, DebugIndent.Indent)
      _ReportErrors = Value
      AppendToSsDebugFile(Me.GetType.Name, _PlayerReference, "Finish Set ReportErrors", DebugMode.Normal, DebugIndent.Outdent)
    End Set
  End Property

  ''' <summary>
  ''' Ok is zero and every failure is negative; most failure codes carry a Description text for
  ''' display, but InvalidParameters and OtherError have none.
  ''' </summary>
  Public Enum OpenMediaResultsEnum

    Ok = 0
    <Description("The playback device was not initialised")> NotInitialised = -1
    <Description("The media could not be found")> FileNotFound = -2
    <Description("The media's content was not in a playable format")> NotPlayableFormat = -3
    <Description("The media was empty")> FileIsEmpty = -4
    InvalidParameters = -5
    <Description("Failed to open the playback device")> FailedToOpenPlayerDevice = -6
    <Description("No suitable codec was found to decode the content")> CodecNotFound = -7
    <Description("A timeout occurred while opening the Media")> Timeout = -8
    OtherError = -1000
  End Enum

  Public Structure OpenMediaResult
    Public Sub New(ByVal result As OpenMediaResultsEnum)
      Me.Result = result
    End Sub

    Public Sub New(ByVal result As OpenMediaResultsEnum, ByVal failMessage As String)
      Me.Result = result
      Me.FailMessage = failMessage
    End Sub

    Public Result As OpenMediaResultsEnum
    Public FailMessage As String

    Public Overrides Function ToString() As String
      ' With no FailMessage, the text "desc: " is trimmed to "desc:", so a result built from a
      ' code alone ends in a colon.
      Return $"{EnumDescription(Me.Result)}: {If(Me.FailMessage, "")}".Trim()
    End Function
  End Structure

  ''' <summary>
  ''' Carries the inputs for OpenMediaAsync: the media location and the loop regions to apply.
  ''' </summary>
  Public Class OpenMediaParams
    Public MediaLocation As String
    Public LoopItems As List(Of LoopItem)
  End Class
End Class
End Namespace
