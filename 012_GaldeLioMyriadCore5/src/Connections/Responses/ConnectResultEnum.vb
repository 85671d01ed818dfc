Namespace Connections.Responses

    ''' <summary>
    ''' How a connect to another Myriad module (a remote media engine, a playout host) ended.
    ''' Success is the same value as ok, so both spellings read as connected.
    ''' </summary>
    Public Enum ConnectResultEnum
        ok = 0
        Success = ok
        ''' <summary>
        ''' Connected, but the host already serves as many clients as it allows.
        ''' </summary>
        tooManyInstancesOfThisModuleRunning = 1
        ''' <summary>
        ''' The address did not give a host to connect to.
        ''' </summary>
        EndpointsNotFound = 2
        CouldNotConnectError = 3
        GetSettingsFailure = 4
        SetupMediaPlayersFailure = 5
    End Enum

End Namespace
