' Exposes one media engine and its numbered players to remote SignalR clients, reporting expected
' failures as result objects rather than exceptions. Each client-facing operation runs the same
' path: log entry, check IsAuthenticated, resolve the engine or player through the abstract
' GetMyMediaEngine or GetMyMediaPlayer, revalidate any incoming media items, then call the player
' and wrap its Boolean or value. Subclasses supply authentication, version, profile, event
' subscription and the mapping from a call to an engine and players. The base declares no fields.
' LogMethod and LogMethodExit bracket every engine and player operation, and the exit message
' records which branch was taken.
Imports System.Threading.Tasks
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadCore5.CoreClasses
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerState
Imports GaldeLio.MyriadCore5
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.SmoothStream5

Namespace Connections.SignalR
''' <summary>
''' T is the typed client proxy for Hub(Of T). SignalR creates a new hub instance for each
''' invocation, so anything that must last between calls has to live in the engine and players the
''' overrides return, not in hub fields.
''' </summary>
Public MustInherit Class EngineManagerBase(Of T As Class)
    Inherits Hub(Of T)
    Implements IMediaEngineManager

    ''' <summary>
    ''' These five members, together with GetMyMediaEngine and GetMyMediaPlayer, are all a concrete
    ''' hub must supply. IsAuthenticated gates every operation below and is called before any engine
    ''' or player lookup.
    ''' </summary>
    Public MustOverride Function GetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion)) Implements IMediaEngineManager.GetApplicationVersion
    Public MustOverride Function GetProfileName() As StringResult Implements IMediaEngineManager.GetProfileName
    Public MustOverride Function IsAuthenticated() As Boolean Implements IMediaEngineManager.IsAuthenticated
    Public MustOverride Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IMediaEngineManager.MediaEngineStartEvents
    Public MustOverride Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IMediaEngineManager.MediaEngineStopEvents

    ''' <summary>
    ''' Returns the base hub's disconnect task so SignalR's own cleanup still runs. Reading the
    ''' connection ID inside Try means an exception there cannot prevent that call.
    ''' </summary>
    Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
        Try
            Dim connectionID As String = Context.ConnectionId
        Catch ex As Exception
        End Try
        Return MyBase.OnDisconnected(stopCalled)
    End Function

    ''' <summary>
    ''' Passes straight through to the base hub. Reading the connection ID does not change the
    ''' returned task.
    ''' </summary>
    Public Overrides Function OnReconnected() As Task
        Dim connectionID As String = Context.ConnectionId
        'no groups to rejoin as serves all users
        Return MyBase.OnReconnected()
    End Function

#Region "engine"

    ''' <summary>
    ''' Read-only engine query. Failure is reported through the result's message, and success wraps
    ''' the engine's InstanceGuid.
    ''' </summary>
    Public Function GetMediaEngineInstanceGuid() As ObjectResult(Of Guid) Implements IMediaEngineManager.GetMediaEngineInstanceGuid
        LogMethod()
        ' Authentication is checked before the engine lookup, so an unauthenticated caller always
        ' gets "Not logged in", whether or not an engine exists.
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New ObjectResult(Of Guid)("Not logged in", CType(Nothing, Exception)))
        End If
        Dim myMediaEngine = GetMyMediaEngine()
        If myMediaEngine Is Nothing Then
            LogMethodExit("No media engine found")
            ' For the Guid value type, Nothing becomes Guid.Empty. Callers must therefore detect
            ' failure from the message, not from the Guid.
            Return (New ObjectResult(Of Guid)(Nothing, "No media engine found"))
        End If
        LogMethodExit()
        Return (New ObjectResult(Of Guid)(myMediaEngine.InstanceGuid))
    End Function

    ''' <summary>
    ''' Follows the same authenticate-then-resolve sequence as the Guid query. On either failure the
    ''' value is Nothing and only the message differs.
    ''' </summary>
    Public Function GetMediaEngineSettings() As ObjectResult(Of MediaEngineSettings) Implements IMediaEngineManager.GetMediaEngineSettings
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New ObjectResult(Of MediaEngineSettings)(Nothing, "Not logged in"))
        End If
        Dim myMediaEngine = GetMyMediaEngine()
        If myMediaEngine Is Nothing Then
            LogMethodExit("No media engine found")
            Return (New ObjectResult(Of MediaEngineSettings)(Nothing, "No media engine found"))
        End If
        LogMethodExit()
        Return (New ObjectResult(Of MediaEngineSettings)(myMediaEngine.Settings))
    End Function

    ''' <summary>
    ''' Builds a fresh snapshot list on each call. Every player fills its own
    ''' MediaPlayerSummaryState through ReadFromPlayer, so the shape of the summary is decided
    ''' there, not here.
    ''' </summary>
    Public Function GetPlayersState() As ObjectResult(Of List(Of MediaPlayerSummaryState)) Implements IMediaEngineManager.GetPlayersState
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New ObjectResult(Of List(Of MediaPlayerSummaryState))(Nothing, "Not logged in"))
        End If
        Dim myMediaEngine = GetMyMediaEngine()
        If myMediaEngine Is Nothing Then
            LogMethodExit("No media engine found")
            Return (New ObjectResult(Of List(Of MediaPlayerSummaryState))(Nothing, "No media engine found"))
        End If
        ' A new list is created per call. An engine with no players returns an empty list rather
        ' than Nothing, which keeps it distinct from the failure results above.
        Dim playerstates As New List(Of MediaPlayerSummaryState)
        With myMediaEngine.MediaPlayers
            ' The loop reads indices 1 through Count, so it relies on Players being indexed from
            ' 1. With Count = 3 it reads Players(1), Players(2) and Players(3). VB evaluates the
            ' upper bound once, so players added during the loop are not included.
            For i = 1 To .Players.Count
                ' Each player gets its own summary instance, so no two list entries share state.
                Dim summaryState As New MediaPlayerSummaryState
                summaryState.ReadFromPlayer(.Players(i))
                playerstates.Add(summaryState)
            Next
        End With
        LogMethodExit()
        Return (New ObjectResult(Of List(Of MediaPlayerSummaryState))(playerstates))
    End Function

    ''' <summary>
    ''' Reports MediaPlayers.NumberPlayers, which is a different member from the Players.Count that
    ''' GetPlayersState iterates. This method does not compare the two.
    ''' </summary>
    Public Function GetNumberPlayers() As IntegerResult Implements IMediaEngineManager.GetNumberPlayers
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            ' On failure the count is 0. Only the message tells this apart from an engine that
            ' really has zero players.
            Return (New IntegerResult(0, "Not logged in"))
        End If
        Dim myMediaEngine = GetMyMediaEngine()
        If myMediaEngine Is Nothing Then
            LogMethodExit("No media engine found")
            Return (New IntegerResult(0, "No media engine found"))
        End If
        LogMethodExit()
        Return (New IntegerResult(myMediaEngine.MediaPlayers.NumberPlayers))
    End Function

#End Region

#Region "media player"

    ''' <summary>
    ''' Validates every entry of an incoming list in place. The ?. operator makes a null list and a
    ''' list with null Items both do nothing, so CueListAsync can pass either through.
    ''' </summary>
    Public Shared Sub ValidateReceivedMediaList(medialist As MediaList)
        If medialist?.Items IsNot Nothing Then
            For Each item In medialist.Items
                ValidateReceivedMediaItem(item.MediaItem)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Walks an item and all its related items depth first. For example, an item A whose related
    ''' item B has its own related item C is checked in the order A, B, C. A Nothing item is
    ''' ignored, which also ends the recursion along that branch.
    ''' </summary>
    Public Shared Sub ValidateReceivedMediaItem(newMediaItem As MediaItem)
        If newMediaItem IsNot Nothing Then
            With newMediaItem
                ' Only items that claim their local content exists are rechecked. Items marked any
                ' other way are left exactly as the client sent them.
                If .LocalContentExists = MediaItem.ContentExistsEnum.Yes Then
                    .CheckContentExists() 'third party may be passing us older local path
                End If
                ' The IsNot Nothing test is what prevents a null reference. Without it, the For
                ' Each would throw on an item that has no related list.
                If .RelatedMediaItems IsNot Nothing AndAlso .RelatedMediaItems.Any Then
                    For Each m In .RelatedMediaItems
                        ValidateReceivedMediaItem(m)
                    Next
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Resolves the engine this hub serves. Returning Nothing makes each engine query return a "No
    ''' media engine found" failure instead of throwing.
    ''' </summary>
    Protected MustOverride Function GetMyMediaEngine() As MediaEngine
    ''' <summary>
    ''' Resolves a player from the client's reference. No range check happens in this class, so an
    ''' unknown reference depends on the override returning Nothing, which then produces "Player not
    ''' found".
    ''' </summary>
    Protected MustOverride Function GetMyMediaPlayer(playerReference As Integer) As MediaPlayerBase

    ''' <summary>
    ''' First of the per-player operations, which all share this shape: authenticate, resolve the
    ''' player, await its method, and wrap the Boolean it returns. The actionSource value is passed
    ''' through untouched so the player can tag the events it raises.
    ''' </summary>
    Public Async Function ClosePlayerAsync(playerReference As Integer, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.ClosePlayerAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        ' playerReference reaches the override unchanged. Authentication has already passed, so an
        ' unauthenticated caller never triggers a player lookup.
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        ' There is no Try here. An exception from the player propagates out of the hub method to
        ' SignalR rather than becoming a failure result.
        result = Await myMediaPlayer.CloseAsync(actionSource)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' The item is validated only after both checks pass, so items from unauthenticated callers or
    ''' aimed at missing players are never touched. The player receives the same object that was
    ''' validated, including any updates made by CheckContentExists.
    ''' </summary>
    Public Async Function CueItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IMediaEngineManager.CueItemAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        ValidateReceivedMediaItem(newMediaItem)
        result = Await myMediaPlayer.CueItemAsync(newMediaItem, params)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Takes no media item, so there is nothing to validate. Re-cueing works on whatever the player
    ''' already holds.
    ''' </summary>
    Public Async Function ReCueAsync(playerReference As Integer, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.ReCueAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.ReCueAsync(actionSource)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Follows the same path as CueItemAsync but calls the player's PlayItemAsync. The incoming
    ''' item is validated first for the same reason.
    ''' </summary>
    Public Async Function PlayItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IMediaEngineManager.PlayItemAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        ValidateReceivedMediaItem(newMediaItem)
        result = Await myMediaPlayer.PlayItemAsync(newMediaItem, params)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Acts on the player's current item with no item argument, so no validation step is needed.
    ''' </summary>
    Public Async Function PlayAsync(playerReference As Integer, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.PlayAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.PlayAsync(actionSource)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Follows the same shape as PlayAsync. The Boolean returned by the player is wrapped
    ''' unchanged.
    ''' </summary>
    Public Async Function PauseAsync(playerReference As Integer, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.PauseAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.PauseAsync(actionSource)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Only the media item is validated. The segment timing and segmentType go to the player as
    ''' received.
    ''' </summary>
    Public Async Function CueItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming, segmentType As SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IMediaEngineManager.CueItemSegmentAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        ValidateReceivedMediaItem(newMediaItem)
        result = Await myMediaPlayer.CueItemSegmentAsync(newMediaItem, segment, segmentType, params)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Follows the same path as CueItemSegmentAsync but calls the player's PlayItemSegmentAsync.
    ''' </summary>
    Public Async Function PlayItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming, segmentType As SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IMediaEngineManager.PlayItemSegmentAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        ValidateReceivedMediaItem(newMediaItem)
        result = Await myMediaPlayer.PlayItemSegmentAsync(newMediaItem, segment, segmentType, params)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Validates every item in the list, including related items, before cueing. A Nothing list
    ''' passes validation and reaches the player unchanged.
    ''' </summary>
    Public Async Function CueListAsync(playerReference As Integer, mediaList As MediaList, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IMediaEngineManager.CueListAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        ValidateReceivedMediaList(mediaList)
        result = Await myMediaPlayer.CueListAsync(mediaList, params)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' The player call returns no value, so success is reported as True once it completes. A
    ''' failure can only surface as an exception that propagates.
    ''' </summary>
    Public Async Function ListClearItemsAsync(playerReference As Integer) As Task(Of BooleanResult) Implements IMediaEngineManager.ListClearItemsAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        Await myMediaPlayer.ListClearItemsAsync()
        ' The result is set unconditionally because reaching this line means the awaited clear
        ' finished without throwing.
        result = True
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' The item is validated, but newPosition is passed through without range checks. Any bounds
    ''' are left to the player.
    ''' </summary>
    Public Async Function SeekItemAsync(playerReference As Integer, newMediaItem As MediaItem, newPosition As TimeSpan, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IMediaEngineManager.SeekItemAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        ValidateReceivedMediaItem(newMediaItem)
        result = Await myMediaPlayer.SeekItemAsync(newMediaItem, newPosition, params)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Has no item to validate. The TimeSpan goes to the player exactly as received.
    ''' </summary>
    Public Async Function SeekActualPositionAsync(playerReference As Integer, newPosition As TimeSpan, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.SeekActualPositionAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.SeekActualPositionAsync(newPosition, actionSource)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' seekPercentage is not range-checked here. A value such as 150 reaches the player unchanged,
    ''' and the player's own result decides the outcome.
    ''' </summary>
    Public Async Function SeekActualPercentAsync(playerReference As Integer, seekPercentage As Double, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.SeekActualPercentAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.SeekActualPercentAsync(seekPercentage, actionSource)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Differs from SeekActualPositionAsync only in which player method receives the position. Both
    ''' pass it through unchecked.
    ''' </summary>
    Public Async Function SeekPositionAsync(playerReference As Integer, newPosition As TimeSpan, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.SeekPositionAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.SeekPositionAsync(newPosition, actionSource)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Like SeekActualPercentAsync, the percentage goes to the player untouched.
    ''' </summary>
    Public Async Function SeekPercentAsync(playerReference As Integer, seekPercentage As Double, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.SeekPercentAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.SeekPercentAsync(seekPercentage, actionSource)
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Sets the value through a synchronous property, so the returned task is already complete when
    ''' the method returns.
    ''' </summary>
    Public Async Function SetCurrentVolumeAsync(playerReference As Integer, newVolume As Single) As Task(Of BooleanResult) Implements IMediaEngineManager.SetCurrentVolumeAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            ' Awaiting an already completed task finishes synchronously. It adds no delay and no
            ' thread switch.
            Await Task.CompletedTask
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        ' Success means the setter did not throw. This method does not compare or clamp newVolume.
        myMediaPlayer.CurrentVolume = newVolume
        result = True
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Follows the same pattern as SetCurrentVolumeAsync but assigns DefaultVolume. It reports True
    ''' whenever the assignment does not throw.
    ''' </summary>
    Public Async Function SetDefaultVolumeAsync(playerReference As Integer, newVolume As Single) As Task(Of BooleanResult) Implements IMediaEngineManager.SetDefaultVolumeAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            Await Task.CompletedTask
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        myMediaPlayer.DefaultVolume = newVolume
        result = True
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' Passes the change object to the player, which decides whether it adds a new change or
    ''' updates an existing one, and wraps the player's Boolean.
    ''' </summary>
    Public Async Function AddOrUpdateVolumeChangeAsync(playerReference As Integer, change As VolumeChange) As Task(Of BooleanResult) Implements IMediaEngineManager.AddOrUpdateVolumeChangeAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.AddOrUpdateVolumeChangeAsync(change)
        LogMethodExit($"Result:{result}")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' changeReference selects the volume change to remove. Whether a missing reference counts as
    ''' failure is decided by the player's returned Boolean.
    ''' </summary>
    Public Async Function RemoveVolumeChangeAsync(playerReference As Integer, changeReference As VolumeChangeReasonEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.RemoveVolumeChangeAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.RemoveVolumeChangeAsync(changeReference)
        LogMethodExit($"Result:{result}")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Success wraps the player's list as returned. Failure paths wrap Nothing, so a Nothing value
    ''' always comes with a message.
    ''' </summary>
    Public Async Function GetVolumeChangeReferencesAsync(playerReference As Integer) As Task(Of ObjectResult(Of List(Of Integer))) Implements IMediaEngineManager.GetVolumeChangeReferencesAsync
        Dim result As List(Of Integer)
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New ObjectResult(Of List(Of Integer))(Nothing, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New ObjectResult(Of List(Of Integer))(Nothing, "Player not found"))
        End If
        result = Await myMediaPlayer.GetVolumeChangeReferencesAsync()
        LogMethodExit($"Result:{result}")
        Return New ObjectResult(Of List(Of Integer))(result)
    End Function

    ''' <summary>
    ''' Follows the same shape as GetVolumeChangeReferencesAsync but returns the full VolumeChange
    ''' objects.
    ''' </summary>
    Public Async Function GetVolumeChangesAsync(playerReference As Integer) As Task(Of ObjectResult(Of List(Of VolumeChange))) Implements IMediaEngineManager.GetVolumeChangesAsync
        Dim result As List(Of VolumeChange)
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New ObjectResult(Of List(Of VolumeChange))(Nothing, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New ObjectResult(Of List(Of VolumeChange))(Nothing, "Player not found"))
        End If
        result = Await myMediaPlayer.GetVolumeChangesAsync()
        LogMethodExit($"Result:{result}")
        Return New ObjectResult(Of List(Of VolumeChange))(result)
    End Function

    ''' <summary>
    ''' startTime, duration and notifyVolume go to the player unvalidated. changeReference
    ''' identifies the resulting volume change, in the same way the add, update and remove methods
    ''' use it.
    ''' </summary>
    Public Async Function FadeAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As VolumeChangeReasonEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.FadeAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.FadeAsync(startTime, duration, notifyVolume, changeReference)
        LogMethodExit($"Result:{result}")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Differs from FadeAsync only in passing a target volume, toVolume, to the player's
    ''' FadeToAsync instead of notifyVolume.
    ''' </summary>
    Public Async Function FadeToAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As VolumeChangeReasonEnum) As Task(Of BooleanResult) Implements IMediaEngineManager.FadeToAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.FadeToAsync(startTime, duration, toVolume, changeReference)
        LogMethodExit($"Result:{result}")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Registers the notification object with the player as received, with no validation in this
    ''' class.
    ''' </summary>
    Public Async Function AddPositionNotificationAsync(playerReference As Integer, position As AudioPlayer.PositionNotification) As Task(Of BooleanResult) Implements IMediaEngineManager.AddPositionNotificationAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.AddPositionNotificationAsync(position)
        LogMethodExit($"Result:{result}")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Both notifyReference and userData are passed to the player so it can identify which
    ''' registered notification to remove.
    ''' </summary>
    Public Async Function RemovePositionNotificationAsync(playerReference As Integer, notifyReference As Long, userData As Long) As Task(Of BooleanResult) Implements IMediaEngineManager.RemovePositionNotificationAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.RemovePositionNotificationAsync(notifyReference, userData)
        LogMethodExit($"Result:{result}")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Performs a synchronous property assignment like the volume setters. The task completes
    ''' immediately, and the result is True unless the setter throws.
    ''' </summary>
    Public Async Function SetPreviewModeAsync(playerReference As Integer, newPreviewMode As Boolean) As Task(Of BooleanResult) Implements IMediaEngineManager.SetPreviewModeAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            Await Task.CompletedTask
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        myMediaPlayer.PreviewMode = newPreviewMode
        result = True
        LogMethodExit($"Result:{result}")
        Return (New BooleanResult(result))
    End Function

    ''' <summary>
    ''' jumpToLoopEnd is passed through untouched. The outcome depends entirely on the player's
    ''' CompleteActiveLoopAsync.
    ''' </summary>
    Public Async Function CompleteActiveLoopAsync(playerReference As Integer, jumpToLoopEnd As Boolean) As Task(Of BooleanResult) Implements IMediaEngineManager.CompleteActiveLoopAsync
        Dim result As Boolean
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New BooleanResult(False, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            LogMethodExit($"Player not found {playerReference}")
            Return (New BooleanResult(False, "Player not found"))
        End If
        result = Await myMediaPlayer.CompleteActiveLoopAsync(jumpToLoopEnd)
        LogMethodExit($"Result:{result}")
        Return New BooleanResult(result)
    End Function
    ''' <summary>
    ''' Reads State.ActiveLoop directly instead of awaiting a player method, so the returned task is
    ''' already complete. Whatever the state holds, including Nothing, is wrapped as a success.
    ''' </summary>
    Public Async Function GetActiveLoopAsync(playerReference As Integer) As Task(Of ObjectResult(Of MediaLoopTiming)) Implements IMediaEngineManager.GetActiveLoopAsync
        Dim result As MediaLoopTiming
        LogMethod()
        If Not IsAuthenticated() Then
            LogMethodExit("not logged in")
            Return (New ObjectResult(Of MediaLoopTiming)(Nothing, "Not logged in"))
        End If
        Dim myMediaPlayer = GetMyMediaPlayer(playerReference)
        If myMediaPlayer Is Nothing Then
            Await Task.CompletedTask
            LogMethodExit($"Player not found {playerReference}")
            Return (New ObjectResult(Of MediaLoopTiming)(Nothing, "Player not found"))
        End If
        result = myMediaPlayer.State.ActiveLoop
        LogMethodExit($"Result:{result}")
        Return (New ObjectResult(Of MediaLoopTiming)(result))
    End Function
#End Region

End Class
End Namespace
