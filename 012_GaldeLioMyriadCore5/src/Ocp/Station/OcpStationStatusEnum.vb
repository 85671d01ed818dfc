Namespace Ocp.Station

    ''' <summary>
    ''' A station's state as the studio system (OCP) reports it to the playout.
    ''' </summary>
    Public Enum OcpStationStatusEnum
        ''' <summary>Nothing known yet.</summary>
        Unknown = 0
        ''' <summary>The studio system has no connection to the station.</summary>
        Disconnected = 1
        ''' <summary>Connected; the station is not on air from this studio.</summary>
        Connected = 2
        ''' <summary>Connected, and this studio is on air.</summary>
        OnAir = 3
    End Enum

End Namespace
