Namespace Connections.SignalR

    ''' <summary>
    ''' The addresses of the SignalR services a PlayoutManagerClient connects to: the playout
    ''' server's own service (under BrMyriadPlayout/v5, as its OpenAPI pages are), one playout
    ''' engine of it, and a Remote Edit Server.
    ''' </summary>
    Public Module SharedFn

        Public Function GetPlayoutServiceAddress(serverAddress As String, portNumber As Integer, useSsl As Boolean) As String
            Return $"{If(useSsl, "https", "http")}://{serverAddress}:{ToInvariantString(portNumber)}/BrMyriadPlayout/v5"
        End Function

        ''' <summary>
        ''' The address of one engine of the playout server; Nothing without an engine reference
        ''' </summary>
        Public Function GetPlayoutEngineServiceAddress(engineReference As String, serverAddress As String, portNumber As Integer, useSsl As Boolean) As String
            If String.IsNullOrWhiteSpace(engineReference) Then Return Nothing
            Return $"{GetPlayoutServiceAddress(serverAddress, portNumber, useSsl)}/Engines/{Uri.EscapeDataString(engineReference)}"
        End Function

        Public Function GetRemoteEditServerServiceAddress(serverAddress As String, portNumber As Integer) As String
            Return $"http://{serverAddress}:{ToInvariantString(portNumber)}/MyriadRES5"
        End Function

    End Module

End Namespace
