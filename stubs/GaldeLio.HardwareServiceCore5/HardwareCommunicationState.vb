' Stand-in for GaldeLio.HardwareServiceCore5.HardwareCommunicationState (hardware server client).
Namespace GaldeLio.HardwareServiceCore5
    Public Enum HardwareCommunicationState
        Unavailable = 0
        Connecting = 1
        Connected = 2
        Faulted = 3
        Closed = 4
    End Enum
End Namespace
