''' <summary>
''' Four transport states numbered from 0, so an unset value reads as Stopped.
''' </summary>
Public Enum SmoothEditTransportStatusEnum
    Stopped
    Playing
    Paused
    Recording
End Enum
