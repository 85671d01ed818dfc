Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory

Namespace Connections.EngineHost.SignalR
    ''' <summary>
    ''' Interface for the EngineHost functions: extends those in <see cref="Connections.SignalR.IMediaEngineManager"/>
    ''' </summary>
    Public Interface IEngineHostManager
        ''' <summary>
        ''' Replaces the current fallback MediaList
        ''' </summary>
        ''' <param name="mediaList">List to be used</param>
        ''' <returns>Response</returns>
        Function SetFallbackMediaList(mediaList As MediaList) As BooleanResult
        ''' <summary>
        ''' Clears the current fallback MediaList
        ''' </summary>
        ''' <returns>Response</returns>
        Function ClearFallbackMediaList() As VoidResult
        ''' <summary>
        ''' Gets the current fallback MediaList
        ''' </summary>
        ''' <returns>MediaList</returns>
        Function GetFallbackMediaList() As ObjectResult(Of MediaList)
        ''' <summary>
        ''' Gets whether the fallback list has been automatically started because no other items were waiting to be played
        ''' </summary>
        Function GetFallbackListRunningState() As BooleanResult
        ''' <summary>
        ''' Stops and clears the Fallback List
        ''' </summary>
        ''' <returns>Status</returns>
        Function StopAndClearFallbackList() As VoidResult
        ''' <summary>
        ''' Get the play logs
        ''' </summary>
        Function GetPlayLogs(clearPlayLogCache As Boolean) As ObjectResult(Of List(Of PlayHistory.PlayLogItem))
    End Interface

    ''' <summary>
    ''' Callbacks from the EngineHost to the UI: extends those in <see cref="Connections.SignalR.IRemoteMediaPlayerCallback"/> 
    ''' </summary>
    Public Interface IEngineHostManagerCallback
        Inherits Connections.SignalR.IRemoteMediaPlayerCallback

        ''' <summary>
        '''     Server is terminating
        ''' </summary>
        ''' <remarks>Must terminate this connection</remarks>
        Sub ServerTerminating()
        ''' <summary>
        '''     The settings have been changed by the user
        ''' </summary>
        ''' <param name="settings">New settings</param>
        Sub SettingsChanged(settings As MediaEngineSettings)

        ''' <summary>
        '''     Play Logs have been generated
        ''' </summary>
        Sub PlayLogsAvailable(logCount As Integer)
        ''' <summary>
        ''' The status of the Fallback List has changed
        ''' </summary>
        ''' <param name="isListRunning">Whether running or not</param>
        Sub FallbackMediaListRunningChanged(isListRunning As Boolean)
    End Interface

End Namespace
