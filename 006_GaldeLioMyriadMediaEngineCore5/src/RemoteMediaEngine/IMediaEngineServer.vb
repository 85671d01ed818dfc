' Defines the two service contracts a remote client uses to drive the media engine over
' System.ServiceModel. The first covers engine settings, player state, the fallback list and play
' logs, and the second covers commands to a player. Each contract names its own callback contract,
' so a client has to connect over a duplex channel that carries a callback object before it can
' receive events. No operation here is marked one-way, so every call, Subs included, waits for the
' server to finish and can return a fault. ReturnCodeEnum is declared inside the first contract
' and the second contract reuses it.
Option Strict On
Option Explicit On

Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace RemoteMediaEngine

''' <summary>
''' Name and Namespace set this contract's identity on the wire apart from the VB interface name, so
''' changing either one breaks clients built against the current values.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IMediaEngineServerCallback), Name:="MediaEngineServer", [Namespace]:="http://schemas.galdelio.com/MyriadMediaEngine/2015/10")>
Public Interface IMediaEngineServer

    ''' <summary>
    ''' UnSubscribeFromEngineEvents takes no argument, so the server has nothing but the connection
    ''' a call arrives on to tell subscribers apart.
    ''' </summary>
    <OperationContract()>
    Function SubscribeToEngineEvents(ByVal subscriberDescription As String, ByVal yourConnectionReference As String) As ReturnCodeEnum

    <OperationContract()>
    Function UnSubscribeFromEngineEvents() As ReturnCodeEnum
    <OperationContract()>
    Function GetProfileName() As String
    <OperationContract()>
    Function GetMediaEngineSettings() As MediaEngineSettings
    <OperationContract()>
    Function GetPlayersState() As List(Of MediaPlayerSummaryState)
    '
    ' Manage the fallback list
    '
    <OperationContract()>
    Sub SetFallbackMediaList(ByVal mediaList As MediaList)
    <OperationContract()>
    Sub ClearFallbackMediaList()
    ''' <summary>
    ''' The list comes back as a serialized copy, so changing the returned object on the client does
    ''' not alter the server's list.
    ''' </summary>
    <OperationContract()>
    Function GetFallbackMediaList() As MediaList
    <OperationContract()>
    Function GetFallbackListRunningState() As Boolean
    <OperationContract()>
    Sub StopAndClearFallbackList()

    <OperationContract()>
    Function GetPlayLogs(clearPlayLogCache As Boolean) As List(Of PlayHistory.PlayLogItem)
    '
    ' verify client/server connection is active
    '
    <OperationContract()>
    Function Ping() As ReturnCodeEnum

    ''' <summary>
    ''' Both contracts use this enum as IMediaEngineServer.ReturnCodeEnum. The values are not
    ''' contiguous, since 101, 102, 112, 113 and 115 are not defined, so a range check between Ok
    ''' and Cancelled does not prove that a code is valid. The data contract serializer sends enum
    ''' members by name, so renaming a member changes what goes over the wire.
    ''' </summary>
    Enum ReturnCodeEnum
        Ok = 0

        ' begain with 100 to prevent collisions with operating system based error codes
        TooManyClients = 103
        AlreadySubscribed = 104
        NotSubscribed = 105
        NotRegistered = 106
        AlreadyRegistered = 107
        CommunicationError = 108
        ConfigurationNotFound = 109
        InvalidRegistrationKey = 110
        InvalidParameter = 111
        InternalError = 114
        TimedOut = 116
        PermissionDenied = 117

        ''' <summary>
        ''' Cancelled sits at 255, apart from the block of error codes that starts at 103.
        ''' </summary>
        Cancelled = 255

    End Enum


End Interface


''' <summary>
''' This contract has its own Name and its own callback contract, so it is exposed on a separate
''' endpoint, with its own subscription and its own Ping, apart from engine event subscription.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IMediaEngineServerPlayerCallback), Name:="MediaEngineServerPlayer", [Namespace]:="http://schemas.galdelio.com/MyriadMediaEngine/2015/10")>
Public Interface IMediaEngineServerPlayer
    '
    ' Player Events
    '
    <OperationContract()>
    Function SubscribeToPlayerEvents(ByVal subscriberDescription As String, ByVal yourConnectionReference As String, ByVal options As PlayerSubscriptionOptions) As IMediaEngineServer.ReturnCodeEnum
    <OperationContract()>
    Function UnSubscribeFromPlayerEvents() As IMediaEngineServer.ReturnCodeEnum

    ''' <summary>
    ''' This class is sent as a data contract inside SubscribeToPlayerEvents, and only members
    ''' marked DataMember cross the wire.
    ''' </summary>
    <DataContract()>
    Class PlayerSubscriptionOptions

        ''' <summary>
        ''' The 0.1 second default applies only to instances created with New. The data contract
        ''' serializer does not run constructors when it rebuilds the object, so the server sees
        ''' whatever value the client sent.
        ''' </summary>
        Public Sub New()
            Me.PositionUpdateInterval = TimeSpan.FromSeconds(0.1)
        End Sub

        <DataMember()>
        Property PositionUpdateInterval() As TimeSpan
    End Class

    '
    ' Player Commands
    '
    <OperationContract()>
    Function ClosePlayer(ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Boolean
    <OperationContract()>
    Function CueItem(ByVal newMediaItem As MediaItem, Optional ByVal params As MediaPlayerBase.ItemParams = Nothing) As Boolean
    ''' <summary>
    ''' The VB compiler fills in optional defaults such as ActionSourceEnum.System at each call site
    ''' typed against this interface, so leaving out the argument sends System as an ordinary value.
    ''' </summary>
    <OperationContract()>
    Function ReCue(Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
    <OperationContract()>
    Function PlayItem(ByVal newMediaItem As MediaItem, Optional ByVal params As MediaPlayerBase.ItemParams = Nothing) As Boolean
    <OperationContract()>
    Function Play(Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
    <OperationContract()>
    Function Pause(Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean

    <OperationContract()>
    Function CueItemSegment(ByVal newMediaItem As MediaItem, ByVal segment As MediaTiming, ByVal segmentType As MediaPlayerState.SegmentTypeEnum, Optional ByVal params As MediaPlayerBase.ItemParams = Nothing) As Boolean
    <OperationContract()>
    Function PlayItemSegment(ByVal newMediaItem As MediaItem, ByVal segment As MediaTiming, ByVal segmentType As MediaPlayerState.SegmentTypeEnum, Optional ByVal params As MediaPlayerBase.ItemParams = Nothing) As Boolean

    <OperationContract()>
    Function CueList(ByVal mediaList As MediaList, Optional ByVal params As MediaPlayerBase.ItemParams = Nothing) As Boolean

    ' list commands
    <OperationContract()>
    Sub ListClearItems()

    ' Seek Commands
    <OperationContract()>
    Function SeekItem(ByVal newMediaItem As MediaItem, ByVal newPosition As TimeSpan, Optional ByVal params As MediaPlayerBase.ItemParams = Nothing) As Boolean
    <OperationContract()>
    Function SeekActualPosition(ByVal newPosition As TimeSpan, Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
    <OperationContract()>
    Function SeekActualPercent(ByVal seekPercentage As Double, Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
    <OperationContract()>
    Function SeekPosition(ByVal newPosition As TimeSpan, Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
    <OperationContract()>
    Function SeekPercent(ByVal seekPercentage As Double, Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean

    ' Volume Commands
    <OperationContract()>
    Function SetCurrentVolume(ByVal newVolume As Single) As Boolean
    <OperationContract()>
    Function SetDefaultVolume(ByVal newVolume As Single) As Boolean
    <OperationContract()>
    Function AddVolumeChange(ByVal change As SmoothStream5.VolumeChange) As Boolean
    <OperationContract()>
    Function RemoveVolumeChange(ByVal changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
    ''' <summary>
    ''' References come back as Integer, but RemoveVolumeChange takes a VolumeChangeReasonEnum, and
    ''' under Option Strict On an explicit conversion is needed between the two.
    ''' </summary>
    <OperationContract()>
    Function GetVolumeChangeReferences() As List(Of Integer)
    <OperationContract()>
    Function GetVolumeChanges() As List(Of SmoothStream5.VolumeChange)

    ' Fade Commands
    <OperationContract()>
    Function Fade(ByVal startTime As TimeSpan, ByVal duration As TimeSpan, ByVal notifyVolume As Single, ByVal changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean

    <OperationContract()>
    Function FadeTo(ByVal startTime As TimeSpan, ByVal duration As TimeSpan, ByVal toVolume As Single, ByVal changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean

    ' Position Commands
    <OperationContract()>
    Function AddPositionNotification(ByVal position As SmoothStream5.AudioPlayer.PositionNotification) As Boolean
    <OperationContract()>
    Function RemovePositionNotification(ByVal notifyReference As Long, ByVal userData As Long) As Boolean

    ' Preview Commands
    <OperationContract()>
    Function SetPreviewMode(ByVal newPreviewMode As Boolean) As Boolean

    ' Loop Commands
    <OperationContract()>
    Function CompleteActiveLoop(ByVal jumpToLoopEnd As Boolean) As Boolean
    <OperationContract()>
    Function GetActiveLoop() As MediaLoopTiming

    '
    ' verify client/server connection is active
    '
    <OperationContract()>
    Function Ping() As IMediaEngineServer.ReturnCodeEnum

End Interface


End Namespace
